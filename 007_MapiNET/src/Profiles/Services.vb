' Keeps a cached list of the message services in one MAPI profile, read either through an open
' session or, when only a profile is known, through the profile administration object. Instances
' come only from the widening conversions of a Profile or Session, and construction loads the list
' at once. RefreshServices takes the shared _profileLocker mutex, opens a service-admin object and
' passes it to the private overload. That overload reads the service table and wraps each row in a
' Service subclass chosen by service name. AddService and RemoveService use the same two routes
' under the same mutex but leave the cached list untouched, so callers call Refresh afterwards.
Imports Mapi.NET.Unmanaged.WIN32.Functions

Namespace Profiles


    Public Class Services
        Implements Collections.Generic.IEnumerable(Of Service)

        ''' <summary>
        ''' Starts at Date.MinValue, so the first RefreshServices call always loads. Later calls
        ''' within 500 ms are skipped: after a refresh at t=0, a call at t=300 ms exits and a call
        ''' at t=600 ms reloads.
        ''' </summary>
        Private _lastRefresh As Date
        Private _services As New List(Of Service)
        Private _profile As Profile
        ''' <summary>
        ''' When set, the session route is taken in every method, even though _profile is also
        ''' filled.
        ''' </summary>
        Private _session As Session

        ''' <summary>
        ''' Private, so callers can only get instances through the CType conversions below.
        ''' </summary>
        Private Sub New()

        End Sub

        Private Sub New(prof As Profile)
            Me.New
            _profile = prof
            RefreshServices()
        End Sub

        Private Sub New(sess As Session)
            Me.New
            _session = sess
            ' The private RefreshServices overload tags each row with _profile.Name, so it must be
            ' set on the session path too.
            _profile = sess._profile
            RefreshServices()
        End Sub

        ''' <summary>
        ''' Each conversion builds a new instance with a fresh _lastRefresh, so it always reads the
        ''' services again rather than reusing an earlier list.
        ''' </summary>
        Public Shared Widening Operator CType(prof As Profile) As Services
            Return New Services(prof)
        End Operator

        Public Shared Widening Operator CType(sess As Session) As Services
            Return New Services(sess)
        End Operator

        Public Sub RefreshServices()
            If Date.Now.Subtract(_lastRefresh).TotalMilliseconds < 500 Then Exit Sub
            _lastRefresh = Date.Now
            ' The list is cleared before any branch runs. If neither _session nor _profile is set,
            ' or MAPIAdminProfiles fails, it stays empty and no error is raised.
            _services.Clear()
            If _session IsNot Nothing Then
                Dim svcs As Mapi.NET.COM.IMsgServiceAdmin = Nothing
                Try
                    Try
                        ' An AbandonedMutexException still gives this thread ownership, so
                        ' swallowing it is consistent with the ReleaseMutex in the Finally.
                        _profileLocker.WaitOne()
                    Catch ex As Threading.AbandonedMutexException
                    End Try
                    Dim ec = _session.IMapiSession.AdminServices(0, svcs)
                    If ec.Success Then
                        Using svcs
                            RefreshServices(svcs)
                        End Using
                    Else
                        ' The exception thrown is built from the failing code together with the
                        ' session's GETLASTERROR; the Finally still releases the mutex.
                        Throw ec(AddressOf _session.IMapiSession.GETLASTERROR, "")
                    End If
                Finally
                    _profileLocker.ReleaseMutex()
                End Try
            ElseIf _profile IsNot Nothing Then
                Dim profA As Mapi.NET.COM.IProfAdmin = Nothing
                Try
                    Try
                        _profileLocker.WaitOne()
                    Catch ex As Threading.AbandonedMutexException
                    End Try
                    ' Unlike an AdminServices failure, which throws, a failed MAPIAdminProfiles
                    ' call just leaves the list empty.
                    If MAPIAdminProfiles(0, profA).Success Then
                        Using profA
                            Dim svcs As Mapi.NET.COM.IMsgServiceAdmin = Nothing
                            Try
                                Dim ec = profA.AdminServices(_profile.Name, Nothing, Nothing, 0, svcs)
                                If ec.Success Then
                                    RefreshServices(svcs)
                                Else
                                    Throw ec(AddressOf profA.GETLASTERROR, "")
                                End If
                            Finally
                                svcs?.Dispose()
                            End Try
                        End Using
                    End If
                Finally
                    _profileLocker.ReleaseMutex()
                End Try
            End If

        End Sub
        ''' <summary>
        ''' Only appends to _services, so it relies on the caller having cleared the list. It takes
        ''' the mutex again while the public overload already holds it; a Mutex lets its owning
        ''' thread re-enter, and each WaitOne is matched by one ReleaseMutex.
        ''' </summary>
        Private Sub RefreshServices(svcs As Mapi.NET.COM.IMsgServiceAdmin)
            Dim svcTab As COM.IMAPITable = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As Threading.AbandonedMutexException
                End Try
                Try
                    If svcs.GetMsgServiceTable(svcTab).Success Then
                        For Each svc In svcTab.AsMapiTable(20)
                            ' Read first to get the service name. It is also the entry kept for
                            ' names without a dedicated subclass.
                            Dim svcEntry = Service.FromProps(_profile.Name, svc)
                            ' A missing name becomes "" and falls to Case Else. ToUpper makes the
                            ' match case-insensitive, so "mspst ms" still yields an
                            ' AnsiPstService. For matched names, svcEntry is discarded and the
                            ' subclass is built from the same row.
                            Select Case If(svcEntry.ServiceName, "").ToUpper
                                Case "MSEMS"
                                    _services.Add(New ExchangeMailboxService(_profile.Name, svc))

                                Case "MSPST MS"
                                    _services.Add(New AnsiPstService(_profile.Name, svc))

                                Case "MSUPST MS"
                                    _services.Add(New UnicodePstService(_profile.Name, svc))

                                Case "INTERSTOR"
                                    _services.Add(New ImapService(_profile.Name, svc))

                                Case "CONTAB"
                                    _services.Add(New ContactAddressBookService(_profile.Name, svc))

                                Case Else
                                    _services.Add(svcEntry)
                            End Select
                        Next
                    End If
                Finally
                    svcTab?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub

        Public ReadOnly Property Names As String()
            Get
                ' Reflects the last refresh, not the live profile, in list order; each value is
                ' read as an ANSI PR_SERVICE_NAME.
                Return _services.Select(Function(__) __.AnsiProp(TagTypes.Strings.PR_SERVICE_NAME)).ToArray
            End Get
        End Property
        Public ReadOnly Property ServiceIDs As Guid()
            Get
                Return _services.Select(Function(__) __.ServiceUID).ToArray
            End Get
        End Property

        ''' <summary>
        ''' Returns a new array, so changing it does not alter the cached list.
        ''' </summary>
        Public ReadOnly Property All As Service()
            Get
                Return _services.ToArray
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when both opening the admin object and DeleteMsgService succeed. Any
        ''' failure falls through to the default False without throwing, and the cached list is not
        ''' refreshed.
        ''' </summary>
        Public Function RemoveService(serviceID As Guid) As Boolean

            If _profile IsNot Nothing AndAlso _session Is Nothing Then
                Dim profA As Mapi.NET.COM.IProfAdmin = Nothing
                Try
                    Try
                        Try
                            _profileLocker.WaitOne()
                        Catch ex As Threading.AbandonedMutexException
                        End Try
                        If MAPIAdminProfiles(0, profA).Success Then
                            Dim svcs As COM.IMsgServiceAdmin2 = Nothing
                            Try
                                If profA.AdminServices(_profile.Name, Nothing, Nothing, 0, svcs).Success Then
                                    If svcs.DeleteMsgService(serviceID).Success Then
                                        Return True
                                    End If
                                End If
                            Finally
                                svcs?.Dispose()
                            End Try
                        End If
                    Finally
                        _profileLocker.ReleaseMutex()
                    End Try
                Finally
                    ' The profile admin object is released only after the mutex has been freed in
                    ' the inner Finally.
                    profA?.Dispose()
                End Try
            ElseIf _session IsNot Nothing Then
                Dim svcs As COM.IMsgServiceAdmin2 = Nothing
                Try
                    Try
                        Try
                            _profileLocker.WaitOne()
                        Catch ex As Threading.AbandonedMutexException
                        End Try
                        Dim ec = _session.IMapiSession.AdminServices(0, svcs)
                        If ec.Success Then
                            ec = svcs.DeleteMsgService(serviceID)
                            If ec.Success Then
                                Return True
                            End If
                        End If
                    Finally
                        _profileLocker.ReleaseMutex()
                    End Try
                Finally
                    svcs?.Dispose()
                End Try
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing when the admin object cannot be opened or CreateMsgServiceEx fails. It
        ''' throws only when the new service's profile section cannot be opened. The result is a
        ''' plain Service from FromProfileSection, never one of the subclasses RefreshServices
        ''' picks, and it is not added to the cached list.
        ''' </summary>
        Public Function AddService(serviceName As String, displayName As String) As Service
            If _profile IsNot Nothing AndAlso _session Is Nothing Then
                Dim profA As Mapi.NET.COM.IProfAdmin = Nothing
                Try
                    Try
                        Try
                            _profileLocker.WaitOne()
                        Catch ex As Threading.AbandonedMutexException
                        End Try
                        If MAPIAdminProfiles(0, profA).Success Then
                            Dim svcs As COM.IMsgServiceAdmin2 = Nothing
                            Try
                                Dim ec = profA.AdminServices(_profile.Name, Nothing, Nothing, 0, svcs)
                                If ec.Success Then
                                    Dim svcUID As Guid
                                    ' svcUID is filled by the call and identifies the new service
                                    ' for OpenProfileSection and FromProfileSection.
                                    ec = svcs.CreateMsgServiceEx(serviceName, displayName, Nothing, 0, svcUID)
                                    If ec.Success Then
                                        Dim prosec As COM.IProfSect = Nothing
                                        Try
                                            ec = svcs.OpenProfileSection(svcUID, Nothing, Flags.OpenProfileSectionFlags.MAPI_FORCE_ACCESS, prosec)
                                            If ec.Success Then
                                                ' The Finally disposes prosec after this expression
                                                ' is evaluated, so FromProfileSection must read
                                                ' everything it needs before returning.
                                                Return Service.FromProfileSection(prosec, svcUID)
                                            Else
                                                Throw ec(AddressOf svcs.GETLASTERROR, "")
                                            End If
                                        Finally
                                            prosec?.Dispose()
                                        End Try
                                    End If
                                End If
                            Finally
                                svcs?.Dispose()
                            End Try
                        End If
                    Finally
                        _profileLocker.ReleaseMutex()
                    End Try
                Finally
                    profA?.Dispose()
                End Try
            ElseIf _session IsNot Nothing Then
                Dim svcs As COM.IMsgServiceAdmin2 = Nothing
                Try
                    Try
                        Try
                            _profileLocker.WaitOne()
                        Catch ex As Threading.AbandonedMutexException
                        End Try
                        ' Same steps as the profile route, but the service-admin object comes
                        ' straight from the session and no IProfAdmin has to be released.
                        Dim ec = _session.IMapiSession.AdminServices(0, svcs)
                        If ec.Success Then
                            Dim svcUID As Guid
                            ec = svcs.CreateMsgServiceEx(serviceName, displayName, Nothing, 0, svcUID)
                            If ec.Success Then
                                Dim prosec As COM.IProfSect = Nothing
                                Try
                                    ec = svcs.OpenProfileSection(svcUID, Nothing, Flags.OpenProfileSectionFlags.MAPI_FORCE_ACCESS, prosec)
                                    If ec.Success Then
                                        Return Service.FromProfileSection(prosec, svcUID)
                                    Else
                                        Throw ec(AddressOf svcs.GETLASTERROR, "")
                                    End If
                                Finally
                                    prosec?.Dispose()
                                End Try
                            End If
                        End If
                    Finally
                        _profileLocker.ReleaseMutex()
                    End Try
                Finally
                    svcs?.Dispose()
                End Try
            End If
        End Function

        ''' <summary>
        ''' Subject to the 500 ms throttle, so calling it right after a refresh may leave the list
        ''' unchanged, including a service just added or removed.
        ''' </summary>
        Public Sub Refresh()
            RefreshServices()
        End Sub

        Public Function GetEnumerator() As Collections.Generic.IEnumerator(Of Service) Implements Collections.Generic.IEnumerable(Of Service).GetEnumerator
            ' Enumerates the live list. A refresh during enumeration clears it, and List's
            ' enumerator then throws InvalidOperationException.
            Return _services.GetEnumerator
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Lets non-generic callers enumerate the same live list.
            Return GetEnumerator()
        End Function
    End Class

End Namespace
