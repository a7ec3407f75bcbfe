' Wraps one section subkey of a registry-stored profile and exposes its values as Prop objects
' identified by PropID. The constructors find the section by case-insensitive name, retrying and
' reopening the profile under HKEY_USERS when it will not open writable, or create it on request.
' Both PropList overloads read value names through a shared cache refreshed at most every 500 ms,
' and DeleteAllProps walks that list.
Option Strict On
Option Explicit On
Imports System.Guid
Imports System.Linq
Imports System.Threading
Imports Microsoft.Win32
Namespace Profiles.RegistryProfile
Public Class ProfilePropManager

    Private _rk As RegistryKey

    ''' <summary>
    ''' The Guid becomes the subkey name in "n" format, 32 hex digits without hyphens; profileKey is
    ''' passed on ByRef so a reopened key reaches the caller.
    ''' </summary>
    Sub New(ByRef profileKey As RegistryKey, sectionName As System.Guid, Optional CreateIfNotExist As Boolean = False)
        Me.New(profileKey, sectionName.ToString("n"), CreateIfNotExist)
    End Sub

    Public ReadOnly Property PropKey As RegistryKey
        Get
            Return _rk
        End Get
    End Property


    Private _section As String
    Public ReadOnly Property Section As String
        Get
            Return _section
        End Get
    End Property


    ''' <summary>
    ''' Value-name cache shared by both PropList overloads; lastCheckNames starts at Date.MinValue,
    ''' so the first call always reads the registry.
    ''' </summary>
    Private propNames As New List(Of String)
    Private lastCheckNames As Date

    ''' <summary>
    ''' If no subkey matches and CreateIfNotExist is False, the constructor returns with the key and
    ''' section left Nothing.
    ''' </summary>
    Sub New(ByRef profileKey As RegistryKey, sectionName As String, Optional CreateIfNotExist As Boolean = False)

        Dim subkey() As String = profileKey.GetSubKeyNames

        Dim openAsUser As Boolean
        For Each s As String In subkey
            If s.Equals(sectionName, StringComparison.OrdinalIgnoreCase) Then
                _rk = profileKey.OpenSubKey(sectionName, True)
                ' A listed subkey that will not open writable is retried every 300 ms, 11 attempts
                ' (about 3.3 s), then the profile key is reopened from Registry.Users and 11 more
                ' attempts follow.
                If _rk Is Nothing Then

                    Dim i As Integer = 0
                    Do While True
                        Thread.Sleep(300)

                        _rk = profileKey.OpenSubKey(sectionName, True)

                        If _rk Is Nothing AndAlso i < 10 Then
                            i += 1
                        Else
                            ' Leaves once the key is open or the second round has failed; only the
                            ' first failed round reaches the reopen.
                            If (_rk Is Nothing AndAlso openAsUser = False) = False Then Exit Do

                            i = 0
                            openAsUser = True

                            ' Cuts the "HKEY_USERS\" prefix off the key's name to get its relative
                            ' path; being ByRef, the caller's variable is replaced too.
                            profileKey = Registry.Users.OpenSubKey(profileKey.ToString.Substring("hkey_users\".Length), True)
                        End If
                    Loop

                If _rk Is Nothing Then

                    Throw New KeyNotFoundException(String.Format("Unable to open the requested subkey '{0}' under '{1}'.", sectionName, profileKey.ToString))
                End If
                End If
                ' Keeps the name as passed, not the registry's casing.
                _section = sectionName


                Exit For
            End If
        Next

        If _rk Is Nothing Then
            If CreateIfNotExist Then

                _rk = profileKey.CreateSubKey(sectionName, RegistryKeyPermissionCheck.ReadWriteSubTree)
                _section = sectionName

            Else

                Exit Sub
            End If

        End If
    End Sub

    '#######################################
    '#######################################
    '# Prop functions
    '#######################################
    '#######################################

    Default Public ReadOnly Property Prop(id As PropID) As Prop
        Get
            Return New Prop(_rk, id)
        End Get
    End Property

    ''' <summary>
    ''' Ids come out grouped by type in argument order and sorted by name within each group; a type
    ''' given twice appears twice, no types gives an empty array.
    ''' </summary>
    Public ReadOnly Property PropList(ParamArray PropType() As PropID.PropType) As PropID()
        Get
            Dim tempPropList As New SortedList(Of String, PropID)


            If DateTime.Now.Subtract(lastCheckNames).TotalMilliseconds > 500 Then
                propNames.Clear()
                propNames.AddRange(_rk.GetValueNames)
                lastCheckNames = DateTime.Now
            End If

            For Each regValueName In propNames
                ' A leading S or s is dropped, so names such as "S3001" and "3001" reduce to one
                ' key and Add throws ArgumentException.
                If regValueName.StartsWith("S") OrElse regValueName.StartsWith("s") Then regValueName = regValueName.Substring(1)
                tempPropList.Add(regValueName, CType(regValueName, PropID))

            Next

            Dim propidList As New List(Of PropID)


            For Each prTp In PropType
                For Each kv In tempPropList
                    If kv.Value.Type = prTp Then propidList.Add(kv.Value)
                Next
            Next

            Return propidList.ToArray

        End Get
    End Property


    Public ReadOnly Property PropList As PropID()
        Get
            Dim tempPropList As New SortedList(Of String, PropID)


            If DateTime.Now.Subtract(lastCheckNames).TotalMilliseconds > 500 Then
                propNames.Clear()
                propNames.AddRange(_rk.GetValueNames)
                lastCheckNames = DateTime.Now
            End If

            For Each regValueName In propNames
                If regValueName.StartsWith("S") OrElse regValueName.StartsWith("s") Then regValueName = regValueName.Substring(1)
                tempPropList.Add(regValueName, CType(regValueName, PropID))

            Next

            Return (New List(Of PropID)(tempPropList.Values)).ToArray

        End Get
    End Property


    ''' <summary>
    ''' Delete all values not subkey (sections) in this profile
    ''' </summary>
    ''' <returns>Return how many values is deleted</returns>
    ''' <remarks></remarks>
    Public Function DeleteAllProps() As Integer
        Dim deleted As Integer
        ' Names come from the cache and may be up to 500 ms old; Exists skips those already gone.
        For Each prpName In PropList
            Dim pr = Prop(prpName)
            ' The colon-joined statements all belong to the single-line Then, so only existing
            ' props are deleted and only a True result is counted.
            If pr.Exists Then Dim o = pr.Delete() : If o = True Then deleted = deleted + 1
        Next
        Return deleted
    End Function

End Class
End Namespace
