Namespace Flags
''' <summary>
''' The profile tags that Profiles/* and MessageClasses/* name bare (files that import Mapi.NET.Flags,
''' or Mapi.NET.Flags.DefinedPropTags). A module, so its members are in scope wherever the Flags
''' namespace is imported. Values are the members of Mapi.NET.Tags.
''' </summary>
Public Module DefinedPropTags
    Public Const PR_MDB_PROVIDER As Tags = Tags.PR_MDB_PROVIDER
    Public Const PR_EMSMDB_SECTION_UID As Tags = Tags.PR_EMSMDB_SECTION_UID
    Public Const PR_PROVIDER_UID As Tags = Tags.PR_PROVIDER_UID
    Public Const PR_SERVICE_UID As Tags = Tags.PR_SERVICE_UID
    Public Const PR_PROVIDER_DISPLAY_A As Tags = Tags.PR_PROVIDER_DISPLAY_A
    Public Const PR_DISPLAY_NAME_A As Tags = Tags.PR_DISPLAY_NAME_A
    Public Const PR_ADDRBOOK_FOLDER_EIDS As Tags = Tags.PR_ADDRBOOK_FOLDER_EIDS
    Public Const PR_ADDRBOOK_MDB_EIDS As Tags = Tags.PR_ADDRBOOK_MDB_EIDS
    Public Const PR_PST_HIDDEN_STORE_PROVIDERS As Tags = Tags.PR_PST_HIDDEN_STORE_PROVIDERS
    Public Const PR_PST_PATH As Tags = Tags.PR_PST_PATH
    Public Const PR_PST_PATH_A As Tags = Tags.PR_PST_PATH_A
    Public Const PR_PST_MAILBOX_GUID As Tags = Tags.PR_PST_MAILBOX_GUID
    Public Const PR_PST_ENCRYPTION As Tags = Tags.PR_PST_ENCRYPTION
End Module
End Namespace
