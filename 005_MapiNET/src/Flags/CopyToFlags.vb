Namespace Flags

    <Flags()>
    Public Enum CopyToFlags As UInteger
        None = &H0
        ''' <summary>
        ''' Fail fast if errors are returned by IMessage::CopyTo.
        ''' </summary>
        DeclineOk = &H4
        ''' <summary>
        ''' ShowDialog is &amp;H8 here, not &amp;H2 as in CopyMessagesFlags; here &amp;H2 means
        ''' DoNotOverwrite.
        ''' </summary>
        ShowDialog = &H8
        ''' <summary>
        ''' Instead of copying properties from the source object, move them properties to the destination object
        ''' </summary>
        Move = &H1
        ''' <summary>
        ''' Do not overwrite any properties that are already set in the destination object.
        ''' </summary>
        DoNotOverwrite = &H2
        ' Names the callers use for the members above (aliases).
        _NONE = None
        NoReplace = DoNotOverwrite
        MAPI_NOREPLACE = DoNotOverwrite
        DontOverwrite = DoNotOverwrite
        DontOverwriteProps = DoNotOverwrite
        CopyToDontOverwriteProps = DoNotOverwrite
        DoNotOverwriteExistingProps = DoNotOverwrite
    End Enum

End Namespace
