''' <summary>Kind of entry ID, as EntryID.EntryIDType tells it from the bytes.</summary>
Public Enum EntryIDTypes
    Unknown
    Store
    ShortTermEntryID
    ExchangeFolder
    ExchangeMessage
    AddrEntry
End Enum
