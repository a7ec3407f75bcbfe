' Exposes a MAPI message as a PowerShell object whose note properties are named by caller-supplied
' tag-to-name dictionaries. The constructor adds Skip and FolderPath, then reads message,
' recipient and attachment properties in turn, each fetched in one GetMultipleProps call for the
' requested tags. Each returned property is named by its exact tag, else by the first entry with
' the same property ID, else by the tag's own text. Recipients and attachments become collections
' of child PSObjects, and attachment binary data can be turned into text as AttachBinConvert
' chooses.
Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports Mapi.NET
Imports Mapi.NET.Structs

Public Module modPowerShellMethods
  Class MapiItem
    Inherits PSObject

#Region "Class level declarations"
    ''' <summary>
    ''' Chooses how PR_ATTACH_DATA_BIN is presented; the constructor defaults to UTF8.
    ''' </summary>
    Enum AttachConvert
      None
      Ansi
      Unicode
      UTF8
    End Enum
    Private _store As Store
    Private _item As PR_SOURCE_KEY
#End Region

    Public Sub New(ByVal msgTrackingItem As MessageTrackingItem, ByVal item As Message, ByVal itemProps As Dictionary(Of Tags, String), ByVal recipProps As Dictionary(Of Tags, String), ByVal attachProps As Dictionary(Of Tags, String), Optional ByVal AttachBinConvert As AttachConvert = AttachConvert.UTF8)
      ' With item Nothing no properties are added at all.
      If item IsNot Nothing Then
        Me.Properties.Add(New PSNoteProperty("Skip", False))
        Me.Properties.Add(New PSNoteProperty("FolderPath", msgTrackingItem.FormattedFolderPath))

        ' With all three dictionaries empty, only Skip and FolderPath are added.
        If itemProps.Any OrElse recipProps.Any OrElse attachProps.Any Then
          ' The RTF body comes from item.RTF rather than the batch request, so rtf_compressed is
          ' left out of the GetMultipleProps keys below but still takes its name from itemProps.
          If itemProps.Keys.Any(Function(k) k = Tags.rtf_compressed) Then
            Me.Properties.Add(New PSNoteProperty(itemProps(Tags.rtf_compressed), item.RTF))
          End If
          Dim propName As String
          For Each p In item.GetMultipleProps(itemProps.Keys.Where(Function(k) k <> Tags.rtf_compressed))
            propName = ""
            If itemProps.ContainsKey(p.PropTag.Prop) Then
              propName = itemProps(p.PropTag.Prop)
            Else
              ' Handles a returned tag that differs from every key but shares a property ID with
              ' one, for instance the same property returned with another type; that key's name is
              ' used.
              propName = itemProps.FirstOrDefault(Function(kv) p.PropTag.ID = CType(kv.Key, PropTag).ID).Value
              If String.IsNullOrEmpty(propName) Then
                propName = p.PropTag.ToString
              End If
            End If
            Me.Properties.Add(New PSNoteProperty(propName, p.Value))
          Next

          If recipProps.Any Then
            ' One child PSObject per recipient, named with the same lookup, gathered under
            ' Recipients only when recipProps has entries.
            Dim recipients As Collection(Of PSObject) = New Collection(Of PSObject)
            Dim recipPropName As String
            For Each rcp As Recipient In item.GetRecipients
              Dim rcpO As PSObject = New PSObject
              For Each p In rcp.GetMultipleProps(recipProps.Keys)
                recipPropName = ""
                If recipProps.ContainsKey(p.PropTag.Prop) Then
                  recipPropName = recipProps(p.PropTag.Prop)
                Else
                  recipPropName = recipProps.FirstOrDefault(Function(kv) p.PropTag.ID = CType(kv.Key, PropTag).ID).Value
                  If String.IsNullOrEmpty(recipPropName) Then
                    recipPropName = p.PropTag.ToString
                  End If
                End If
                rcpO.Properties.Add(New PSNoteProperty(recipPropName, p.Value))
              Next
              recipients.Add(rcpO)
            Next
            Me.Properties.Add(New PSNoteProperty("Recipients", recipients))
          End If

          If attachProps.Any Then
            ' Attachments follow the recipient pattern and are gathered under Attachments.
            Dim attachs As Collection(Of PSObject) = New Collection(Of PSObject)
            For Each ath As Attachment In item.Attachments
              Dim attachO As PSObject = New PSObject
              For Each p In ath.GetMultipleProps(attachProps.Keys)
                Dim attachPropName As String = ""
                If attachProps.ContainsKey(p.PropTag.Prop) Then
                  attachPropName = attachProps(p.PropTag.Prop)
                Else
                  attachPropName = attachProps.FirstOrDefault(Function(kv) p.PropTag.ID = CType(kv.Key, PropTag).ID).Value
                  If String.IsNullOrEmpty(attachPropName) Then
                    attachPropName = p.PropTag.ToString
                  End If
                End If
                ' Only a returned tag equal to PR_ATTACH_DATA_BIN is converted; every other
                ' attachment property keeps its raw value.
                If p.PropTag = CType(Tags.PR_ATTACH_DATA_BIN, PropTag) Then
                  ' None keeps the raw value; the other choices use the property's matching string
                  ' conversion.
                  Select Case AttachBinConvert
                    Case AttachConvert.None
                      attachO.Properties.Add(New PSNoteProperty(attachPropName, p.Value))
                    Case AttachConvert.Ansi
                      attachO.Properties.Add(New PSNoteProperty(attachPropName, p.AsAnsiString))
                    Case AttachConvert.Unicode
                      attachO.Properties.Add(New PSNoteProperty(attachPropName, p.AsUnicodeString))
                    Case AttachConvert.UTF8
                      attachO.Properties.Add(New PSNoteProperty(attachPropName, p.AsUTF8String))
                  End Select
                Else
                  attachO.Properties.Add(New PSNoteProperty(attachPropName, p.Value))
                End If
              Next
              attachs.Add(attachO)
            Next
            Me.Properties.Add(New PSNoteProperty("Attachments", attachs))
          End If

        End If
      End If
    End Sub

  End Class
End Module
