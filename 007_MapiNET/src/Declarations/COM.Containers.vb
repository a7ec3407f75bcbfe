Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
Partial Public Class IMAPIContainer
    ''' <summary>
    ''' Records the time of use in lastUse before delegating to the native call, as every container
    ''' method here does.
    ''' </summary>
    Public Function GetContentsTable(Flags As GetContentsTableFlags, ByRef Table As IMAPITable) As HResult
        lastUse = Date.Now
        Return __GetContentsTable(Me, Flags, Table)
    End Function
    ''' <summary>
    ''' In this overload the flag word's bits are reinterpreted as unsigned. A value with the high
    ''' bit set, such as &amp;H80000000 (negative as an Integer), keeps its bit pattern instead of
    ''' failing a range check.
    ''' </summary>
    Public Function GetContentsTable(Flags As Integer, ByRef Table As IMAPITable) As HResult
        Return GetContentsTable(CType(UFlags(Flags), GetContentsTableFlags), Table)
    End Function

    Public Function GetHierarchyTable(Flags As GetHierarchyTableFlags, ByRef Table As IMAPITable) As HResult
        lastUse = Date.Now
        Return __GetHierarchyTable(Me, Flags, Table)
    End Function
    ''' <summary>
    ''' Applies the same bit reinterpretation as the contents-table overload.
    ''' </summary>
    Public Function GetHierarchyTable(Flags As Integer, ByRef Table As IMAPITable) As HResult
        Return GetHierarchyTable(CType(UFlags(Flags), GetHierarchyTableFlags), Table)
    End Function

    ''' <summary>Opens a child folder or an item of this container and wraps it as T.</summary>
    Public Function OpenEntry(Of T As IUnknown)(EntryID As EntryID, InterfaceID As Guid?, Flags As ContainerOpenEntryFlags, ByRef ObjType As Integer, ByRef obj As T) As HResult
        ' type_ and unk are locals because the lambda passed to WithEntryID cannot capture ByRef
        ' parameters; their values are copied out after the call.
        lastUse = Date.Now
        Dim unk As IUnknown = Nothing
        Dim type_ As Integer = 0
        ' A Nothing EntryID reaches the native call as count 0 and a null pointer. The flags are
        ' converted back to Integer bits for the native signature.
        Dim hr = WithEntryID(EntryID, Function(cb, ptr) __OpenEntry(Me, cb, ptr, MG(InterfaceID), IFlags(Flags), type_, unk))
        ' ObjType is assigned even when the call fails, and stays 0 unless the native call wrote
        ' it.
        ObjType = type_
        ' On failure obj is left untouched; on success CastTo wraps the opened object as T.
        If hr.Success Then obj = CastTo(Of T)(unk)
        Return hr
    End Function
End Class

Partial Public Class IMAPIFolder
    Public Function CreateMessage(InterfaceID As Guid?, Flags As CreateMessageFlags, ByRef Message As IMessage) As HResult
        lastUse = Date.Now
        Return __CreateMessage(Me, MG(InterfaceID), Flags, Message)
    End Function

    Public Function CopyMessages(EntryIDs As EntryID(), InterfaceID As Guid?, DestFolder As IMAPIFolder, ParentWindowHandle As IntPtr, Progress As IMAPIProgress, Flags As CopyMessagesFlags) As HResult
        lastUse = Date.Now
        ' The entry IDs are converted to a native list for the call. DestFolder's pointer is taken
        ' directly, so DestFolder must not be Nothing.
        Return __CopyMessages(Me, CType(EntryIDs, LPEntryIDList), MG(InterfaceID), DestFolder.ToPointer(False), ParentWindowHandle, Progress, Flags)
    End Function

    Public Function DeleteMessages(EntryIDs As EntryID(), ParentWindowHandle As IntPtr, Progress As IMAPIProgress, Flags As DeleteMsgFlags) As HResult
        lastUse = Date.Now
        Return __DeleteMessages(Me, CType(EntryIDs, LPEntryIDList), ParentWindowHandle, Progress, Flags)
    End Function

    ''' <summary>With CreateFolderFlags.Unicode the name and comment go as Unicode strings.</summary>
    Public Function CreateFolder(FolderType As FolderTypes, FolderName As String, FolderComment As String, InterfaceID As Guid?, Flags As CreateFolderFlags, ByRef Folder As IMAPIFolder) As HResult
        lastUse = Date.Now
        ' Example: when Flags includes Unicode, the name and comment go through the Unicode entry
        ' point; otherwise the same arguments go to the other entry point.
        If (Flags And CreateFolderFlags.Unicode) = CreateFolderFlags.Unicode Then
            Return __CreateFolderUni(Me, FolderType, FolderName, FolderComment, MG(InterfaceID), Flags, Folder)
        End If
        Return __CreateFolder(Me, FolderType, FolderName, FolderComment, MG(InterfaceID), Flags, Folder)
    End Function

    Public Function CopyFolder(EntryID As EntryID, InterfaceID As Guid?, DestFolder As IMAPIFolder, NewFolderName As String, ParentWindowHandle As IntPtr, Progress As IMAPIProgress, Flags As CopyFolderFlags) As HResult
        lastUse = Date.Now
        ' Only the source folder's entry ID is marshalled, and its buffer exists only for the
        ' duration of the native call.
        Return WithEntryID(EntryID, Function(cb, ptr) __CopyFolder(Me, cb, ptr, MG(InterfaceID), DestFolder.ToPointer(False), NewFolderName, ParentWindowHandle, Progress, Flags))
    End Function

    Public Function DeleteFolder(EntryID As EntryID, ParentWindowHandle As IntPtr, Progress As IMAPIProgress, Flags As DeleteFolderFlags) As HResult
        lastUse = Date.Now
        ' Uses the same entry-ID handling as CopyFolder: a Nothing EntryID goes as count 0 with a
        ' null pointer.
        Return WithEntryID(EntryID, Function(cb, ptr) __DeleteFolder(Me, cb, ptr, ParentWindowHandle, Progress, Flags))
    End Function
End Class
End Namespace
