' Reads a sync task's tracking store from the SyncTasks folder under the configured task queue
' path and writes its contents to the pipeline as PowerShell objects. ProcessRecord finds the
' store file by SyncTrackingID and opens its Folders and Messages tables. It then emits either one
' summary object of per-action message counts, labelled from a companion props file, or one object
' per tracked message, optionally limited to one or more folders. Folder IDs pass through the
' nested transformer, which uses FromHex to turn hex strings into 22-byte arrays. StopProcessing
' sets a flag that each per-item callback copies into its cancel argument, which ends enumeration
' early.
Imports System.IO
Imports System.Data.NoSQL.ObjectStore
Imports System.Management.Automation
Imports System.Text.RegularExpressions
Imports ServiceSettings
Imports MapiSyncEngine
Imports System.ServiceProcess

Imports System.Collections.Generic

''' <summary>
''' With detail as the default set, omitting -Summarize gives per-message output; Summarize is the
''' only parameter unique to the summarize set, so supplying it selects that branch.
''' </summary>
<Cmdlet(VerbsCommon.Get, "ItemTrackingDetail", DefaultParameterSetName:="detail")>
Public Class GetItemTrackingDetail
    Inherits PSCmdlet

    ''' <summary>
    ''' Created with each cmdlet instance; only TaskQueuePath is read from it, to locate the
    ''' SyncTasks folder.
    ''' </summary>
    Dim Settings As New SyncServiceSettings()
    Private _ostTracking As ObjectStore
    Private _ostTrackingTableFolders As ObjectTable(Of FolderTrackingItem)
    Private _ostTrackingTableMessages As ObjectTable(Of MessageTrackingItem)

    ''' <summary>
    ''' Set by StopProcessing, which PowerShell calls from another thread, and read by every item
    ''' callback; it is cleared at the start of each ProcessRecord call.
    ''' </summary>
    Private _stopped As Boolean

    Protected Overrides Sub StopProcessing()
        _stopped = True
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' For example, a TaskQueuePath of D:\Queue gives D:\Queue\SyncTasks.
        Dim SyncTasksPath As String = Path.Combine(Settings.TaskQueuePath, "SyncTasks")
        _stopped = False

        'Find the OBS file named after this id...
        Dim files As String() = Directory.GetFiles(SyncTasksPath, String.Format("{0}.tracking.obs", SyncTrackingID))
        ' GetFiles treats the built name as a search pattern; when nothing matches, the cmdlet
        ' returns with no output and no error, and otherwise only the first match is used.
        If (files.Length = 0) Then
            Exit Sub
        End If
        ' The nested Using blocks dispose both tables and then the store on every exit path,
        ' including the Exit Sub in the folder-list branch.
        Using ost As New ObjectStore(Path.GetFileName(files.First()), SyncTasksPath, Nothing)
            Using folderstracking As ObjectTable(Of FolderTrackingItem) = ost.CreateTable(Of FolderTrackingItem)("Folders", FolderTrackingItem.Descriptor)
                Using itemstracking As ObjectTable(Of MessageTrackingItem) = ost.CreateTable(Of MessageTrackingItem)("Messages", MessageTrackingItem.Descriptor)
                    ' Attaches a named note property to an output object; the summary and all
                    ' three per-item callbacks build their output through it.
                    Dim AddNote As Action(Of PSObject, String, Object) = Sub(ps As PSObject, prop As String, value As Object)
                                                                             ps.Properties.Add(New PSNoteProperty(prop, value))
                                                                         End Sub
                    If ParameterSetName = "summarize" Then
                        ' The props path is derived from the store path, so ...\abc.tracking.obs
                        ' becomes ...\abc.!props.txt; ReadAllText throws if that file is absent,
                        ' so a summary needs both files.
                        Dim propfile As String = File.ReadAllText(files(0).Replace(".tracking.obs", ".!props.txt"))
                        Dim trackingInfo As New TrackingTablePropsConverter(propfile)

                        Dim ps As New PSObject()
                        AddNote(ps, "TrackingInfoName", trackingInfo.ToString())

                        Dim cnt As Int64
                        ' Each group pairs a row count with the grouped action value, which is
                        ' cast to the ItemActions enum and used as the property name: groups
                        ' counting 5 and 3 give two properties, with values 5 and 3, plus
                        ' TotalCount 8.
                        For Each groupping As (Int64, Object()) In itemstracking.CountOf("action", "action")
                            AddNote(ps, String.Format("{0}", CType(groupping.Item2(0), MessageTrackingItem.ItemActions).ToString()), groupping.Item1)
                            cnt += groupping.Item1
                        Next
                        AddNote(ps, "TotalCount", cnt)
                        WriteObject(ps)
                    Else
                        ' With no folder filter, every row of the Messages table is emitted.
                        If Me.FolderID Is Nothing Then
                            Dim totalItems As Long = itemstracking.Count
                            Dim counter As Integer = 0
                            Dim prog As New ProgressRecord(0, "Get-ItemTrackingDetail", String.Format("Enumerating {0:n0} Items...", totalItems))

                            itemstracking.ProcessItems(Sub(objID As Guid, item As MessageTrackingItem, tag As Object, ByRef cancel As Boolean)
                                                           Dim ps As New PSObject()
                                                           ' Literal backslashes are doubled first, and then
                                                           ' each U+FFFE character becomes a single backslash,
                                                           ' so A\B followed by U+FFFE and then C is shown as
                                                           ' A\\B\C; the order keeps the two kinds of separator
                                                           ' distinct.
                                                           AddNote(ps, "FolderPath", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\"))
                                                           AddNote(ps, "Subject", item.Subject)
                                                           AddNote(ps, "MessageClass", item.MsgClass)
                                                           AddNote(ps, "LastAction", item.Action)
                                                           AddNote(ps, "LastState", item.State)
                                                           AddNote(ps, "SourceModified", item.srcModified)
                                                           AddNote(ps, "TargetModified", item.dstModified)

                                                           AddNote(ps, "SourceItemID", item.srcItem.ToHex)
                                                           AddNote(ps, "SourceParentID", item.srcParent.ToHex)
                                                           AddNote(ps, "TargetItemID", item.dstItem.ToHex)
                                                           AddNote(ps, "TargetParentID", item.dstParent.ToHex)

                                                           SetDefaultDisplayProps(ps, "FolderPath", "Subject", "LastState", "LastAction")

                                                           WriteObject(ps)
                                                           ' Copying the stop flag into cancel lets Ctrl+C end
                                                           ' ProcessItems after the current item instead of
                                                           ' running to the end of the table.
                                                           cancel = _stopped

                                                           counter += 1
                                                           ' The counter is incremented before use, so 50 of
                                                           ' 200 items reports 25 and the last item reports
                                                           ' 100.
                                                           prog.PercentComplete = CInt(100.0 * (counter / totalItems))
                                                           WriteProgress(prog)

                                                       End Sub)
                        Else
                            ' A list of IDs arrives here. A single ID is a Byte(), which is excluded
                            ' from this branch, so it goes to the single-ID query below.
                            If TypeOf FolderID Is IEnumerable AndAlso Not TypeOf FolderID Is Byte() Then
                                ' FolderID is a collection here because the transformer returns
                                ' arrays unchanged; each element is therefore transformed at the
                                ' query below. A single string has already become a Byte() by this
                                ' point, so the Byte() test also keeps it out of this branch.
                                Dim processor As ObjectTable(Of MessageTrackingItem).D_ItemProcessor

                                ' The denominator is the count of the whole table, while only rows
                                ' that match a listed folder reach the callback.
                                Dim totalItems As Long = itemstracking.Count
                                Dim counter As Integer = 0
                                Dim prog As New ProgressRecord(0, "Get-ItemTrackingDetail", String.Format("Enumerating {0:n0} Items...", totalItems))

                                ' One callback is built once and reused for every folder query, so
                                ' counter and the progress record carry over from one folder to
                                ' the next.
                                processor = Sub(objID As Guid, item As MessageTrackingItem, tag As Object, ByRef cancel As Boolean)
                                                Dim ps As New PSObject
                                                AddNote(ps, "FolderPath", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\"))
                                                AddNote(ps, "Subject", item.Subject)
                                                AddNote(ps, "MessageClass", item.MsgClass)
                                                AddNote(ps, "LastAction", item.Action)
                                                AddNote(ps, "LastState", item.State)
                                                AddNote(ps, "SourceModified", item.srcModified)
                                                AddNote(ps, "TargetModified", item.dstModified)

                                                AddNote(ps, "SourceItemID", item.srcItem.ToHex)
                                                AddNote(ps, "SourceParentID", item.srcParent.ToHex)
                                                AddNote(ps, "TargetItemID", item.dstItem.ToHex)
                                                AddNote(ps, "TargetParentID", item.dstParent.ToHex)

                                                SetDefaultDisplayProps(ps, "FolderPath", "Subject", "LastState", "LastAction")

                                                WriteObject(ps)
                                                cancel = _stopped

                                                counter += 1
                                                prog.PercentComplete = CInt(100.0 * (counter / totalItems))
                                                WriteProgress(prog)

                                            End Sub
                                ' Each folder runs its own query, so a repeated ID, or an item
                                ' whose source parent and target parent are both listed, is
                                ' emitted more than once.
                                For Each fid In CType(FolderID, IEnumerable)
                                    ' Transform is called directly with no engine context, which
                                    ' it never reads; a string becomes bytes, a byte array is
                                    ' length-checked, and an invalid element throws and stops the
                                    ' loop.
                                    itemstracking.ProcessItems(processor, "srcParent=@fid or dstParent=@fid", ("fid", New _folderIDtransformer().Transform(Nothing, fid)))
                                Next
                                ' Returning here skips the single-folder query below; the Using
                                ' blocks still dispose the tables and the store.
                                Exit Sub
                            End If


                            ' For a single folder, FolderID already holds the transformed value
                            ' and is bound directly as @fid, which matches either the source or
                            ' the target parent.
                            Dim totalItems2 As Long = itemstracking.Count
                            Dim counter2 As Integer = 0
                            Dim prog2 As New ProgressRecord(0, "Get-ItemTrackingDetail", String.Format("Enumerating {0:n0} Items...", totalItems2))
                            itemstracking.ProcessItems(Sub(objID As Guid, item As MessageTrackingItem, tag As Object, ByRef cancel As Boolean)
                                                           Dim ps As New PSObject
                                                           AddNote(ps, "FolderPath", item.FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\"))
                                                           AddNote(ps, "Subject", item.Subject)
                                                           AddNote(ps, "MessageClass", item.MsgClass)
                                                           AddNote(ps, "LastAction", item.Action)
                                                           AddNote(ps, "LastState", item.State)
                                                           AddNote(ps, "SourceModified", item.srcModified)
                                                           AddNote(ps, "TargetModified", item.dstModified)

                                                           AddNote(ps, "SourceItemID", item.srcItem.ToHex)
                                                           AddNote(ps, "SourceParentID", item.srcParent.ToHex)
                                                           AddNote(ps, "TargetItemID", item.dstItem.ToHex)
                                                           AddNote(ps, "TargetParentID", item.dstParent.ToHex)

                                                           SetDefaultDisplayProps(ps, "FolderPath", "Subject", "LastState", "LastAction")

                                                           WriteObject(ps)
                                                           cancel = _stopped

                                                           counter2 += 1
                                                           prog2.PercentComplete = CInt(100.0 * (counter2 / totalItems2))
                                                           WriteProgress(prog2)

                                                       End Sub, "srcParent=@fid or dstParent=@fid", ("fid", FolderID))

                        End If
                    End If
                End Using
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Read the given hexEncoded string into an array of bytes.
    ''' </summary>
    Friend Shared Function FromHex(hexEncoded As String) As Byte()
        ' Both Nothing and an empty string give Nothing rather than an empty array.
        If (hexEncoded Is Nothing) Then
            Return Nothing
        End If

        If (hexEncoded.Length = 0) Then
            Return Nothing
        End If

        Try
            ' CInt rounds half to even, so a length of 5 gives 2 bytes and drops the last
            ' character, while a length of 7 gives 4 and the Substring call fails.
            Dim l As Int32 = CInt(hexEncoded.Length / 2)
            Dim res(l - 1) As Byte

            For i As Int32 = 0 To l - 1
                ' Each pair of characters is parsed as base 16, so "0A1F" yields the bytes 10 and
                ' 31.
                res(i) = Convert.ToByte(hexEncoded.Substring(i * 2, 2), 16)
            Next

            Return res
        Catch ex As Exception
            ' Every conversion or range error is rethrown as a FormatException that quotes the
            ' input and keeps the original as the inner exception.
            Throw New FormatException("The provided string does not appear to be Hex encoded:" & Chr(13) & Chr(10) & hexEncoded & Chr(13) & Chr(10), ex)
        End Try

    End Function


    ''' <summary>
    ''' Runs while the FolderID parameter is bound. It turns a 44-character hex string into 22
    ''' bytes, length-checks a byte array, unwraps a PSObject that holds either type, and passes
    ''' every other value through unchanged.
    ''' </summary>
    Private Class _folderIDtransformer
        Inherits ArgumentTransformationAttribute
        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
            If inputData Is Nothing Then Return Nothing

            ' The loop repeats only after a PSObject is unwrapped, so a wrapped string or byte
            ' array gets the same checks as a bare one.
            While True
                If TypeOf inputData Is String Then
                    Dim val As String = CStr(inputData)
                    ' Requires exactly 44 characters, two hex digits for each of the 22 bytes.
                    If val.Length <> (22 * 2) Then
                        Throw New ValidationMetadataException("The FolderID property is not a parseable hex string value.")
                    End If
                    If Regex.IsMatch(val, "\A[0-9a-fA-F]+\z") = False Then
                        Throw New ValidationMetadataException("The FolderID property contains text that is not valid for a hex string value.")
                    End If

                    Return GetItemTrackingDetail.FromHex(val)

                ElseIf TypeOf inputData Is Byte() Then
                    Dim val As Byte() = CType(inputData, Byte())
                    If val.Length <> 22 Then
                        Throw New ValidationMetadataException("The FolderID property is not the correct length.  Must be 22 bytes.")
                    End If
                    Return inputData

                ElseIf TypeOf inputData Is PSObject Then
                    Dim wrappedObj As PSObject = CType(inputData, PSObject)
                    ' Any other base object is returned still wrapped and is not validated.
                    If TypeOf wrappedObj.BaseObject Is String OrElse TypeOf wrappedObj.BaseObject Is Byte() Then
                        inputData = wrappedObj.BaseObject
                    Else
                        Return inputData
                    End If
                Else
                    Return inputData
                End If
            End While

        End Function
    End Class

    ''' <summary>
    ''' Shared by both parameter sets; it can come from position 0 or from a SyncTrackingID property
    ''' on piped objects.
    ''' </summary>
    <Parameter(Position:=0, ValueFromPipelineByPropertyName:=True, Mandatory:=True, ParameterSetName:="detail")>
    <Parameter(Position:=0, ValueFromPipelineByPropertyName:=True, Mandatory:=True, ParameterSetName:="summarize")>
    <ValidateNotNull()>
    Public Property SyncTrackingID As String

    ''' <summary>
    ''' The aliases let piped objects that carry SourceFolderID or TargetFolderID bind to this
    ''' parameter by property name; the transformer runs before the value is stored.
    ''' </summary>
    <Parameter(Position:=1, ValueFromPipelineByPropertyName:=True, Mandatory:=False, ParameterSetName:="detail")>
    <_folderIDtransformer()>
    <[Alias]({"SourceFolderID", "TargetFolderID"})>
    Public Property FolderID As Object

    <Parameter(Mandatory:=False, ParameterSetName:="detail")>
    Public Property ShowTokenizedPaths As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="summarize")>
    Public Property Summarize As SwitchParameter

End Class
