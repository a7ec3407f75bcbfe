Namespace Flags

    <Flags()>
    Public Enum FolderRights As UInteger
        'This is not a MAPI property
        NoRights = &H000000

        ''' <summary>
        ''' Simple read permission for reading only top-level properties of objects within the folder.
        ''' </summary>
        ''' <remarks>
        ''' Enables the user to open a message only by setting the MAPI_BEST_ACCESS flag in the IMAPIContainer::OpenEntry or IMsgStore::OpenEntry call.
        ''' IMessage::SubmitMessage fails if the message is not sent with MAPI_BEST_ACCESS and the user has only this right.
        ''' </remarks>
        ReadAny = &H000001

        '  Create rights
        '----------------------
        ' Create messages or sub-folders in the folder.
        Create = &H000002

        ' Edit rights
        '----------------------
        ' Owner can modify objects the user created in the folder.
        EditOwned = &H000008

        ' Delete rights
        '----------------------
        ' Owner can delete objects the user created in the folder.
        DeleteOwned = &H000010

        ' Edit rights
        '----------------------
        ' Supervisor can modify objects created by other users.
        EditAny = &H000020

        ' Delete rights
        '----------------------
        ' Supervisor can delete objects created by other users.
        DeleteAny = &H000040

        '  Other rights
        ' ---------------------
        '  Create move sub-folders within this folder.
        CreateFolder = &H000080

        '  Owner of the folder.
        FolderOwner = &H000100

        ' Deciphered by the client
        '----------------------
        ' True if the folder contains objects and will be displayed in the recipient's Contacts folder in Microsoft Outlook.
        Contact = &H000200

        '  Folder is seen by user
        ' ----------------------.
        '  For future use.
        Visible = &H000400

        '  Simple read permissions for free/busy information in the Schedule+ Free Busy System.
        FreeBusySimple = &H000800

        '  Enables everything in fbSimple plus the subject, body, location fields, all recurrence information and private flag for each event listed on the Personal Calendar.
        FreeBusyDetailed = &H001000

        '  Role combinations.
        '  Read and modify items or files in the folder including creating messages, creating sub-folders and changing properties of the folder.
        RoleOwner = 1531
        ''' <summary>
        ''' Roles are exact bit sets; RoleOwner 1531 is ReadAny, Create, EditOwned, DeleteOwned,
        ''' EditAny, DeleteAny, CreateFolder, FolderOwner and Visible, and RoleOwnerContact 2043
        ''' adds Contact &amp;H200.
        ''' </summary>
        RoleOwnerContact = 2043
        ''' <summary>
        ''' No role includes FreeBusySimple or FreeBusyDetailed, so mask those out before matching a
        ''' rights value to a role.
        ''' </summary>
        RolePublishingEditor = 1275
        RoleEditor = 1147
        RolePublishingAuthor = 1179
        RoleAuthor = 1051
        RoleNonEditingAuthor = 1043
        ''' <summary>
        ''' Reviewer 1025 is Visible &amp;H400 plus ReadAny &amp;H1, and Contributor 1026 is Visible
        ''' plus Create.
        ''' </summary>
        RoleReviewer = 1025
        RoleContributor = 1026
    End Enum

    ''' <summary>
    ''' Not marked Flags, because each member is a whole role value compared with =.
    ''' </summary>
    Public Enum FolderRoles As UInteger
        None = 0
        ''' <summary>
        ''' Same numbers as the FolderRights roles, so keep both enums in step.
        ''' </summary>
        Owner = 1531

        'Contacts
        OwnerContact = 2043

        'Mail
        PublishingEditor = 1275
        Editor = 1147
        PublishingAuthor = 1179
        Author = 1051
        NonEditingAuthor = 1043
        Reviewer = 1025
        Contributor = 1026

        ''' <summary>
        ''' No defined rights bit lies in &amp;HF0000000, so Custom never equals a combination of
        ''' them.
        ''' </summary>
        Custom = &HF0000000UI
        ' Names the callers use for the members above (aliases).
        ROLE_NONE = None
    End Enum

End Namespace
