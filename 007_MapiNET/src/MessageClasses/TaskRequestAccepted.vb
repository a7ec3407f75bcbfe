' An accepted task request, held as a Message subclass that adds nothing yet. Construction goes
' straight to Message in one of two ways. It can start from an IMessage already opened in a store,
' with disposeWithStore passed along. Or it can open an EntryID through a parent folder, a store
' or a session, using the flags type that source takes.
Imports Mapi.NET.COM
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers

Namespace MessageClasses

    Public Class TaskRequestAccepted
        Inherits Message

#Region " Constructors"

        Friend Sub New(iMsg As IMessage, store As Store, disposeWithStore As Boolean)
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

#End Region

#Region " Properties "

#End Region

#Region " Methods"

#End Region

#Region " Event Handlers "

#Region " Private Methods "

#End Region

#End Region

    End Class

End Namespace
