' Lists the kinds of folder table and defines a disposable folder-table contract with a
' ContentsChanged event, start and stop notification calls, an ID, and tracking of the last use
' and of an in-progress call.
Imports Mapi.NET.Flags
Imports Mapi.NET.Enums
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Sub_Structures
Imports Mapi.NET.Wrappers
Imports System.Collections.Concurrent

''' <summary>
''' No values are assigned, so Contents is 0 and Rules is 8; reordering or inserting members changes
''' the stored numbers.
''' </summary>
Public Enum FolderTableTypes
    Contents
    DeletedContents
    AssociatedContents
    DeletedAssociatedContents
    DeletedFolders
    HierarchyOneLevel
    HierarchySubtree
    Permissions
    Rules
End Enum
Public Interface IFolderTable
    Inherits IDisposable
    Sub UpdateLastUseOfInterface()
    ReadOnly Property TableID As Guid
    Event ContentsChanged(Notif As NOTIFICATION_TABLE, tag As Object)
    ReadOnly Property InCall As Boolean
    ReadOnly Property LastUseOfInterface As Date
    Sub StartNotifications(Optional tag As Object = Nothing)
    Sub StopNotifications()
End Interface
