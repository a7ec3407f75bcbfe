Imports System.Threading
Imports Mapi.NET.Structs

Namespace Profiles
    ''' <summary>A MAPI profile, by name, with access to its services, providers and sections.</summary>
    Public Class Profile
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Any string converts, and nothing checks that a profile of that name exists. The
        ''' sections, providers and services below are all looked up by this name.
        ''' </summary>
        Public Shared Widening Operator CType(name As String) As Profile
            Return New Profile(name)
        End Operator

        Public Function OpenProfileSection(sectionUID As Guid) As ProfileSection
            Return ProfileSection.FromUID(Name, sectionUID)
        End Function

        Public Function OpenProfileProvider(providerUID As Guid) As Provider
            Return Provider.FromProfileAndProviderID(Name, providerUID)
        End Function

        Public Function OpenProfileService(serviceUID As Guid) As Service
            ' Converts the profile to its Services collection and returns the first service with
            ' the given UID, or Nothing when none matches.
            Return CType(Me, Services).FirstOrDefault(Function(s) s.ServiceUID = serviceUID)
        End Function

        ''' <summary>True when the service of the profile's default store signs in with modern authentication.</summary>
        Public ReadOnly Property IsDefaultStoreModernAuth As Boolean
            Get
                Dim svc = CType(Me, Services).FirstOrDefault(Function(s) s.IsDefaultStoreService)
                ' A profile with no default-store service reports False rather than failing.
                Return svc IsNot Nothing AndAlso svc.IsModernAuth
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The MAPI profiles of the user, and the lock every profile change holds.</summary>
    Public Class Profiles
        ''' <summary>
        ''' This is the same Mutex object as ProfileLock's, so every caller using either name
        ''' serialises against the others.
        ''' </summary>
        Friend Shared ReadOnly _profileLocker As Mutex = ProfileLock._profileLocker

        ''' <summary>The names of the user's MAPI profiles (IProfAdmin profile table).</summary>
        Public Shared ReadOnly Property ProfileNames As String()
            Get
                Dim admin As COM.IProfAdmin = Nothing
                Utils.Utils.Initialize()
                Try
                    ' When the previous owner ended without releasing, WaitOne throws
                    ' AbandonedMutexException, yet this thread still gains ownership. The call
                    ' therefore proceeds, and the release in Finally stays balanced.
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try
                Try
                    Dim hr As HResult = Unmanaged.WIN32.Functions.MAPIAdminProfiles(0, admin)
                    If Not hr.Success Then Throw hr.Exception(Nothing, "MAPIAdminProfiles failed")
                    Using admin
                        Dim table As COM.IMAPITable = Nothing
                        hr = admin.GetProfileTable(table)
                        If Not hr.Success Then Throw hr(AddressOf admin.GETLASTERROR, "")
                        Using table
                            ' Reads the PR_DISPLAY_NAME column of every profile-table row.
                            ' Returning inside the Using blocks disposes the table and the admin
                            ' object before Finally releases the lock.
                            Return table.QuerryAllRows(Tags.PR_DISPLAY_NAME).Select(Function(r) r.TextProp(TagTypes.Strings.PR_DISPLAY_NAME)).ToArray
                        End Using
                    End Using
                Finally
                    _profileLocker.ReleaseMutex()
                    ' Passing False undoes only the Initialize made by this property and leaves
                    ' the thread's other MAPI initializations in place.
                    Utils.Utils.Uninitialize(False)
                End Try
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The mutex is unnamed and not initially owned, so it is local to the process. It must be
    ''' released by the same thread that acquired it.
    ''' </summary>
    Friend Module ProfileLock
        ''' <summary>Serialises the profile administration calls of the process.</summary>
        Friend ReadOnly _profileLocker As New Mutex(False)
    End Module
End Namespace
