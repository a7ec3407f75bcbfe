' A task message, as a Message subclass with no members of its own. Its four Friend constructors
' pass their arguments unchanged to the matching Message constructors. One wraps an already opened
' IMessage and its store. The others open an EntryID through a folder, a store or a session, each
' with that source's own flags.
Imports Mapi.NET.COM
Imports Mapi.NET.Flags
Imports Mapi.NET.TagTypes

Namespace MessageClasses

    Public Class Task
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
