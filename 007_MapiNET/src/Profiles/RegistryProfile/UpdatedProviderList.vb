' Keeps an in-memory map from provider IDs to an update date and a source forest guid. The map is
' loaded from the profile key's UpdatedProviders multi-string, where each entry reads ID|ticks in
' 16 hex digits|guid in 32 digits. Lookups by Guid turn the ID into that same 32-digit text before
' searching. Add and Remove change the map and then rewrite the whole registry value from it.
Imports Microsoft.Win32

Namespace Profiles.RegistryProfile

    ''' <summary>
    ''' Internally used for reading the provider list for Outlook 11.0
    ''' </summary>
    Public Class UpdatedProviderList

        ''' <summary>
        ''' Keys compare case-insensitively, so upper- and lower-case hex forms of one ID reach the
        ''' same entry.
        ''' </summary>
        Private _dict As New Dictionary(Of String, ProviderDetail)(StringComparer.OrdinalIgnoreCase)
        Private _profile As Profile

        Public Sub New(profile As Profile)
            _profile = profile

            ' A missing value gives an empty array, leaving the map empty.
            Dim UpdatedProviders As String() = _profile.ProfileKey.GetValue("UpdatedProviders", New String() {})

            For Each UpdatedProv In UpdatedProviders
                ' Only entries shaped like UpdateRegistryValue's output are kept. A 32-digit ID, a
                ' bar, 16 tick digits, a bar and a 32-digit guid make 32+1+16+1+32 = 82
                ' characters.
                If UpdatedProv.Contains("|") AndAlso UpdatedProv.Length = 82 Then

                    Dim Segments() = UpdatedProv.Split("|"c)

                    If Segments.Length = 3 Then
                        ' Bad hex or guid text throws out of the constructor. A repeated ID keeps
                        ' the last entry read.
                        _dict(Segments(0)) = New ProviderDetail(
                                    New Date(Long.Parse(Segments(1), Globalization.NumberStyles.HexNumber)),
                                    New Guid(Segments(2)))
                    End If

                End If
            Next
        End Sub

        Public Function Exists(providerID As Guid, SourceForestGuid As Guid) As Boolean
            Return Exists(providerID.ToString("n"), SourceForestGuid)
        End Function

        Public Function Exists(providerID As String, sourceForestGuid As Guid) As Boolean
            ' True only when the ID is present and its stored forest guid equals the given one.
            If _dict.ContainsKey(providerID) AndAlso _dict(providerID).SourceForestGuid = sourceForestGuid Then
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Searches for the sourceForestGuid for the provider
        ''' </summary>
        ''' <param name="providerID">a provider ID (as a 32 char string) listed in this collection.</param>
        Public Function SourceOrgGuid(providerID As Guid) As Guid
            Return SourceOrgGuid(providerID.ToString("n"))
        End Function

        ''' <summary>
        ''' Searches for the sourceForestGuid for the provider
        ''' </summary>
        ''' <param name="providerID">a provider ID (as a 32 char string) listed in this collection.</param>
        Public Function SourceOrgGuid(providerID As String) As Guid
            If _dict.ContainsKey(providerID) Then
                Return _dict(providerID).SourceForestGuid
            End If
            ' Guid.Empty marks an unknown ID.
            Return Guid.Empty
        End Function

        Public Function DateUpdated(providerID As Guid) As Date
            Return DateUpdated(providerID.ToString("n"))
        End Function

        ''' <summary>
        ''' Searches for the Date updated for the provider
        ''' </summary>
        ''' <param name="providerID">a provider ID (as a 32 char string) listed in this collection.</param>
        Public Function DateUpdated(providerID As String) As Date
            If _dict.ContainsKey(providerID) Then
                Return _dict(providerID).DateUpdated
            End If
            ' Date.MinValue marks an unknown ID.
            Return Date.MinValue
        End Function

        Public Sub Add(providerID As String, DateUpdated As Date, SourceForestGuid As Guid)

            ' Overwrites any existing entry, then persists at once.
            _dict(providerID) = New ProviderDetail(DateUpdated, SourceForestGuid)
            UpdateRegistryValue()
        End Sub

        Private Sub UpdateRegistryValue()
            Dim val As New List(Of String)
            For Each kv In _dict
                ' X16 pads the ticks to 16 digits, so a 32-digit ID round-trips through the
                ' 82-character check.
                val.Add(kv.Key & "|" & kv.Value.DateUpdated.Ticks.ToString("X16") & "|" & kv.Value.SourceForestGuid.ToString("n"))
            Next
            ' Replaces the whole value from the map, so entries skipped at load are not written
            ' back.
            _profile.ProfileKey.SetValue("UpdatedProviders", val.ToArray, RegistryValueKind.MultiString)
        End Sub

        Public Sub Remove(providerID As String)
            If _dict.ContainsKey(providerID) Then
                _dict.Remove(providerID)
                UpdateRegistryValue()
            End If
        End Sub

        Public Class ProviderDetail
            Public DateUpdated As Date
            Public SourceForestGuid As Guid

            Public Sub New(dateUpdated As Date, sourceForestGuid As Guid)
                Me.DateUpdated = dateUpdated
                Me.SourceForestGuid = sourceForestGuid
            End Sub
        End Class

    End Class

End Namespace
