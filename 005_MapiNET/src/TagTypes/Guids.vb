' Names unsigned 32-bit tag values, giving readable aliases for the PR_ constants.
Imports System
Namespace TagTypes
Public Enum Guids As UInt32
    ''' <summary>
    ''' Aliases share values with PR_ members, so ToString may return either name.
    ''' </summary>
    AssociatedSharingProvider = PR_ASSOCIATED_SHARING_PROVIDER
    ContactVersion = PR_CONTACT_VERSION
    FormClassId = PR_FORM_CLSID
    FormDesignerGuid = PR_FORM_DESIGNER_GUID
    PR_ASSOCIATED_SHARING_PROVIDER = 245366856
    PR_CHANGE_NOTIFICATION_GUID = 1714880584
    PR_CONTACT_VERSION = 978452552
    PR_FORM_CLSID = 855769160
    PR_FORM_DESIGNER_GUID = 856227912
End Enum
End Namespace
