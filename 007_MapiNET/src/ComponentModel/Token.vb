' Keeps one OAuth token per user in a list and persists it as a binary file compressed with
' SevenZipHelper, so several processes can share the same cache. A named system mutex (MutexThis)
' guards each file read and write, while parsing happens after the lock is released. The file
' holds the CacheV1 header string, an Int32 count, then six fields per token: UPN, OID, TID,
' access token, refresh token and expiry ticks. AddUpdateToken, RemoveToken and Clear rewrite the
' whole file through Save. Lookups match UPN case-insensitively, and the Token indexer reloads
' from disk on a miss before giving up.
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ellerix.CommonClasses.Compression

Namespace ComponentModel
    ''' <summary>
    ''' Exchange Online Token Cache
    ''' </summary>
    <Serializable>
    Public Class TokenCache
        Inherits List(Of Token)

        ''' <summary>
        ''' Resolved once per process from the "TokenCacheLocation" setting, defaulting to
        ''' token.cache under the user's local application data folder.
        ''' </summary>
        Private Shared _cacheLocation As String
        ''' <summary>
        ''' Written as the first field of the file; on load, a header that does not equal this GUID
        ''' leaves the body unread and the cache empty.
        ''' </summary>
        Const CacheV1 = "C4A0B41A-C4FE-45BD-8AD1-3D5CC6F0832F"
        Shared Sub New()
            _cacheLocation = Utils.Settings.GetValue(Of String)("TokenCacheLocation", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "token.cache"))
        End Sub
        Public Sub New()
            Dim b As Byte()
            ' The mutex is held only while the raw bytes are read; decompression and parsing run
            ' after it is released.
            Using m As New MutexThis("Ellerix.ModernAuth.TokenCache")
                If IO.File.Exists(_cacheLocation) Then
                    b = IO.File.ReadAllBytes(_cacheLocation)
                End If
            End Using


            ' A missing file leaves the cache empty rather than failing.
            If b IsNot Nothing Then
                Using ms = New MemoryStream(SevenZipHelper.Decompress(b))
                    Dim reader = New BinaryReader(ms)
                    Dim V1 = New Guid(reader.ReadString)
                    If V1 = New Guid(CacheV1) Then
                        Dim ItemCount = reader.ReadInt32
                        ' Runs ItemCount times; a stored count of zero adds nothing.
                        For i = 1 To ItemCount
                            Dim UPN = reader.ReadString
                            Dim OID = reader.ReadString
                            Dim TID = reader.ReadString
                            Dim At = reader.ReadString
                            Dim Rt = reader.ReadString
                            ' Expiry is stored as ticks, so the Date comes back with an
                            ' unspecified Kind, not tagged as UTC.
                            Dim DueDate = New Date(reader.ReadInt64)

                            ' Each entry passes through AddUpdateToken, which calls Save, so
                            ' loading N tokens rewrites the file N times. An entry with an empty
                            ' field makes the Token constructor throw here.
                            AddUpdateToken(UPN, OID, TID, At, Rt, DueDate)
                        Next
                    End If

                End Using

            End If


        End Sub

        ''' <summary>
        ''' Clears all tokens from cache
        ''' </summary>
        Public Overloads Sub Clear()
            ' Shadows List.Clear so the emptied list is persisted: the file is rewritten with the
            ' header and a count of zero.
            MyBase.Clear()
            Save()
        End Sub

        ''' <summary>
        ''' Add New Token object or update existing one
        ''' </summary>
        ''' <param name="token"></param>
        ''' <returns></returns>
        Public Function AddUpdateToken(ByVal token As Token) As Token
            ' DateCreated is not carried over; the new Token gets the current time.
            Return AddUpdateToken(token.UPN, token.OID, token.TID, token.AuthToken, token.RefreshToken, token.ExpireDateUTC)

        End Function
        ''' <summary>
        ''' Adds or Updates Token inside cache
        ''' </summary>
        ''' <param name="UPN">Username in the username@domain.tld format</param>
        ''' <param name="AuthToken">OAuth Bearer Token returned from ADAuthenticationResult.AccessToken</param>
        ''' <param name="RefreshToken">OAuth Refresh Token returned from ADAuthenticationResult.RefreshToken</param>
        ''' <returns></returns>
        Public Function AddUpdateToken(ByVal UPN As String, OID As String, TID As String, ByVal AuthToken As String, ByVal RefreshToken As String, ByVal ExpireDateUTC As DateTime) As Token
            ' Building the Token first runs its validation, so bad input throws before the list or
            ' the file is touched.
            Dim newtoken As New Token(UPN, OID, TID, AuthToken, RefreshToken, ExpireDateUTC)
            Dim rtoken = (From x In Me Where x.UPN.Equals(UPN, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
            If rtoken IsNot Nothing Then
                rtoken.AuthToken = newtoken.AuthToken
                rtoken.RefreshToken = newtoken.RefreshToken
                rtoken.ExpireDateUTC = newtoken.ExpireDateUTC
            Else
                Add(newtoken)
            End If

            Save()

            ' Returns the newly built Token even when an existing entry was updated, so the
            ' caller's object is not the one held in the list.
            Return newtoken
        End Function
        ''' <summary>
        ''' Returns requested token based upon username passed
        ''' </summary>
        ''' <param name="UPN">UserPrincipalName - The username@domain.tld username of the account.  If not matching user name is found, the cache if refreshed to test if other processes have re-authenticated the user.</param>
        ''' <returns>Token object if found, Nothing if not found</returns>
        Public ReadOnly Property Token(ByVal UPN As String) As Token
            Get
                Dim itm = (From x In Me Where x.UPN.Equals(UPN, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                If itm Is Nothing Then
                    ' ReLoad merges the file into memory, picking up tokens another process saved
                    ' since this cache was loaded.
                    ReLoad()
                    Return (From x In Me Where x.UPN.Equals(UPN, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                Else
                    Return itm
                End If
            End Get
        End Property
        ''' <summary>
        ''' Matches the refresh token exactly and case-sensitively; with no match the function ends
        ''' without a Return and yields Nothing.
        ''' </summary>
        Public Function GetUPNForRefreshToken(refresh As String) As String
            Dim itm = (From x In Me Where x.RefreshToken = refresh).FirstOrDefault
            If itm IsNot Nothing Then
                Return itm.UPN

            End If
        End Function
        ''' <summary>
        ''' Remove token based upon UserPrincipalName from cache
        ''' </summary>
        ''' <param name="UPN">Username as username@domain.tld</param>
        ''' <returns></returns>
        Public Function RemoveToken(ByVal UPN As String) As Boolean
            Dim itm = (From x In Me Where x.UPN.Equals(UPN, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
            If itm IsNot Nothing Then
                ' Save sits in Finally so the file is written even if Remove throws; when no UPN
                ' matches, nothing is saved and False is returned.
                Try
                    Return Remove(itm)
                Finally
                    Save()
                End Try

            End If
            Return False
        End Function
        ''' <summary>
        ''' Serliaze and save cache to disk
        ''' </summary>
        Public Sub Save()

            Dim csvLines As Text.StringBuilder = New Text.StringBuilder

            For Each tk In Me
                csvLines.AppendLine(tk.UPN & ControlChars.Tab & tk.AuthToken & ControlChars.Tab & tk.RefreshToken & ControlChars.Tab & tk.DateCreated.ToFileTime.ToString("X"))
            Next


            ' The lock spans serialization and the file write, so another process never reads a
            ' half-written file through this class.
            Using m As New MutexThis("Ellerix.ModernAuth.TokenCache")
                Using ms = New MemoryStream


                    Dim writer = New BinaryWriter(ms)
                    ' BinaryWriter.Write(String) writes a length-prefixed string, which
                    ' BinaryReader.ReadString reads back on load.
                    writer.Write(CacheV1)
                    writer.Write(Me.Count)
                    For Each tk In Me
                        writer.Write(tk.UPN)
                        writer.Write(tk.OID)
                        writer.Write(tk.TID)
                        writer.Write(tk.AuthToken)
                        writer.Write(tk.RefreshToken)
                        ' Only expiry ticks are written; DateCreated is not stored, so after a
                        ' load it holds the load time.
                        writer.Write(tk.ExpireDateUTC.Ticks)
                    Next

                    ' The whole file is replaced on every save.
                    IO.File.WriteAllBytes(_cacheLocation, SevenZipHelper.Compress(ms.ToArray))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reload cache from the disk
        ''' </summary>
        ''' <returns></returns>
        Public Function ReLoad() As TokenCache
            ' Reads the same format as the constructor but merges instead of rebuilding: entries
            ' on disk update or add matching UPNs, and entries found only in memory are kept.
            ' Unlike the constructor path, it does not call Save.
            Dim b As Byte() = Nothing
            Using m As New MutexThis("Ellerix.ModernAuth.TokenCache")
                If IO.File.Exists(_cacheLocation) Then
                    b = IO.File.ReadAllBytes(_cacheLocation)
                End If
            End Using


            If b IsNot Nothing Then
                Using ms = New MemoryStream(SevenZipHelper.Decompress(b))
                    Dim reader = New BinaryReader(ms)
                    Dim V1 = New Guid(reader.ReadString)

                    ' A header mismatch skips the body and returns the list unchanged.
                    If V1 = New Guid(CacheV1) Then
                        Dim ItemCount = reader.ReadInt32
                        For i = 1 To ItemCount
                            Dim UPN = reader.ReadString
                            Dim OID = reader.ReadString
                            Dim TID = reader.ReadString
                            Dim At = reader.ReadString
                            Dim Rt = reader.ReadString
                            Dim DueDate = New Date(reader.ReadInt64)

                            Dim newtoken As New Token(UPN, OID, TID, At, Rt, DueDate)
                            Dim rtoken = (From x In Me Where x.UPN.Equals(UPN, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                            If rtoken IsNot Nothing Then
                                rtoken.AuthToken = newtoken.AuthToken
                                rtoken.RefreshToken = newtoken.RefreshToken
                                rtoken.ExpireDateUTC = newtoken.ExpireDateUTC
                            Else
                                Add(newtoken)
                            End If

                        Next
                    End If

                End Using

            End If

            Return Me
        End Function


        ''' <summary>
        ''' Acquires a named system-wide mutex in its constructor and releases it on Dispose, so it
        ''' is meant to be used in a Using block around file access.
        ''' </summary>
        Private Class MutexThis
            Implements IDisposable

            Private disposedValue As Boolean ' To detect redundant calls
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not disposedValue Then
                    If disposing Then
                        If m IsNot Nothing Then
                            ' Errors from ReleaseMutex are swallowed so the handle is still
                            ' disposed.
                            Try : m.ReleaseMutex : Catch : End Try
                            m.Dispose()

                        End If
                    End If
                End If
                disposedValue = True
            End Sub

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
            Private m As Mutex
            Public Sub New(Name As String)

                Try
                    ' Characters invalid in file names become underscores;
                    ' "Ellerix.ModernAuth.TokenCache" contains none, so it is used as is.
                    For Each c In IO.Path.GetInvalidFileNameChars
                        Name = Name.Replace(c, "_")
                    Next
                    ' Created without initial ownership; WaitOne then blocks with no timeout until
                    ' the mutex is free.
                    m = New Mutex(False, Name)


                    ' WaitOne raises AbandonedMutexException when a previous owner exited without
                    ' releasing; the wait still grants ownership, and the exception is caught so
                    ' the caller continues.
                    If m IsNot Nothing Then m?.WaitOne()

                Catch ex As AbandonedMutexException
                End Try

            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Represents token in EOL Token Cache
    ''' </summary>
    <Serializable>
    Public Class Token
        Private _upn As String = ""
        Private _authToken As String = ""
        Private _refreshToken As String = ""
        Private _expireDateUTC As Date
        Private _created As Date

        ''' <summary>
        ''' Checks, in order: UPN, OID and TID non-empty, UPN pattern, AuthToken, RefreshToken, then
        ''' the expiry date. The first failure throws.
        ''' </summary>
        Public Sub New(ByVal UPN As String, OID As String, TID As String, ByVal AuthToken As String, ByVal RefreshToken As String, ByVal ExpireDateUTC As DateTime)
            If String.IsNullOrEmpty(UPN) Then
                Throw New ArgumentNullException(NameOf(UPN), String.Format("The {0} parameter cannot be null or empty", NameOf(UPN)))
            End If


            If String.IsNullOrEmpty(OID) Then
                Throw New ArgumentNullException(NameOf(OID), String.Format("The {0} parameter cannot be null or empty", NameOf(OID)))
            End If

            If String.IsNullOrEmpty(TID) Then
                Throw New ArgumentNullException(NameOf(TID), String.Format("The {0} parameter cannot be null or empty", NameOf(TID)))
            End If

            If Not Regex.IsMatch(UPN, "[^@\s]+@[^@\s]+") Then
                Throw New ArgumentException(String.Format("The {0} parameter is not formatted correctly and must be in the username@domain.tld format.  UPN value provided is: {1}", NameOf(UPN), UPN), NameOf(UPN))
            End If

            If String.IsNullOrEmpty(AuthToken) Then
                Throw New ArgumentNullException(NameOf(AuthToken), String.Format("The {0} parameter cannot be null or empty", NameOf(AuthToken)))
            End If


            If String.IsNullOrEmpty(RefreshToken) Then
                Throw New ArgumentNullException(NameOf(RefreshToken), String.Format("The {0} parameter cannot be null or empty", NameOf(RefreshToken)))
            End If

            ' Compares against the Date default (Date.MinValue), so only that exact value is
            ' rejected; past dates are accepted.
            If ExpireDateUTC = Nothing Then

                Throw New ArgumentException(String.Format("The {0} parameter cannot be equal to or less than zero", NameOf(ExpireDateUTC)), NameOf(ExpireDateUTC))
            End If

            _upn = UPN
            _oID = OID
            _tID = TID

            _authToken = AuthToken
            _refreshToken = RefreshToken
            _expireDateUTC = ExpireDateUTC
            ' DateCreated uses local time, while expiry is kept in UTC.
            _created = Now
        End Sub
        ''' <summary>
        ''' IsExpired returns true when the current UTC time has reached the token expiration date
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IsExpired As Boolean
            Get

                Return Date.UtcNow >= _expireDateUTC
            End Get
        End Property
        Public ReadOnly Property IsNearlyExpired As Boolean
            Get

                ' True when 15 or fewer minutes remain, including after expiry, when the
                ' difference is negative. Example: expiry 10:00 UTC and now 09:50 UTC gives 10
                ' minutes, so true.
                Return _expireDateUTC.Subtract(Date.UtcNow).TotalMinutes <= 15
            End Get
        End Property
        Private _tID As String
        Private _oID As String
        ''' <summary>
        ''' Token's TID property
        ''' </summary>
        ''' <returns></returns>
        Public Property TID() As String
            Get
                Return _tID
            End Get
            Set(value As String)
                _tID = value
            End Set
        End Property
        ''' <summary>
        ''' Token's OID property
        ''' </summary>
        ''' <returns></returns>
        Public Property OID() As String
            Get
                Return _oID
            End Get
            Set(value As String)
                _oID = value
            End Set
        End Property

        ''' <summary>
        ''' UPN property storing the username@domain.tld
        ''' </summary>
        ''' <returns></returns>
        Public Property UPN() As String
            Get
                Return _upn
            End Get
            Set(value As String)
                ' Only a changed value resets DateCreated; assigning the same UPN leaves it
                ' untouched.
                If _upn <> value Then _created = Now
                _upn = value
            End Set
        End Property
        ''' <summary>
        ''' AuthToken property storing the OAuth 2.x bearer token that gives access to the mailbox
        ''' </summary>
        ''' <returns></returns>
        Public Property AuthToken() As String
            Get
                Return _authToken
            End Get
            Set(value As String)
                If _authToken <> value Then _created = Now
                _authToken = value
            End Set
        End Property
        ''' <summary>
        ''' RefreshToken property stores the refresh token that must be used to refresh the bearer token
        ''' </summary>
        ''' <returns></returns>
        Public Property RefreshToken() As String
            Get
                Return _refreshToken
            End Get
            Set(value As String)
                If _refreshToken <> value Then _created = Now
                _refreshToken = value
            End Set
        End Property
        ''' <summary>
        ''' DateCreated property stores when the UPN, AuthToken or RefreshToken was last updated
        ''' </summary>
        ''' <returns></returns>
        Property DateCreated As Date
            Get
                ' Also reset by the UPN, AuthToken and RefreshToken setters, but not by
                ' ExpireDateUTC.
                Return _created
            End Get
            Set(value As Date)
                _created = value
            End Set
        End Property
        ''' <summary>
        ''' ExpireDateUTC property stores the date and time when the AuthToken bearer token expires in UTC
        ''' </summary>
        ''' <returns></returns>
        Public Property ExpireDateUTC As Date
            Get
                Return _expireDateUTC
            End Get
            Set(value As Date)
                _expireDateUTC = value
            End Set
        End Property
    End Class
End Namespace
