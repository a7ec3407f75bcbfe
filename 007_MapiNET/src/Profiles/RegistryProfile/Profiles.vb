Imports System.IO
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace Profiles.RegistryProfile

    ''' <summary>
    ''' Wraps one user's Outlook profile keys under HKEY_USERS. Profile names are stored encoded as
    ''' subkey names and are compared case-insensitively.
    ''' </summary>
    Public Class Profiles
        Implements IEnumerable(Of Profile)

        Friend _profilesRoot As RegistryKey

        Friend _profilesKey As RegistryKey
        Friend _deletedProfileKey As RegistryKey
        Friend _defaultProfileKey As RegistryKey

        ''' <summary>
        ''' This is set once at type initialisation, so the parameterless constructor always targets
        ''' the user the process runs as.
        ''' </summary>
        Friend Shared _currentUserSid As String = System.Security.Principal.WindowsIdentity.GetCurrent.User.ToString

        Public Shared ReadOnly ProfilesKeyPath As String
        Public Shared ReadOnly DeletedProfilesKeyPath As String

        Public Shared ReadOnly DefaultProfileKey As String
        Public Shared ReadOnly DefaultProfileRegValueName As String

        ''' <summary>
        ''' Outlook major version 14 or lower keeps profiles under Windows Messaging Subsystem.
        ''' Version 15 and up uses a per-version Office key; for example, major 16 gives
        ''' "Software\Microsoft\Office\16.0\Outlook\Profiles".
        ''' </summary>
        Shared Sub New()

            Dim outlookVersion = AutoDiscoverUtils.OutlookExe.Item2

            If outlookVersion.Major <= 14 Then
                ProfilesKeyPath = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
                DefaultProfileKey = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
                DeletedProfilesKeyPath = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Deleted Profiles"
                DefaultProfileRegValueName = ""
            ElseIf outlookVersion.Major >= 15 Then
                ProfilesKeyPath = String.Format("Software\Microsoft\Office\{0}.0\Outlook\Profiles", outlookVersion.Major)
                DeletedProfilesKeyPath = String.Format("Software\Microsoft\Office\{0}.0\Outlook\Deleted Profiles", outlookVersion.Major)
                DefaultProfileKey = String.Format("Software\Microsoft\Office\{0}.0\Outlook", outlookVersion.Major)
                DefaultProfileRegValueName = "DefaultProfile"
            End If

        End Sub

        Public Sub New()

            ' The keys are opened writable because create, delete and set-default all write
            ' through these handles.
            _profilesRoot = Registry.Users.OpenSubKey(_currentUserSid, True)

            _profilesKey = _profilesRoot.OpenSubKey(ProfilesKeyPath, True)

            If _profilesKey Is Nothing Then

                ' should rarely happen unless permissions have been changes in the registry or outlook is not installed.
                ' create would only do something if the key was deleted from registry (fixable by running outlook setup)
                _profilesKey = _profilesRoot.CreateSubKey(ProfilesKeyPath)

                If _profilesKey Is Nothing Then
                    Throw New Exception("No profiles could be accessed at '" & ProfilesKeyPath & "' and the location could not be created.  Outlook may not be installed, or there may be restrictions to the registry for the current user.")
                End If

            End If

            ' Either key may be Nothing when absent. IsPendingDelete and GetProfileNames then
            ' treat nothing as pending delete.
            _deletedProfileKey = _profilesRoot.OpenSubKey(DeletedProfilesKeyPath, True)
            _defaultProfileKey = _profilesRoot.OpenSubKey(DefaultProfileKey, True)

        End Sub

        ''' <summary>
        ''' This is the same setup for the hive of the given SID. That hive must be loaded under
        ''' HKEY_USERS, or OpenSubKey returns Nothing.
        ''' </summary>
        Public Sub New(UserKey As SecurityIdentifier)

            _profilesRoot = Registry.Users.OpenSubKey(UserKey.Value, True)

            _profilesKey = _profilesRoot.OpenSubKey(ProfilesKeyPath, True)

            If _profilesKey Is Nothing Then

                ' should rarely happen unless permissions have been changes in the registry or outlook is not installed.
                ' create would only do something if the key was deleted from registry (fixable by running outlook setup)
                _profilesKey = _profilesRoot.CreateSubKey(ProfilesKeyPath)

                If _profilesKey Is Nothing Then
                    Throw New Exception("No profiles could be accessed at '" & ProfilesKeyPath & "' and the location could not be created.  Outlook may not be installed, or there may be restrictions to the registry for the current user.")
                End If

            End If

            _deletedProfileKey = _profilesRoot.OpenSubKey(DeletedProfilesKeyPath, True)
            _defaultProfileKey = _profilesRoot.OpenSubKey(DefaultProfileKey, True)

        End Sub

        Public ReadOnly Property ControlPanelPromptForProfile As Boolean
            Get

                ' This opens read-only. A missing key or missing PickLogonProfile value gives
                ' False.
                Using RegExchangeClientOptions As RegistryKey = _profilesRoot.OpenSubKey("Software\Microsoft\Exchange\Client\Options", False)

                    If RegExchangeClientOptions IsNot Nothing Then
                        Return RegExchangeClientOptions.GetValue("PickLogonProfile", False)
                    Else
                        Return False
                    End If

                End Using

            End Get
        End Property


        ''' <summary>
        ''' This builds a new Profiles for the current user, not the instance the profile came from.
        ''' </summary>
        Public Shared Function DeleteProfile(prof As Profile) As Boolean
            Return DeleteProfile(prof.Name, New Profiles)
        End Function

        ''' <summary>
        ''' Errors from the delete are swallowed, so success is judged from the registry afterwards.
        ''' A profile that moved to Deleted Profiles is removed from there too. If that removal
        ''' fails, the result is True only if the profile is no longer pending.
        ''' </summary>
        Public Shared Function DeleteProfile(profileName As String, profiles As Profiles) As Boolean

            Try
                profiles._profilesKey.DeleteSubKeyTree(Profile.EncodeProfileName(profileName))
            Catch ex As Exception
                'probably in use
            End Try

            'the profile was deleted if its listed under "Deleted Profiles"
            If profiles.IsPendingDelete(profileName) Then

                ' Reopening lets the handle see a subkey that was just moved there.
                profiles.RefreshDeletedKey()

                Try
                    profiles._deletedProfileKey.DeleteSubKeyTree(Profile.EncodeProfileName(profileName))
                    Return True
                Catch ex As Exception

                    Return Not profiles.IsPendingDelete(profileName)

                End Try

            Else

                'used to check if file was in use, but profiles can edit locks from hiding out in memory, so check not just if reg was deleted, but if it was moved to deleted
                If Not profiles._profilesKey.GetSubKeyNames.Any(Function(__) __.Equals(Profile.EncodeProfileName(profileName), StringComparison.OrdinalIgnoreCase)) Then
                    Return True 'it was deleted
                Else
                    Return False 'it was probably in use
                End If

            End If


        End Function


        Public Shared Function DeleteProfile(profileName As String) As Boolean
            Return DeleteProfile(profileName, New Profiles)
        End Function

        'since profiles can hold onto keys in memory even after being deleted, they were not removed on load, so we are holding all keys open.
        Friend Sub RefreshDeletedKey()
            ' The old handle is closed before reopening so it is not leaked. The new key is
            ' Nothing when Deleted Profiles does not exist.
            If _deletedProfileKey IsNot Nothing Then _deletedProfileKey.Close()
            _deletedProfileKey = _profilesRoot.OpenSubKey(DeletedProfilesKeyPath, True)
        End Sub

        'return the number of profiles in Profile List
        Public ReadOnly Property Count As Integer
            Get
                ' This counts raw subkeys, including profiles pending delete. It can therefore
                ' exceed GetProfileNames().Count.
                If _profilesKey.GetSubKeyNames Is Nothing Then Return 0
                Return _profilesKey.GetSubKeyNames.Length
            End Get
        End Property

        ''' <summary>
        ''' IsDeleted is written only when the profile is not found; on a hit it keeps the caller's
        ''' value. The match is case-insensitive against decoded names.
        ''' </summary>
        Public Function Exists(profileName As String, Optional ByRef IsDeleted As Boolean = False) As Boolean
            Dim val As Boolean = GetProfileNames.Contains(profileName)
            If Not val Then IsDeleted = IsPendingDelete(profileName)
            Return val
        End Function

        ''' <summary>
        ''' The profile appears as listed in profile names, by is not an active profile that outlook will load.
        ''' </summary>
        ''' <param name="profileName">The name of the profile to check for.</param>
        Public Function IsPendingDelete(profileName As String) As Boolean

            ' The key is refreshed on every call so deletions since the last check are seen.
            RefreshDeletedKey()

            ' Deleted Profiles holds encoded names, so the input is encoded before comparing.
            profileName = Profile.EncodeProfileName(profileName)

            If _deletedProfileKey IsNot Nothing AndAlso _deletedProfileKey.GetSubKeyNames.Any(Function(__) __.Equals(profileName, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns a set of the profile names as they should appear in Outlook.
        ''' </summary>
        ''' <remarks>Hides names of profiles pending delete.</remarks>
        Public Function GetProfileNames() As HashSet(Of String)
            ' The set is case-insensitive, so subkeys that differ only in case collapse to one
            ' name.
            Dim MapiProfiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim encProfName As String
            RefreshDeletedKey()

            For Each encProfName In _profilesKey.GetSubKeyNames

                If _deletedProfileKey IsNot Nothing AndAlso _deletedProfileKey.GetSubKeyNames.Any(Function(__) __.Equals(encProfName, StringComparison.OrdinalIgnoreCase)) Then
                    'skip hidden deleted profiles
                    Continue For
                Else
                    MapiProfiles.Add(Profile.DecodeProfileName(encProfName))
                End If

            Next

            Return MapiProfiles
        End Function

        ''' <summary>
        ''' It snapshots the encoded subkey names on creation and on Reset. Unlike GetProfileNames,
        ''' it does not filter out profiles pending delete.
        ''' </summary>
        Private Class Enumerator
            Implements IEnumerator(Of Profile)

            Private _profiles As Profiles
            Private _names As List(Of String)
            Private _currentIndex = -1

            Public Sub New(profiles As Profiles)
                _profiles = profiles
                Initialize()
            End Sub

            Private Sub Initialize()
                _currentIndex = -1
                _names = _profiles._profilesKey.GetSubKeyNames.ToList
            End Sub

            Public ReadOnly Property Current As Profile Implements IEnumerator(Of Profile).Current
                Get
                    ' A new Profile is built on every read. Reading before the first MoveNext
                    ' indexes -1 and throws.
                    Return New Profile(_profiles, _names(_currentIndex))
                End Get
            End Property

            Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                _currentIndex += 1
                If _currentIndex >= _names.Count Then Return False
                Return True
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                Initialize()
            End Sub

#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                    End If
                End If
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

        Public Function GetEnumerator() As IEnumerator(Of Profile) Implements IEnumerable(Of Profile).GetEnumerator
            Return New Enumerator(Me)
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Creates a profile with the given name.
        ''' </summary>
        ''' <param name="name">Name of profile to create</param>
        Public Function CreateProfile(name As String) As Profile

            'escape invalid characters with []
            Dim escape As Func(Of String, String) =
                Function(s As String) As String
                    ' For example, code 200 gives eVal = (200-112)\16 = 5 and pVal = 200-80 = 120,
                    ' so it becomes "[" & Chr(120) & Chr(124) = "[x|". For codes 128 to 255 both
                    ' output codes stay below 128, so escaped text is never escaped again.
                    Dim c As Integer = Asc(s)

                    Dim eVal As Integer = (c - 112) \ 16, pVal As Integer = c - (eVal * 16)

                    Return "[" & Chr(pVal) & Chr(119 + eVal)

                End Function

            ' The loop walks the original characters. Replace swaps every occurrence at once, so a
            ' repeated character is fully handled at its first hit.
            For Each c As Char In name.ToCharArray
                If Asc(c) >= 128 Then
                    name = name.Replace(c, escape(c))
                End If
            Next

            ' Exists compares against decoded names, case-insensitively.
            If Exists(Profile.DecodeProfileName(name)) Then
                Throw New ArgumentException($"A profile with the name {name} already exists.")
            Else
                ' The key is created writable and closed at once. The returned Profile is built
                ' from the escaped name.
                _profilesKey.CreateSubKey(name, True).Dispose()
                Return New Profile(name)
            End If

        End Function

        ''' <summary>
        ''' Gets the default profile. May be nothing if accessing from a different user to the current one.
        ''' </summary>
        Public ReadOnly Property DefaultProfile As Profile
            Get

                ' A missing or empty value means there is no default, and Nothing is returned.
                Dim ProfileName As String = _defaultProfileKey.GetValue(DefaultProfileRegValueName, "")

                If String.IsNullOrEmpty(ProfileName) Then
                    Return Nothing
                Else
                    Try
                        ' A KeyNotFoundException from Profile means the named default no longer
                        ' exists, so Nothing is returned.
                        Return New Profile(Me, ProfileName)
                    Catch ex As KeyNotFoundException
                        Return Nothing
                    End Try
                End If

            End Get
        End Property

        ''' <summary>
        ''' Sets the profile to be used when outlook starts.
        ''' </summary>
        Public Function SetDefaultProfile(name As String) As Boolean
            If Exists(name) = False Then
                Return False
            Else
                ' The name is stored exactly as passed, without encoding.
                _defaultProfileKey.SetValue(DefaultProfileRegValueName, name)
                Return True
            End If
        End Function


    End Class

End Namespace
