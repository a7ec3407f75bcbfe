' Reads one sync task's folder tracking store and writes either one object per tracked folder row
' or a single summary of row counts grouped by action. ProcessRecord finds
' "<SyncTrackingID>.tracking.obs" under the task queue's SyncTasks directory and reads the sibling
' ".!props.txt" for the tracking name. It then opens the store and its "Folders" table in nested
' Using blocks, so both are disposed on every Return. FolderID is first normalised by the nested
' transformation attribute, which uses FromHex to turn a hex string into bytes.
Imports System.Collections.Generic
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports System.Management.Automation

<Cmdlet(VerbsCommon.Get, "FolderTrackingDetail", DefaultParameterSetName:="detail")>
Public Class GetFolderTrackingDetail
  Inherits PSCmdlet

  Private Settings As New ServiceSettings.SyncServiceSettings

#Region "Tracking Database Objects"
  Private _ostTracking As ObjectStore
  Private _ostTrackingTableFolders As ObjectTable(Of FolderTrackingItem)
  Private _ostTrackingTableMessages As ObjectTable(Of MessageTrackingItem)
#End Region

  Protected Overrides Sub ProcessRecord()
    Dim SyncTasksPath = Path.Combine(Settings.TaskQueuePath, "SyncTasks")
    ' SyncTrackingID is part of the search pattern, so GetFiles wildcards in it can match several
    ' stores, and only the first is opened; no match ends the call with no output.
    Dim files = Directory.GetFiles(SyncTasksPath, $"{SyncTrackingID}.tracking.obs")
    If files.Length = 0 Then Return
    ' The props path comes from swapping the suffix on the full store path, so a store without its
    ' props file makes ReadAllText throw before anything is opened.
    Dim props_raw = File.ReadAllText(files(0).Replace(".tracking.obs", ".!props.txt"))
    Dim propsConv As New TrackingTablePropsConverter(props_raw)
    Using ostTracking = New ObjectStore(Path.GetFileName(files.First), SyncTasksPath, Nothing)
      Using ostTrackingTableFolders = ostTracking.CreateTable(Of FolderTrackingItem)("Folders", FolderTrackingItem.Descriptor)

        ' Only the summary branch uses this helper; the detail branches add their note properties
        ' directly.
        Dim addMember As Action(Of PSObject, String, Object) = Sub(ps, prop, value) ps.Properties.Add(New PSNoteProperty(prop, value))
        If Me.ParameterSetName = "summarize" Then
          Dim ritems As New PSObject
          addMember(ritems, "TrackingInfoName", propsConv.ToString)
          Dim totalcount As Long = 0
          ' Each group is a tuple whose Item1 is the row count and whose Item2(0) is the grouped
          ' action value; the value is cast to FolderActions so the enum name becomes the property
          ' name. For example, groups with counts 3 and 2 give two such properties and TotalCount
          ' 5.
          For Each agrp In ostTrackingTableFolders.CountOf("action", "action")
            addMember(ritems, $"{CType(agrp.Item2(0), FolderTrackingItem.FolderActions).ToString}", agrp.Item1)
            totalcount += agrp.Item1
          Next
          addMember(ritems, "TotalCount", totalcount)
          Me.WriteObject(ritems)
          Return
        End If

        If Me.FolderID Is Nothing Then
          ' With no FolderID, ProcessItems is given no filter, so every row of the Folders table
          ' reaches the callback with its row ID as objID.
          ostTrackingTableFolders.ProcessItems(
            Sub(objID, item, tag, ByRef cancel)
              Dim ritem As New PSObject
              If ShowTokenizedPaths.ToBool Then
                ' Backslashes already in the path are doubled first, and only then is each U+FFFE
                ' character turned into a single backslash. For example, "Inbox" + U+FFFE + "a\b"
                ' becomes "Inbox\a\\b"; swapping the two Replace calls would double the new
                ' backslashes as well.
                ritem.Properties.Add(New PSNoteProperty("Path", item.WKPath.ToString.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
              Else
                ritem.Properties.Add(New PSNoteProperty("Path", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
              End If
              ritem.Properties.Add(New PSNoteProperty("LastAction", item.Action))
              ritem.Properties.Add(New PSNoteProperty("LastState", item.State))
              ritem.Properties.Add(New PSNoteProperty("RowID", objID))
              ritem.Properties.Add(New PSNoteProperty("SourceFolderID", item.srcFolderID.ToHex))
              ritem.Properties.Add(New PSNoteProperty("TargetFolderID", item.dstFolderID.ToHex))
              ritem.Properties.Add(New PSNoteProperty("SyncInfoID", Me.SyncTrackingID))
              SetDefaultDisplayProps(ritem, {"Path", "LastAction", "LastState"})
              Me.WriteObject(ritem)
            End Sub)

          Return
        End If

        ' A list of IDs runs one query per ID, each ID turned into bytes as a single one is. A
        ' single Byte() is excluded here, so it falls through to the single-ID query below.
        If TypeOf Me.FolderID Is IEnumerable AndAlso Not TypeOf Me.FolderID Is Byte() Then
          For Each fid In CType(Me.FolderID, IEnumerable)
            ostTrackingTableFolders.ProcessItems(
              Sub(objID, item, tag, ByRef cancel)
                Dim ritem As New PSObject
                If ShowTokenizedPaths.ToBool Then
                  ritem.Properties.Add(New PSNoteProperty("Path", item.WKPath.ToString.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
                Else
                  ritem.Properties.Add(New PSNoteProperty("Path", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
                End If
                ritem.Properties.Add(New PSNoteProperty("LastAction", item.Action))
                ritem.Properties.Add(New PSNoteProperty("LastState", item.State))
                ritem.Properties.Add(New PSNoteProperty("RowID", objID))
                ritem.Properties.Add(New PSNoteProperty("SourceFolderID", item.srcFolderID.ToHex))
                ritem.Properties.Add(New PSNoteProperty("TargetFolderID", item.dstFolderID.ToHex))
                ritem.Properties.Add(New PSNoteProperty("SyncInfoID", Me.SyncTrackingID))
                SetDefaultDisplayProps(ritem, {"Path", "LastAction", "LastState"})
                Me.WriteObject(ritem)
              End Sub, "srcFolderID=@fid or dstFolderID=@fid", {("fid", New _folderIDtransformer().Transform(Nothing, fid))})
          Next

          Return
        End If

        ostTrackingTableFolders.ProcessItems(
              Sub(objID, item, tag, ByRef cancel)
                Dim ritem As New PSObject
                If ShowTokenizedPaths.ToBool Then
                  ritem.Properties.Add(New PSNoteProperty("Path", item.WKPath.ToString.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
                Else
                  ritem.Properties.Add(New PSNoteProperty("Path", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")))
                End If
                ritem.Properties.Add(New PSNoteProperty("LastAction", item.Action))
                ritem.Properties.Add(New PSNoteProperty("LastState", item.State))
                ritem.Properties.Add(New PSNoteProperty("RowID", objID))
                ritem.Properties.Add(New PSNoteProperty("SourceFolderID", item.srcFolderID.ToHex))
                ritem.Properties.Add(New PSNoteProperty("TargetFolderID", item.dstFolderID.ToHex))
                ritem.Properties.Add(New PSNoteProperty("SyncInfoID", Me.SyncTrackingID))
                SetDefaultDisplayProps(ritem, {"Path", "LastAction", "LastState"})
                Me.WriteObject(ritem)
              End Sub, "srcFolderID=@fid or dstFolderID=@fid", {("fid", FolderID)})
        Return
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Returns Nothing for a null or empty string; otherwise each pair of hex digits becomes one
  ''' byte, so 44 characters give 22 bytes.
  ''' </summary>
  Friend Shared Function FromHex(hexEncoded As String) As Byte()
    If hexEncoded Is Nothing OrElse hexEncoded.Length = 0 Then Return Nothing
    Try
      ' Convert.ToInt32 rounds a half to even, so 5 characters give 2 bytes and the last one is
      ' ignored, while 7 give 4 and the final Substring fails, which surfaces as the
      ' FormatException below.
      Dim length = Convert.ToInt32((hexEncoded.Length / 2))
      Dim ary As Byte() = New Byte(length - 1) {}

      For i = 0 To length - 1
        ary(i) = Convert.ToByte(hexEncoded.Substring(i * 2, 2), 16)
      Next

      Return ary
    Catch ex As Exception
      'Handle the exception
      Throw New FormatException("The provided string does not appear to be Hex encoded:" + vbCrLf + hexEncoded + vbCrLf, ex)
    End Try
  End Function
  ''' <summary>
  ''' The switch only selects the "summarize" parameter set; ProcessRecord tests ParameterSetName
  ''' and never reads this value.
  ''' </summary>
  <Parameter(ParameterSetName:="summarize", Mandatory:=False)> Public Property Summarize() As SwitchParameter
  <Parameter(ParameterSetName:="detail", Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True)>
  <Parameter(ParameterSetName:="summarize", Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True)>
  <ValidateNotNull> Public Property SyncTrackingID As String
  Private Class _folderIDtransformer
    Inherits ArgumentTransformationAttribute
    ''' <summary>
    ''' A PSObject wrapper is unwrapped, and the loop runs again so that its string or byte-array
    ''' base is checked like a bare value. A string must be exactly 44 hex digits and is converted
    ''' to 22 bytes, and a byte array must be 22 bytes long. Any other input, including an array of
    ''' IDs, is returned unchanged.
    ''' </summary>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
      If inputData Is Nothing Then Return Nothing
      Do
        If TypeOf inputData Is String Then
          Dim val = CType(inputData, String)
          ' The length is checked before the regex, so a 43-character string fails here even if it
          ' is valid hex.
          If val.Length <> 44 Then Throw New ValidationMetadataException("The FolderID property is not a parseable hex string value.")
          If Not Text.RegularExpressions.Regex.IsMatch(val, "^[0-9a-fA-F]+$") Then Throw New ValidationMetadataException("The FolderID property contains text that is not valid for a hex string value.")
          Return FromHex(val)

        ElseIf TypeOf inputData Is Byte() Then
          Dim val = CType(inputData, Byte())
          If val.Length <> 22 Then Throw New ValidationMetadataException("The FolderID property is not the correct length.  Must be 22 bytes.")
          Return val

        ElseIf TypeOf inputData Is PSObject Then
          Dim psval = CType(inputData, PSObject)
          If TypeOf psval.BaseObject Is String Then
            inputData = psval.BaseObject
          ElseIf TypeOf psval.BaseObject Is Byte() Then
            inputData = psval.BaseObject
          Else
            Exit Do
          End If
        Else
          Exit Do
        End If
      Loop

      Return inputData
    End Function
  End Class
  <Parameter(ParameterSetName:="detail", Mandatory:=False, Position:=1, ValueFromPipelineByPropertyName:=True)>
  <_folderIDtransformer> Public Property FolderID As Object
  <Parameter(ParameterSetName:="detail", Mandatory:=False)> Public Property ShowTokenizedPaths As SwitchParameter
End Class
