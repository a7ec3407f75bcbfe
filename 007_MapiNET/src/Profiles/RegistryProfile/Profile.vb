' Wraps one profile stored as a registry key under the profiles container, and exposes its name,
' default status, sections and services. It can also copy, rename and delete the profile and add
' PST stores to it. Profile names are stored with each character whose code is 128 or higher
' replaced by a three-character escape starting with '['. The same encoding arithmetic is repeated
' in the constructor, both Copy overloads, EncodeProfileName and the Name setter, while
' DecodeProfileName and the Name getter reverse it. Construction opens both the container
' (_parent) and the profile key (_rk) writable, and the Name setter swaps _rk for a newly copied
' key. Services and ManifestSection are rebuilt on each access, so their data is read fresh from
' the registry every time.
Option Explicit On
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports SettingsManager
Namespace Profiles.RegistryProfile
Public Class Profile
    ''' <summary>
    ''' _parent is the writable profiles container key; Copy and the Name setter create and delete
    ''' sibling profile subkeys through it.
    ''' </summary>
    Private _parent As RegistryKey
    ''' <summary>
    ''' The profile's registry key.
    ''' </summary>
    Public ReadOnly Property RegistryKey As RegistryKey
        Get
            ' Same key as ProfileKey; after a rename the old key is closed and replaced, so a
            ' reference taken earlier points at the closed key.
            Return _rk
        End Get
    End Property
    Private _rk As RegistryKey
    ''' <summary>
    ''' The owning collection, used for the default-profile key and to reopen copies.
    ''' </summary>
    Private _profiles As Profiles
    ''' <summary>
    ''' Created on first use of UpdatedProviders and reused for the life of this instance.
    ''' </summary>
    Private _updatedProviders As UpdatedProviderList
    ''' <summary>
    ''' Delegates to a fresh Profiles instance, passing IsDeleted through ByRef.
    ''' </summary>
    Public Shared Function Exists(ByVal profileName As String, Optional ByRef IsDeleted As Boolean = False) As Boolean
        Return New Profiles().Exists(profileName, IsDeleted)
    End Function
    ''' <summary>
    ''' Deletes the encoded-name subtree from the profiles key, ignoring any failure such as the key
    ''' being absent. If the name is still pending deletion, it then refreshes the deleted-profiles
    ''' key and deletes the entry there too. Returns True when nothing is pending or that second
    ''' delete succeeds; if the second delete throws, the result is whether the name is no longer
    ''' pending.
    ''' </summary>
    Public Shared Function RemoveDeletedProfile(ByVal name As String) As Boolean
        Dim o As New Profiles
        Try
            o._profilesKey.DeleteSubKeyTree(EncodeProfileName(name))
        Catch ex As Exception
        End Try
        If o.IsPendingDelete(name) Then
            o.RefreshDeletedKey()
            Try
                o._deletedProfileKey.DeleteSubKeyTree(EncodeProfileName(name))
                Return True
            Catch ex As Exception

                Return Not o.IsPendingDelete(name)
            End Try
        End If
        Return True
    End Function
    Public Function Delete() As Boolean

        ' Works by name, so it also clears any pending-delete entry; this instance's keys are not
        ' closed.
        Return RemoveDeletedProfile(Name)

    End Function
    ''' <summary>
    ''' Throws KeyNotFoundException when the encoded name has no subkey; the message shows the
    ''' encoded form, not the name passed in.
    ''' </summary>
    Public Sub New(ByVal profiles As Profiles, ByVal name As String)
        _parent = profiles._profilesRoot.OpenSubKey(Profiles.ProfilesKeyPath, True)
        Dim encoder As EvaluatesTo(Of String, String) = Function(s As String) As String
                                                             ' For a character with code 200: f = (200 - 112) \
                                                             ' 16 = 5, g = 200 - 80 = 120 ('x'), and Chr(124) is
                                                             ' '|', giving "[x|". For codes 128 to 255 both
                                                             ' output characters are below 128, so encoding an
                                                             ' already encoded name changes nothing.
                                                             Dim f As Integer = (Asc(s) - 112) \ 16
                                                             Dim g As Integer = Asc(s) - f * 16
                                                             Return "[" & Chr(g) & Chr(119 + f)
                                                         End Function
        ' Replace swaps every occurrence of the character at once, so later repeats in the loop
        ' find nothing left to replace.
        For Each _char As Char In name.ToCharArray
            If Asc(_char) >= 128 Then name = name.Replace(CStr(_char), encoder(CStr(_char)))
        Next
        _rk = profiles._profilesRoot.OpenSubKey(Profiles.ProfilesKeyPath & "\" & name, True)
        If _rk Is Nothing Then
            Throw New KeyNotFoundException($"There is no profile with this name: {name}")
        End If
        _profiles = profiles
    End Sub
    Public Sub New(ByVal name As String)
        Me.New(New Profiles, name)
    End Sub

    ''' <summary>
    ''' Lets a string stand where a Profile is expected; the conversion throws KeyNotFoundException
    ''' when no such profile exists.
    ''' </summary>
    Public Shared Widening Operator CType(var As String) As Profile
        Return New Profile(var)

    End Operator
    ''' <summary>
    ''' Returns False instead of throwing whenever the Name setter fails, including for a null name.
    ''' </summary>
    Public Function Rename(ByVal newName As String) As Boolean
        Try
            Name = newName
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public ReadOnly Property UpdatedProviders As UpdatedProviderList
        Get
            If _updatedProviders Is Nothing Then _updatedProviders = New UpdatedProviderList(Me)
            Return _updatedProviders
        End Get
    End Property
    Private _isModernAuthProfile As Boolean?
    ''' <summary>
    ''' Returns False when the ForceLegacyAuth setting is on; this is checked before the cache, so
    ''' changing the setting takes effect on an existing instance. Otherwise the answer is computed
    ''' once. It is False when the OutlookExe version's major number is 14 or lower, or when no
    ''' MSEMS service exists. It is True only when the default Exchange global section's
    ''' ModernAuthObjectID second item equals ADAL, ignoring case.
    ''' </summary>
    Public ReadOnly Property IsModernAuthProfile As Boolean
        Get
            If Utils.Settings.GetValue(Of Boolean)("ForceLegacyAuth", False) Then Return False

            If _isModernAuthProfile IsNot Nothing Then Return CBool(_isModernAuthProfile)
            ' Cached as False before the checks, so each early return below leaves False cached.
            _isModernAuthProfile = False
            If AutoDiscoverUtils.OutlookExe.Item2.Major <= 14 Then Return CBool(_isModernAuthProfile)
            If Not Services.Any(Function(__) __.PR_SERVICE_NAME.Equals("MSEMS", StringComparison.OrdinalIgnoreCase)) Then Return CBool(_isModernAuthProfile)

            Dim globalsection = GetDefaultExchangeGlobalProvider()
            Dim authID = globalsection.ModernAuthObjectID
            If Not String.IsNullOrEmpty(authID.Item2) AndAlso authID.Item2.Equals("ADAL", StringComparison.OrdinalIgnoreCase) Then
                _isModernAuthProfile = True
            End If


            Return CBool(_isModernAuthProfile)
        End Get
    End Property
    ''' <summary>
    ''' Takes the first MSEMS service in manifest order without looking at resource flags, unlike
    ''' ProfileServices.GetDefaultExchangeService; returns Nothing when there is none.
    ''' </summary>
    Public Function GetDefaultExchangeService() As ProfileService
        Dim service As ProfileService = Nothing
        Dim exchanges = Services.Where(Function(__) __.PR_SERVICE_NAME.Equals("MSEMS", StringComparison.OrdinalIgnoreCase))
        If Not exchanges.Any Then
            service = Nothing
        ElseIf exchanges.Count >= 1 Then
            service = exchanges.First
        End If

        Return service
    End Function
    Public Function GetDefaultExchangeGlobalProvider() As ProfileExchangeGlobalSection
        Dim service = GetDefaultExchangeService()
        ' Nothing propagates to callers when the profile has no MSEMS service.
        If service Is Nothing Then Return Nothing

        Return ProfileExchangeGlobalSection.Open(service)
    End Function
    ''' <summary>
    ''' Encodes newName, then deletes an existing sibling of that name (ignoring case) only when
    ''' overwrite is True, ignoring failures. The key returned by the copy is closed, and the copy
    ''' is reopened through the constructor, which re-encodes the already encoded name without
    ''' changing it.
    ''' </summary>
    Public Function Copy(ByVal newName As String, Optional ByVal overwrite As Boolean = False) As Profile
        Dim encoder As EvaluatesTo(Of String, String) = Function(s As String) As String
                                                             Dim h As Integer = (Asc(s) - 112) \ 16
                                                             Dim i As Integer = Asc(s) - h * 16
                                                             Return "[" & Chr(i) & Chr(119 + h)
                                                         End Function
        For Each _char As Char In newName.ToCharArray
            If Asc(_char) >= 128 Then newName = newName.Replace(CStr(_char), encoder(CStr(_char)))
        Next
        If _parent.GetSubKeyNames.Any(Function(__) __.Equals(newName, StringComparison.OrdinalIgnoreCase)) AndAlso overwrite Then
            Try
                _parent.DeleteSubKeyTree(newName, False)
            Catch ex As Exception

            End Try
        End If
        Utility.CopySubTree(_rk, _parent, newName).Close()
        Dim copied As New Profile(_profiles, newName)
        Return copied
    End Function
    ''' <summary>
    ''' Copies this profile into the profiles key of a Profiles built for the given
    ''' SecurityIdentifier, with no check for an existing profile of that name. Returns a Profile
    ''' bound to that other collection.
    ''' </summary>
    Public Function Copy(ByVal newName As String, ByVal UserKey As SecurityIdentifier) As Profile
        Dim encoder As EvaluatesTo(Of String, String) = Function(s As String) As String
                                                             Dim g As Integer = (Asc(s) - 112) \ 16
                                                             Dim h As Integer = Asc(s) - g * 16
                                                             Return "[" & Chr(h) & Chr(119 + g)
                                                         End Function
        For Each _char As Char In newName.ToCharArray
            If Asc(_char) >= 128 Then newName = newName.Replace(CStr(_char), encoder(CStr(_char)))
        Next
        Dim _pProfiles As New Profiles(UserKey)
        Utility.CopySubTree(_rk, _pProfiles._profilesKey, newName).Close()
        Return New Profile(_pProfiles, newName)

    End Function
    ''' <summary>
    ''' Reverses the escape: after dropping '[', the low three bits of the third character plus one
    ''' give f, and f * 16 is added back to the second character. For "[x|": (124 And 7) + 1 = 5,
    ''' and 120 + 80 = 200. Names with no match are returned unchanged.
    ''' </summary>
    Public Shared Function DecodeProfileName(ByVal encodedProfileName As String) As String
        Dim __DecodeProfileName As EvaluatesTo(Of String, String) = Function(
                s As String
                ) As String
                    s = s.Substring(1)
                    Dim t As Integer = (Asc(s.Chars(1)) And 7) + 1
                    Dim u As Integer = 16 * t
                    Dim v As Integer = Asc(s.Chars(0)) + u

                    Dim final = Chr(v)
                    Return final
                End Function
        ' Matches '[' followed by two characters in the ranges the encoder produces ('p' upward,
        ' then 'x' upward).
        Dim matches = Regex.Matches(encodedProfileName, "\[[p-" & ChrW(&HA0) & "][x-" & ChrW(&HA0) & "]")
        If matches.Count Then
            For Each __Match As Match In matches
                Dim found = __DecodeProfileName(__Match.Value)
                encodedProfileName = encodedProfileName.Replace(__Match.Value, found)

            Next
            Return encodedProfileName
        End If

        Return encodedProfileName
    End Function
    Public Shared Function EncodeProfileName(ByVal name As String) As String
        Dim encoder As EvaluatesTo(Of String, String) = Function(s As String) As String
                                                             Dim f As Integer = (Asc(s) - 112) \ 16
                                                             Dim g As Integer = Asc(s) - f * 16
                                                             Return "[" & Chr(g) & Chr(119 + f)
                                                         End Function
        For Each _char As Char In name.ToCharArray
            If Asc(_char) >= 128 Then name = name.Replace(CStr(_char), encoder(CStr(_char)))
        Next
        Return name
    End Function
    ''' <summary>
    ''' Derived from the key path rather than stored, so it follows renames made through the setter.
    ''' </summary>
    Public Property Name As String
        Get
            Dim __Name As EvaluatesTo(Of String, String) = Function(
                    s As String
                    ) As String
                        s = s.Substring(1)
                        Dim t As Integer = (Asc(s.Chars(1)) And 7) + 1
                        Dim u As Integer = 16 * t
                        Dim v As Integer = Asc(s.Chars(0)) + u

                        Dim final = Chr(v)
                        Return final
                    End Function
            ' Takes the text after the last backslash of the full key path, which is the encoded
            ' profile name.
            Dim tmp = Regex.Match(_rk.Name, "\\[^\\]+$").Value.Substring(1)
            Dim matches = Regex.Matches(tmp, "\[[p-" & ChrW(&HA0) & "][x-" & ChrW(&HA0) & "]")
            If matches.Count Then
                For Each __Match As Match In matches
                    Dim found = __Name(__Match.Value)
                    tmp = tmp.Replace(__Match.Value, found)
                Next
            End If
            Return tmp
        End Get
        Set(value As String)
            Dim old = Name
            ' A value differing only in case is ignored, so a case-only rename leaves the key name
            ' as it was.
            If value.Equals(old, StringComparison.OrdinalIgnoreCase) Then Return
            Dim encoder As EvaluatesTo(Of String, String) = Function(s As String) As String
                                                                 Dim b As Integer = (Asc(s) - 112) \ 16
                                                                 Dim i As Integer = Asc(s) - b * 16
                                                                 Return "[" & Chr(i) & Chr(119 + b)
                                                             End Function
            For Each _char As Char In value.ToCharArray
                If Asc(_char) >= 128 Then value = value.Replace(CStr(_char), encoder(CStr(_char)))
            Next
            ' Copy first, then delete the old tree, then close and replace _rk, so a failing copy
            ' leaves the old profile in place. The key returned by CopySubTree stays open as the
            ' new _rk.
            Dim _newKey As RegistryKey = Utility.CopySubTree(_rk, _parent, value)
            ' The old subkey is located by re-encoding the decoded name.
            _parent.DeleteSubKeyTree(EncodeProfileName(old))
            _rk.Close()
            _rk = _newKey
        End Set
    End Property
    Public Property IsDefault As Boolean
        Get
            ' An absent value reads as empty and means no profile is the default.
            Dim defaultProfileName = CStr(_profiles._defaultProfileKey.GetValue(Profiles.DefaultProfileRegValueName, ""))
            If String.IsNullOrEmpty(defaultProfileName) Then Return False
            Return defaultProfileName.Equals(Name, StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            ' Setting False does nothing; a profile only stops being the default when another one
            ' is set to True.
            If Not value Then Return
            ' Writes the decoded Name, which is also what the getter compares against.
            _profiles._defaultProfileKey.SetValue(Profiles.DefaultProfileRegValueName, Name, RegistryValueKind.String)
        End Set
    End Property


    ''' <summary>
    ''' Default property: True when a subkey equals the Guid in "n" format (32 hex digits, no
    ''' hyphens), ignoring case.
    ''' </summary>
    Default Public ReadOnly Property SectionExists(ByVal name As Guid) As Boolean
        Get
            For Each section In _rk.GetSubKeyNames
                If section.Equals(name.ToString("n"), StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property ManifestSection As ProfileManifestSection
        Get
            Return ProfileManifestSection.Open(Me)
        End Get
    End Property

    Public Function GetSection(ByVal name As String) As ProfileSection

        ' 32, 36 and 38 are the lengths of the Guid N, D and B or P formats; other lengths throw
        ' before parsing. A string of the right length that is not a valid Guid still throws from
        ' the Guid constructor.
        If name.Length <> 32 AndAlso name.Length <> 36 AndAlso name.Length <> 38 Then Throw New Exception("Invalid section name.")
        Dim _nm As New Guid(name)
        Return ProfileSection.Open(Me, _nm)
    End Function
    Public Function GetSection(ByVal name As Guid, Optional ByVal UseGuidBytes As Boolean = False) As ProfileSection
        ' With UseGuidBytes, the Guid's raw bytes are read in order as hex text. For example,
        ' 01020304-0506-0708-090a-0b0c0d0e0f10 has bytes 04 03 02 01 06 05 08 07 09 0a ..., so the
        ' section opened is 04030201-0605-0807-090a-0b0c0d0e0f10.
        If UseGuidBytes Then Return ProfileSection.Open(Me, New Guid(BitConverter.ToString(name.ToByteArray).Replace("-", "")))
        Return ProfileSection.Open(Me, name)
    End Function
    Public Function CreateSection(ByVal name As Guid) As ProfileSection

        Return ProfileSection.CreateOrOpen(Me, name)
    End Function
    Public ReadOnly Property Services As ProfileServices
        Get
            ' A new collection per access; it reads the manifest each time it is counted or
            ' enumerated.
            Return New ProfileServices(Me)
        End Get
    End Property
    Public ReadOnly Property ProfileKey As Microsoft.Win32.RegistryKey
        Get
            Return _rk
        End Get
    End Property
    ''' <summary>
    ''' Validates the file, creates a service section under a fresh Guid, and fills service and
    ''' message-store provider properties. It then appends the service and provider Guids to the
    ''' manifest's PR_SERVICES and PR_STORE_PROVIDERS lists. Every failure, including a missing
    ''' file, surfaces as FileNotFoundException, with the caught cause as inner exception when there
    ''' is one.
    ''' </summary>
    Public Function AddPST(ByVal PstFile As String) As ProfileService
        ' The file is checked before the service section is created.
        Dim pstExists As Boolean
        Dim pstUnicode As Boolean
        Try
            pstUnicode = IsPSTUnicode(PstFile, pstExists)
            ' This throw is caught by the Catch below and rewrapped, so callers see it as the
            ' inner exception.
            If Not pstExists Then Throw New FileNotFoundException("The requested PST file was not found or not accessible", PstFile)
        Catch ex As Exception
            Throw New FileNotFoundException("The requested PST file was not found or not accessible", PstFile, ex)
        End Try
        Dim service As ProfileService = Services.AddNew
        service.PR_SERVICE_ENTRY_NAME = "PSTServiceEntry"
        Try
            ' The service name follows the header check: MSUPST MS for a Unicode file, MSPST MS
            ' otherwise.
            If pstUnicode Then
                service.PR_SERVICE_NAME = "MSUPST MS"
            ElseIf pstExists Then
                service.PR_SERVICE_NAME = "MSPST MS"
            Else
                Throw New FileNotFoundException("The requested PST file was not found or not accessible", PstFile)
            End If

            service.PR_DISPLAY_NAME = "Unicode Personal Folders (" & Path.GetFileNameWithoutExtension(PstFile) & ")"
            service.PR_OBJECT_TYPE = 9
            service.PR_PROFILE_NAME = Name
            service.PR_RESOURCE_FLAGS = 32

            service.PR_SERVICE_DLL_NAME = "mspst.dll"
            service.PR_SERVICE_INSTALL_ID = Utility.PR_SERVICE_INSTALL_ID
            service.PR_SERVICE_SUPPORT_FILES = {"mspst.dll"}
            Dim provider = service.Providers.AddNew(ProfileProvider.ProviderTypes.MessageStore)
            provider.PR_DISPLAY_NAME = service.PR_DISPLAY_NAME
            provider.Prop(CType(Tags.PR_MDB_PROVIDER, PropID)).Value = Utility.GuidToRegBytes(Utility.PersonalStoreMDB)
            provider.PR_OBJECT_TYPE = 9
            provider.PR_PROFILE_NAME = Name
            provider.PR_PROVIDER_DISPLAY = "Outlook Data File"
            provider.PR_PROVIDER_DLL_NAME = "mspst.dll"
            provider.Prop(CType(Tags.PR_PST_PATH_W, PropID)).Value = PstFile
            ' A new random record key for each store added.
            provider.Prop(CType(Tags.PR_RECORD_KEY, PropID)).Value = Guid.NewGuid.ToByteArray
            provider.PR_RESOURCE_FLAGS = 2048
            provider.PR_RESOURCE_TYPE = 33
            provider.PR_SERVICE_INSTALL_ID = Utility.PR_SERVICE_INSTALL_ID
            provider.PR_SERVICE_NAME = service.PR_SERVICE_NAME
            provider.Prop(CType(Tags.PR_SERVICE_UID, PropID)).Value = Utility.GuidToRegBytes(service.UID)
            Dim newList As New List(Of Guid)
            ' Each ManifestSection access opens the manifest anew. The lists are read, extended
            ' and written back whole, so existing entries keep their order and the new Guid goes
            ' last.
            newList.AddRange(ManifestSection.PR_SERVICES)
            newList.Add(service.UID)
            ManifestSection.PR_SERVICES = newList.ToArray

            newList.Clear()
            newList.AddRange(ManifestSection.PR_STORE_PROVIDERS)
            newList.Add(provider.UID)
            ManifestSection.PR_STORE_PROVIDERS = newList.ToArray

            Return service
        Catch ex As Exception
            Throw New FileNotFoundException("The requested PST file was not found or not accessible", PstFile, ex)
        End Try
    End Function
    ''' <summary>
    ''' When the file is missing, Exists stays False and the result is False. Otherwise it reads the
    ''' two bytes at offset 10 as an Int16 in the machine's byte order. It returns True only for
    ''' values of 23 or more; 14, 15 and every other value give False.
    ''' </summary>
    Private Function IsPSTUnicode(ByVal PSTFilename As String, Optional ByRef Exists As Boolean = False) As Boolean

        If Not File.Exists(PSTFilename) Then Return False
        Exists = True
        ' FileShare.ReadWrite lets the header be read while another process has the file open for
        ' writing.
        Dim pstStream As New FileStream(PSTFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        pstStream.Seek(10, SeekOrigin.Begin)
        Dim magicBytes(1) As Byte
        pstStream.Read(magicBytes, 0, 2)
        pstStream.Close()
        Dim pstVersion As Int16 = BitConverter.ToInt16(magicBytes, 0)
        Select Case pstVersion
            Case 14, 15
                Return False
            Case Is >= 23
                Return True
            Case Else
                Return False
        End Select

    End Function
End Class
End Namespace
