Namespace Flags

    <Flags()>
    Public Enum AdviseFlags As UInteger
        ''' <summary>
        ''' Event bits combine into one mask, so NewMail Or ObjectCreated is &amp;H6; None sets no
        ''' event bit.
        ''' </summary>
        None = &H0
        '' some information was lost because memory is running low
        CriticalError = &H1
        '' mail has been delivered to someone's mailbox
        NewMail = &H2
        '' a new object has been created in the container
        ObjectCreated = &H4
        '' an object has been deleted from the container
        ObjectDeleted = &H8
        '' an object in the container has been modified
        ObjectModified = &H10
        '' an object has moved from one container to another
        ObjectMoved = &H20
        '' an object was copied from one container to another
        ObjectCopied = &H40
        '' a search has completed
        SearchComplete = &H80
        '' a table in the hierarchy has changed
        TableModified = &H100
        '' a status object has been modified
        StatusObjectModified = &H200
        '' a mail has been submitted (note: not currently supported by MAPI)
        MailSubmitted = &H400
        '' a connection has to a message store has been severed
        ConnectionDropped = &H800
        ''' <summary>
        ''' The two high bits are options, not events, and Extended needs the UInteger base type.
        ''' </summary>
        ReturnLongTermEntryIDs = &H20000000
        Extended = &H80000000UI
        ' Names the callers use for the members above (aliases).
        fnevCriticalError = CriticalError
        fnevNewMail = NewMail
        fnevObjectCreated = ObjectCreated
        fnevObjectDeleted = ObjectDeleted
        fnevObjectModified = ObjectModified
        fnevObjectMoved = ObjectMoved
        fnevObjectCopied = ObjectCopied
        fnevSearchComplete = SearchComplete
        fnevTableModified = TableModified
        fnevStatusObjectModified = StatusObjectModified
        fnevConnectionDropped = ConnectionDropped
        fnevReserved = &H40000000
        fnevExtended = Extended
        AllFlags = CriticalError Or NewMail Or ObjectCreated Or ObjectDeleted Or ObjectModified Or ObjectMoved Or ObjectCopied Or SearchComplete Or TableModified Or StatusObjectModified
        MAPI_ERRORS_RETURNED = &H40380
    End Enum

End Namespace
