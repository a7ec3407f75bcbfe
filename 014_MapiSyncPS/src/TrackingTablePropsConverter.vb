' Parses name = value lines describing a source and a target store into public fields. It renders
' them back either as a short pair label or, with the props format, as one line per field. The
' constructor is the only parser, and any field whose name never appears keeps its default, such
' as Guid.Empty or 0.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class TrackingTablePropsConverter
    ''' <summary>
    ''' prop is the run of non-space characters just before the equals sign and val is the rest of
    ''' the line. For example, sourcestorename = My Mailbox gives the value My Mailbox. A line with
    ''' no equals sign, including the empty entries the split produces, does not match and is
    ''' skipped.
    ''' </summary>
    Dim rx As Regex = New Regex("(?<prop>\S+)\s*=\s*(?<val>.+)$")
    Public SourceStoreName As String
    Public SourceStoreType As String
    Public SourceStoreID As Guid
    Public SourceStoreHash As Long
    Public SourceStorePST As String
    Public SourceStoreX500 As String
    Public SourceStoreServer As String
    Public SourceStoreEntryID As String
    Public TargetStoreName As String
    Public TargetStoreType As String
    Public TargetStoreID As Guid
    Public TargetStoreHash As Long
    Public TargetStorePST As String
    Public TargetStoreX500 As String
    Public TargetStoreServer As String
    Public TargetStoreEntryID As String
    Public Sub New(ByVal props As String)
        ' Splits on CR and on LF, so files written with either line end (CRLF on Windows, LF
        ' under Mono) give one entry per line.
        Dim propList() As String = props.Split(ControlChars.CrLf.ToCharArray)

        For Each prop As String In propList
            Dim m As Match = rx.Match(prop)

            If m.Success Then
                Dim v As String = m.Groups("val").Value
                ' Names are lowercased, so matching ignores case. Unknown names are ignored, and a
                ' name given twice keeps its last value.
                Dim p As String = m.Groups("prop").Value.ToLower

                Select Case p
                    Case "sourcestoreid"
                        SourceStoreID = New Guid(v)

                    Case "sourcestoreidhash"
                        ' Hash values are read as bare hexadecimal, so ff gives 255. A malformed
                        ' value here, like a malformed Guid above, throws out of the constructor.
                        SourceStoreHash = Long.Parse(v, Globalization.NumberStyles.HexNumber)

                    Case "sourcestoretype"
                        'store type
                        SourceStoreType = v

                    Case "sourcestorex500"
                        SourceStoreX500 = v

                    Case "sourcestorefile"
                        SourceStorePST = v

                    Case "sourcestoreserver"
                        SourceStoreServer = v

                    Case "sourcestorename"
                        SourceStoreName = v

                    Case "sourcestoreentryid"
                        SourceStoreEntryID = v

                    Case "targetstoreid"
                        TargetStoreID = New Guid(v)

                    Case "targetstoreidhash"
                        TargetStoreHash = Long.Parse(v, Globalization.NumberStyles.HexNumber)

                    Case "targetstoretype"
                        'store type
                        TargetStoreType = v

                    Case "targetstorex500"
                        TargetStoreX500 = v

                    Case "targetstorefile"
                        TargetStorePST = v

                    Case "targetstorename"
                        TargetStoreName = v

                    Case "targetstoreserver"
                        TargetStoreServer = v

                    Case "targetstoreentryid"
                        TargetStoreEntryID = v

                End Select

            End If
        Next

        'hardcode the name if public folders
        If SourceStoreType = "PublicFolders" Then SourceStoreName = "PublicFolders"
        If TargetStoreType = "PublicFolders" Then TargetStoreName = "PublicFolders"

    End Sub
    Public Overrides Function ToString() As String
        ' Produces a label such as [PST]Archive == [PublicFolders]PublicFolders, with each name
        ' passed through ToSafeFileName.
        Return String.Format("[{0}]{1} == [{2}]{3}", SourceStoreType, SourceStoreName.ToSafeFileName, TargetStoreType, TargetStoreName.ToSafeFileName)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        If format.Equals("props", StringComparison.OrdinalIgnoreCase) Then
            Dim sb As New StringBuilder
            ' GetFields with no flags returns only public fields, so the private regex is left
            ' out. Each of the sixteen store fields appears once as Name: value, and an unset
            ' string prints as an empty value.
            Dim fields() As System.Reflection.FieldInfo = Me.GetType.GetFields()

            For Each f As Reflection.FieldInfo In fields
                sb.Append(f.Name).Append(": ").AppendLine(Convert.ToString(f.GetValue(Me)))
            Next

            Return sb.ToString
        Else
            ' Any other format string falls back to the pair label.
            Return ToString()
        End If
    End Function
End Class
