' A declined task request as a bare Message subclass, so all of its behaviour comes from Message.
' The four constructors mirror the ones on Message. One wraps an opened IMessage. The others open
' an EntryID through a Folder with ContainerOpenEntryFlags, a Store with StoreOpenEntryFlags, or a
' Session with SessionOpenEntryFlags.
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Flags.DefinedPropTags
Imports Mapi.NET.Wrappers

Namespace MessageClasses

    Public Class TaskRequestDeclined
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
