' Adds no members to Report: its four Friend constructors forward unchanged to the matching Report
' constructors, taking either a COM.IMessage with its Store and dispose flag, or an EntryID with a
' Folder, Store or Session and matching flags.
Imports Mapi.NET.Enums
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Flags

Namespace MessageClasses
Public Class RecallReport : Inherits Report
    Friend Sub New(iMsg As COM.IMessage, store As Store, disposeWithStore As Boolean)
        MyBase.New(iMsg, store, disposeWithStore)
    End Sub

    Friend Sub New(messageID As EntryID, parentFolder As Folder, Flags As ContainerOpenEntryFlags)
        MyBase.New(messageID, parentFolder, Flags)
    End Sub

    Friend Sub New(messageID As EntryID, store As Store, Flags As StoreOpenEntryFlags)
        MyBase.New(messageID, store, Flags)
    End Sub

    Friend Sub New(messageID As EntryID, sess As Session, Flags As SessionOpenEntryFlags)
        MyBase.New(messageID, sess, Flags)
    End Sub

End Class
End Namespace
