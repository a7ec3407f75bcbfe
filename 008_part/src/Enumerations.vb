''' <summary>
''' Enumeration of supported synchronization modes.
''' </summary>
Public Enum Modes
    ''' <summary>
    ''' Zero is the default for any unset Modes value, so such a value reads as None; the later
    ''' members take 1, 2 and 3.
    ''' </summary>
    None = 0
    MailboxToMailboxSync
    MailboxToPstSync
    PublicFolderToMailboxSync
End Enum

''' <summary>
''' No member has an explicit value, so srcMailbox is 0 and each later member is one higher, up to
''' dstServer at 5.
''' </summary>
Public Enum M2MReqParams
    srcMailbox
    dstMailbox
    srcCreds
    dstCreds
    srcServer
    dstServer
End Enum


Public Enum M2MOptParams
    logPath
    overwriteLog
    srcFolderDeletes
    dstFolderDeletes
    preferSrcFolderProps
    preferDstFolderProps
    recreateSrcFolderDelete
    recreateDstFolderDelete
End Enum
