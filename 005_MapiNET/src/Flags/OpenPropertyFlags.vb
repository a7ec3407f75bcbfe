Namespace Flags

    ''' <summary>
    ''' The "Create" flag is only valid on streams. It informs the provider to open the stream for write access and to create the stream if it does not exist, as well as to truncate the base property value so that the stream starts off empty.
    ''' </summary>
    <Flags()>
    Public Enum OpenPropertyFlags As UInteger
        None = &H00
        Create = &H00000002
        'Deferred errors should be allowed when requesting write-access to a streamable property. This allows write operations to complete more quickly. Errors will be returned on a Release.
        Deferred = &H00000008
        ''' <summary>
        ''' Modify is the read-write bit; Create Or Modify gives &amp;H3, and Deferred Or Modify
        ''' gives &amp;H9.
        ''' </summary>
        Modify = &H00000001
    End Enum

End Namespace
