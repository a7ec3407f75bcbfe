' Presents a profile's services as an enumerable collection driven by the manifest section's
' PR_SERVICES Guid list. Count, the indexer, ServiceExists and enumeration all read that list,
' while each returned ProfileService is opened from the profile by Guid. A section created by
' AddNew is not listed until its Guid is added to PR_SERVICES, as Profile.AddPST does, so until
' then Count, enumeration and the indexer leave it out. The enumerator snapshots the Guid list
' when it is created or reset and opens a service section each time Current is read.
Namespace Profiles.RegistryProfile

    Public Class ProfileServices
        Implements IEnumerable(Of ProfileService)
        Private _profile As Profile

        Public Sub New(ByVal profile As Profile)
            _profile = profile
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                ' Counts the Guids listed in the manifest, not the service subkeys present.
                Return _profile.ManifestSection.PR_SERVICES.Length
            End Get
        End Property
        Public Function GetFirstExchangeService() As ProfileService

            ' Compared case-insensitively in manifest order, so the first listed MSEMS service
            ' wins; Nothing when there is none.
            Dim exchange = Me.FirstOrDefault(Function(__) __.PR_SERVICE_NAME.Equals("msems", StringComparison.OrdinalIgnoreCase))
            Return exchange
        End Function
        Public Function GetDefaultExchangeService() As ProfileService

            ' Takes the first MSEMS service whose lowest resource-flag bit is set, and
            ' otherwise falls back to the first MSEMS service.
            Dim exchange = Me.FirstOrDefault(Function(__) __.PR_SERVICE_NAME.Equals("msems", StringComparison.OrdinalIgnoreCase) AndAlso (__.PR_RESOURCE_FLAGS And 1) = 1)

            If exchange Is Nothing Then exchange = GetFirstExchangeService()
            Return exchange
        End Function
        Public Function AddNew() As ProfileService
            ' Only creates the section under a fresh Guid; its UID must be added to the manifest's
            ' PR_SERVICES before this collection can find it.
            Dim ser As ProfileService = ProfileService.CreateOrOpen(_profile, Guid.NewGuid)
            Return ser
        End Function
        ''' <summary>
        ''' Returns the service only when the Guid is listed in the manifest; Nothing for an
        ''' unlisted Guid, a missing manifest or an empty list.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As Guid) As ProfileService
            Get
                Dim manifest = ProfileSection.Open(_profile, Utility.ManifestGuid)
                If manifest Is Nothing Then Return Nothing
                With manifest
                    Dim services = .Prop(CType(Tags.PR_SERVICES, PropID))
                    If Not services.IsNullOrEmpty Then
                        For Each serviceId As Guid In services.AsRegistryGuidArray
                            If serviceId = Name Then Return ProfileService.Open(_profile, Name)
                        Next
                    End If

                End With
                Return Nothing
            End Get
        End Property
        Public Function ServiceExists(ByVal serviceID As Guid) As Boolean
            ' Requires both a subkey for the Guid (the Profile default property) and a manifest
            ' entry; if either is missing the result is False.
            If Not _profile(serviceID) Then Return False
            Dim manifest = ProfileSection.Open(_profile, Utility.ManifestGuid)
            If manifest Is Nothing Then Return False
            With manifest
                Dim services = .Prop(CType(Tags.PR_SERVICES, PropID))
                If Not services.IsNullOrEmpty Then
                    For Each id As Guid In services.AsRegistryGuidArray
                        If id = serviceID Then Return True
                    Next
                End If
                Return False
            End With
        End Function
        Private Class Enumerator
            Implements IEnumerator(Of ProfileService)
            Private _profile As Profile
            Public Sub New(ByVal profile As Profile)
                _profile = profile
                Initialize()
            End Sub

            ''' <summary>
            ''' Starts at -1 so the first MoveNext moves to index 0; being an Object, its increment
            ''' and comparison in MoveNext are resolved at run time.
            ''' </summary>
            Private _currentIndex As Object = -1
            Private _Names As List(Of Guid)

            ''' <summary>
            ''' A missing manifest, a missing property or an empty value leaves the list empty, so
            ''' enumeration yields nothing rather than throwing.
            ''' </summary>
            Private Sub Initialize()
                _currentIndex = -1
                _Names = New List(Of Guid)
                Dim manifestSection = ProfileSection.Open(_profile, Utility.ManifestGuid)
                If manifestSection Is Nothing Then Return
                If Not manifestSection.Exists Then Return
                With manifestSection
                    Dim services = .Prop(CType(Tags.PR_SERVICES, PropID))
                    If Not services.Exists Then Return

                    If services.IsNullOrEmpty Then Return

                    For Each serv In services.AsRegistryGuidArray
                        _Names.Add(serv)
                    Next
                End With
            End Sub
            Public ReadOnly Property Current As ProfileService Implements IEnumerator(Of ProfileService).Current
                Get
                    ' Opens a new ProfileService on every read; reading before the first MoveNext
                    ' or past the end throws from the list index.
                    Return ProfileService.Open(_profile, _Names(_currentIndex))
                End Get
            End Property
            Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                _currentIndex += 1
                ' Past the end, further calls keep incrementing the index and keep returning
                ' False.
                If _currentIndex >= _Names.Count Then Return False
                Return True
            End Function
            Public Sub Reset() Implements IEnumerator.Reset
                ' Re-reads the manifest, so a reset picks up services listed since the enumerator
                ' was created.
                Initialize()
            End Sub
#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                ' Nothing is held that needs releasing, so disposing only records the flag.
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

        Public Function GetEnumerator() As IEnumerator(Of ProfileService) Implements IEnumerable(Of ProfileService).GetEnumerator
            ' Each enumeration gets its own enumerator and its own snapshot of the list.
            Return New Enumerator(_profile)
        End Function

        Private Function Iget() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class
End Namespace
