Namespace Flags
    ''' <summary>
    ''' No member is 0, so a status with no bits prints as 0; Highlighted Or Tagged is &amp;H3.
    ''' </summary>
    <Flags()>
    Public Enum MessageStatus As UInteger
        ''' <summary>
        ''' Message is marked for deletion.
        ''' </summary>
        MarkedForDelete = &H00000008

        ''' <summary>
        ''' Message is hidden from the hierarchy table
        ''' </summary>
        Hidden = &H00000004

        ''' <summary>
        ''' Message is highlighted
        ''' </summary>
        Highlighted = &H00000001

        ''' <summary>
        ''' Message is deleted from the server
        ''' </summary>
        RemoteDelete = &H00002000

        ''' <summary>
        ''' Message is not fully downloaded.
        ''' </summary>
        RemoteDownload = &H00001000

        Tagged = &H00000002
    End Enum
End Namespace
