' Models property tags as 32-bit values and converts them to and from the hex strings used as
' registry value names, and adds registry helpers and a shared profile collection. PropID keeps
' one unsigned word: the upper 16 bits are the ID and the lower 16 bits are the type, with bit 12
' (0x1000) marking multiple values. ToRegistryName writes the type half first, and the String
' conversion reads either half order back. Utility checks that a profile key and each of its
' direct subkeys can be written, maps a client version to a text label, and copies registry trees,
' with CopySubTree calling CopyKey at every level. The RegProfs module holds one Profiles instance
' that the rest of the program reads.
Namespace Profiles
Namespace RegistryProfile
''' <summary>
''' Holds one property tag and a separate secure flag. The flag is not stored in the 32-bit value;
''' it only adds a leading S to the registry name.
''' </summary>
Public Class PropID
    ''' <summary>
    ''' The single backing word that every property below reads or rewrites a slice of: bits 31..16
    ''' are the ID and bits 15..0 are the type.
    ''' </summary>
    Private _prop As UInteger
    Public Property SecureProp As Boolean
    ''' <summary>
    ''' Leaves the tag at zero and SecureProp False.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(propID As UInteger, Optional Secure As Boolean = False)
        _prop = propID
        Me.SecureProp = Secure
    End Sub
    ''' <summary>
    ''' Raw read and write of the whole 32-bit tag, with no masking.
    ''' </summary>
    Public Property Value As UInteger
        Get
            Return _prop
        End Get
        Set(value As UInteger)
            _prop = value
        End Set
    End Property
    Public Property ID As Short
        Get
            ' Takes the high word and reinterprets its bits as a signed Short through a byte round
            ' trip, so IDs above 0x7FFF come back negative: 0x8001001F gives 0x8001, which reads
            ' as -32767.
            Return BitConverter.ToInt16(BitConverter.GetBytes(CUShort(_prop >> 16)), 0)
        End Get
        Set(value As Short)
            ' The Short is sign-extended when it is widened, so it is masked back to 16 bits
            ' before the shift; -1 lands as 0xFFFF in the high word. The low word, which holds the
            ' type, is kept unchanged.
            _prop = CUInt((CUInt(value And &HFFFF) << 16) Or (_prop And &HFFFFL))
        End Set
    End Property
    Public Property CoreType As PropType
        Get
            ' Returns only the low 12 bits, so the multi-valued bit is dropped: 0x3001101F gives
            ' 0x1F (Unicode).
            Return _prop And &HFFFL
        End Get
        Set(value As PropType)
            ' Only bits 11..0 are replaced. The ID and bits 15..12 stay as they are, and the
            ' 64-bit mask has no effect on the 32-bit field beyond that.
            _prop = (_prop And &HFFFFFFFFFFFFF000UL) Or (value And &HFFFL)
        End Set
    End Property
    Public Property [Type] As PropType
        Get
            ' Returns the full low word, including the 0x1000 bit: 0x3001101F gives 0x101F.
            Return _prop And &HFFFFL
        End Get
        Set(value As PropType)
            ' Clears the whole low word and ORs in the new type, so the ID half survives.
            _prop = (_prop And &HFFFFFFFFFFFF0000UL) Or value
        End Set
    End Property

    Public Property IsMultivalued As Boolean
        Get
            ' True only when bits 15..12 equal exactly 1. For example, 0x101F is multi-valued and
            ' 0x001F is not.
            Return (_prop And &HF000UL) = &H1000UL
        End Get
        Set(value As Boolean)
            If value Then
                ' Sets bit 12 and leaves all other bits alone.
                _prop = _prop Or &H1000UL
            Else
                ' Clears only bit 12.
                _prop = _prop And &HFFFFFFFFFFFFEFFFUL
            End If
        End Set
    End Property
    Public Function ToRegistryName() As String
        ' Writes the type first and the ID second, the reverse of the in-memory order. 0x3001001F
        ' becomes "001F3001", or "S001F3001" when SecureProp is set. A negative Short ID still
        ' prints as four hex digits.
        If SecureProp Then Return "S" & CShort(Me.Type).ToString("X4") & Me.ID.ToString("X4")
        Return CShort(Me.Type).ToString("X4") & Me.ID.ToString("X4")
    End Function
    Public Overrides Function ToString() As String
        ' Enum.ToString returns a member name only when Tags defines this value; otherwise it
        ' returns the number, which never starts with PR, so unnamed tags print as just the
        ' bracketed hex.
        Dim x As Tags = _prop
        If x.ToString.StartsWith("PR") Then
            Return x.ToString & " [0x" & _prop.ToString("X8") & "]"
        Else
            Return "[" & _prop.ToString("X8") & "]"
        End If
    End Function
    ''' <summary>
    ''' Goes through the UInteger conversion, so a Tags value gets the same secure-flag rule.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal v As Tags) As PropID
        Return CType(CType(v, UInteger), PropID)
    End Operator
    Public Shared Widening Operator CType(ByVal v As UInteger) As PropID
        ' This single tag value is the only one marked secure on conversion; every other value
        ' gets SecureProp False.
        Select Case v
            Case &H67F00102UI
                Return New PropID(v, True)
            Case Else
                Return New PropID(v)
        End Select
    End Operator
    Public Shared Widening Operator CType(ByVal v As Integer) As PropID
        Select Case v
            Case &H67F00102
                ' The literal is positive as an Integer, so CUInt cannot overflow here.
                Return New PropID(CUInt(v), True)
            Case Else
                ' Reinterprets the Integer's bits as unsigned rather than range-checking, so -1
                ' becomes 0xFFFFFFFF.
                Return New PropID(BitConverter.ToUInt32(BitConverter.GetBytes(v), 0))
        End Select
    End Operator
    ''' <summary>
    ''' Narrowing, so callers need an explicit CType. The secure flag is not carried into the
    ''' number.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal v As PropID) As UInteger
        Return v._prop
    End Operator
    ''' <summary>
    ''' Accepts an optional S and eight hex digits in either half order. It returns a PropID with
    ''' the ID in the high word, or throws InvalidCastException when the format or the type half
    ''' cannot be matched.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal v As String) As PropID
        'Validate the string first
        If System.Text.RegularExpressions.Regex.IsMatch(v, "s?[0-9a-f]{8}", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Dim secureProp As Boolean = False
            ' The S is recorded and removed so that the remaining eight characters split cleanly
            ' into two four-digit halves.
            If v.StartsWith("s", StringComparison.OrdinalIgnoreCase) Then
                secureProp = True
                v = v.Substring(1)
            End If
            ' With HexNumber, Int16.Parse reads the four digits as a 16-bit pattern, so "FFFF"
            ' parses to -1 rather than failing.
            Dim LeadingNumeric As Int16 = Int16.Parse(v.Substring(0, 4), System.Globalization.NumberStyles.HexNumber)
            ' The leading half is tested as the type first, which matches the order ToRegistryName
            ' writes. Because Unknown (0) is one of the keys, any half whose low 12 bits are zero
            ' also counts as a type.
            Dim TrailingNumeric As Int16 = Int16.Parse(v.Substring(4, 4), System.Globalization.NumberStyles.HexNumber)

            'determine which is the Property Type
            If PropTypes.ContainsKey(CType(LeadingNumeric And &HFFF, PropType)) Then
                If secureProp Then
                    ' Built directly with True, because the Integer conversion only flags its one
                    ' special tag.
                    Return New PropID(BitConverter.ToUInt32(BitConverter.GetBytes((CInt(TrailingNumeric) << 16) Or LeadingNumeric), 0), True)
                Else
                    ' "001F3001": the leading 0x001F masks to 31 (Unicode), so the tag is 0x3001
                    ' << 16 Or 0x001F = 0x3001001F.
                    Return CType((CInt(TrailingNumeric) << 16) Or LeadingNumeric, PropID)
                End If
            ElseIf PropTypes.ContainsKey(CType(TrailingNumeric And &HFFF, PropType)) Then
                If secureProp Then
                    Return New PropID(BitConverter.ToUInt32(BitConverter.GetBytes((CInt(LeadingNumeric) << 16) Or TrailingNumeric), 0), True)
                Else
                    ' "3001001F": 0x3001 masks to 1, which is not a type, but 0x001F is, so the
                    ' result is again 0x3001001F. Both orders give the same tag.
                    Return CType((CInt(LeadingNumeric) << 16) Or TrailingNumeric, PropID)
                End If
            Else
                ' Neither half's low 12 bits matched a PropType key.
                Throw New System.InvalidCastException("Unable to convert the string value '" & v & "' to a prop id")
            End If

        Else
            'String is not in the right format
            Throw New System.InvalidCastException("Cannot convert the prop id of '" & v & "' to a numeric value.")
        End If
    End Operator
#Region "Property Type Declarations"
    ''' <summary>
    ''' The core type codes that PropTypes checks against a tag's low 12 bits; MultiValued is the
    ''' 0x1000 bit, not a core type.
    ''' </summary>
    <Flags()>
    Public Enum PropType As Integer
        Unknown = 0
        [String] = 30
        Unicode = 31
        [Boolean] = 11
        [Short] = 2
        [Integer] = 3
        [Long] = 20
        [Single] = 4
        [Double] = 5
        [Date] = 64
        Guid = 72
        Binary = 258
        MultiValued = 4096
    End Enum
    ''' <summary>
    ''' Cache mapping each boxed PropType value to its member name, filled on first use.
    ''' </summary>
    Private Shared _propTypes As New Hashtable
    Public Shared ReadOnly Property PropTypes As Hashtable
        Get
            ' Rebuilt whenever it is empty. Keys are boxed PropType, so lookups must pass a
            ' PropType: a boxed Integer 31 does not equal a boxed PropType 31 in a Hashtable.
            If _propTypes Is Nothing OrElse _propTypes.Count = 0 Then
                _propTypes = New Hashtable
                For Each x In [Enum].GetNames(GetType(PropType))
                    _propTypes.Add([Enum].Parse(GetType(PropType), x), x)
                Next
            End If
            Return _propTypes
        End Get
    End Property
#End Region

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Public Class Utility

    Public Shared ReadOnly LegacyGlobalSectionGuid As Guid = New Guid("13dbb0c8aa05101a9bb000aa002fc45a")
    Public Shared ReadOnly ManifestGuid As Guid = New Guid("9207f3e0a3b11019908b08002b2a56c2")
    ''' <summary>
    ''' The bytes are formatted as 32 hex digits and parsed as N-format text, so the Guid's N string
    ''' lists them in array order and GuidToRegBytes gives back this exact array.
    ''' </summary>
    Public Shared ReadOnly PublicFolderMDB As Guid = New Guid(BitConverter.ToString(New Byte() {&H78, &HB2, &HFA, &H70, &HAF, &HF7, &H11, &HCD, &H9B, &HC8, &H0, &HAA, &H0, &H2F, &HC4, &H5A}).Replace("-", ""))
    Public Shared ReadOnly PersonalStoreMDB As Guid = New Guid(BitConverter.ToString(New Byte() {&H4E, &H49, &H54, &H41, &HF9, &HBF, &HB8, &H1, &H0, &HAA, &H0, &H37, &HD9, &H6E, &H0, &H0}).Replace("-", ""))
    Public Shared ReadOnly PrimaryUserMDB As Guid = New Guid(BitConverter.ToString(New Byte() {&H54, &H94, &HA1, &HC0, &H29, &H7F, &H10, &H1B, &HA5, &H87, &H8, &H0, &H2B, &H2A, &H25, &H17}).Replace("-", ""))
    Public Shared ReadOnly DelegateMailboxMDB As Guid = New Guid(BitConverter.ToString(New Byte() {&H9E, &HB4, &H77, &H0, &H74, &HE4, &H11, &HCE, &H8C, &H5E, &H0, &HAA, &H0, &H42, &H54, &HE2}).Replace("-", ""))
    Public Shared ReadOnly AcctMgmt As Guid = New Guid("9375CFF0413111d3B88A00104B2A6676")
    Public Shared ReadOnly AcctMgmt_OutlookMail As Guid = New Guid("ED475418-B0D6-11D2-8C3B-00104B2A6676")
    Public Shared ReadOnly AcctMgmt_OutlookAddressBook As Guid = New Guid("ED475419-B0D6-11D2-8C3B-00104B2A6676")
    Public Shared ReadOnly AcctMgmt_OutlookStore As Guid = New Guid("ED475420-B0D6-11D2-8C3B-00104B2A6676")
    Public Shared ReadOnly AcctMgmt_OutlookMapiAccount As Guid = New Guid("ed475414-b0d6-11d2-8c3b-00104b2a6676")
    Public Shared ReadOnly OutlookProfileSection As Guid = New Guid("0a0d020000000000c000000000000046")

    ''' <summary>
    ''' Kept as braced text rather than as a Guid.
    ''' </summary>
    Public Shared ReadOnly PR_SERVICE_INSTALL_ID As String = "{6485D262-C2AC-11D1-AD3E-10A0C911C9C0}"
    ''' <summary>
    ''' Returns the 16 bytes in the order they appear in the N-format text. For "00112233-4455-…"
    ''' the result starts 00 11 22 33 44 55, whereas Guid.ToByteArray reverses the first three
    ''' groups (33 22 11 00 55 44).
    ''' </summary>
    Public Shared Function GuidToRegBytes(g As Guid) As Byte()
        Dim tmp As String = g.ToString("n")
        Dim ret(15) As Byte
        Dim x As Integer = 0
        Do While x <= 30
            ' x only takes even values 0 to 30, so x / 2 is a whole Double (0 to 15) and converts
            ' exactly to the index.
            ret((x / 2)) = Byte.Parse(tmp(x) & tmp(x + 1), System.Globalization.NumberStyles.HexNumber)
            x += 2
        Loop
        Return ret
    End Function
    ''' <summary>
    ''' A single code is returned per test, not a combination of flags.
    ''' </summary>
    <Flags()>
    Public Enum ProfileTestResults As Integer
        Success = 0
        FailOpenSubkey = 1
        FailWriteValue = 2
        FailDeleteValue = 3
        FailCreateKey = 4
        FailDeleteKey = 5
        NoSubkeysExist = 6
    End Enum
    ''' <summary>
    ''' Probes write access step by step and stops at the first failure. On failure it sets x to an
    ''' exception that explains the step and wraps the cause, and returns the matching code; on
    ''' Success, x is not touched.
    ''' </summary>
    Public Shared Function TestProfileAccess(profile As Profile, ByRef x As Exception) As ProfileTestResults
        ' The snapshot is taken before the test key is created, so the per-subkey loop below never
        ' visits that test key.
        Dim existingSubkeys As New List(Of String)(profile.ProfileKey.GetSubKeyNames)
        'Does the test key already exist?
        If existingSubkeys.Contains("--ELLERIX TEST KEY--") Then
            'Try to remove it
            Try
                ' A test key left behind by an earlier run is removed first so that CreateSubKey
                ' starts from a clean state.
                profile.ProfileKey.DeleteSubKeyTree("--ELLERIX TEST KEY--")
            Catch ex As Exception
                x = ex
                x = New Exception("Failed to remove the left over test key created in the root of the profile.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
                Return ProfileTestResults.FailDeleteKey
            End Try
        End If
        'Can we write a key?
        Dim k As Microsoft.Win32.RegistryKey
        Try
            ' ReadWriteSubTree makes the create itself show whether writing under the profile root
            ' is allowed.
            k = profile.ProfileKey.CreateSubKey("--ELLERIX TEST KEY--", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            x = New Exception("Failed to create a new test key in the root of the profile.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
            Return ProfileTestResults.FailCreateKey
        End Try
        ' The handle is closed before the tree is deleted; only the create and delete outcomes
        ' matter.
        k.Close()
        'Delete the new key again
        Try
            profile.ProfileKey.DeleteSubKeyTree("--ELLERIX TEST KEY--")
        Catch ex As Exception
            x = ex
            x = New Exception("Failed to remove the test key created in the root of the profile.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
            Return ProfileTestResults.FailDeleteKey
        End Try

        ' Reached only after the root create and delete tests have passed, so an empty profile
        ' still proves the root is writable.
        If existingSubkeys.Count <> 0 Then
            For Each sk As String In existingSubkeys
                Try
                    ' OpenSubKey returns Nothing for a missing name. s.GetValueNames would then
                    ' throw, and the outer Catch reports that as FailOpenSubkey, as it does a
                    ' denied writable open.
                    Using s As Microsoft.Win32.RegistryKey = profile.ProfileKey.OpenSubKey(sk, True)
                        'Check this profile subkey for a test value and if found, remove it
                        Dim existingValues As New List(Of String)(s.GetValueNames)
                        If existingValues.Contains("--Ellerix Test--") Then
                            Try
                                ' With False, a value that is already gone does not raise an
                                ' error.
                                s.DeleteValue("--Ellerix Test--", False)
                            Catch ex As Exception
                                x = New Exception("Failed to remove left over the test value created in the '" & sk & "' subkey of the profile.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
                                Return ProfileTestResults.FailDeleteValue
                            End Try
                        End If
                        'Write a test value and then remove it
                        Try
                            ' Each direct subkey gets a write and then a delete, so one read-only
                            ' subkey stops the whole test.
                            s.SetValue("--Ellerix Test--", "Null", Microsoft.Win32.RegistryValueKind.String)
                        Catch ex As Exception
                            x = New Exception("Failed to write a test value to the '" & sk & "' subkey of the profile.   This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
                            Return ProfileTestResults.FailWriteValue
                        End Try
                        Try
                            ' Returning from inside Using still disposes s.
                            s.DeleteValue("--Ellerix Test--", False)
                        Catch ex As Exception
                            x = New Exception("Failed to remove the test value created in the '" & sk & "' subkey of the profile.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
                            Return ProfileTestResults.FailDeleteValue
                        End Try
                    End Using
                Catch ex As Exception
                    ' Also catches any failure inside the block that an inner Try did not handle.
                    x = New Exception("Failed to open the subkey '" & sk & "' with read/write access.  This may indicate Group Policy or other security software interference.  This profile cannot be updated.", ex)
                    Return ProfileTestResults.FailOpenSubkey
                End Try

            Next
        Else
            ' Fails a profile whose key has no subkeys at all.
            x = New Exception("No subkeys were found in the profile named '" & profile.Name & "'.  This may indicate Group Policy or other security software interference, or it may be a invalid profile entry.  This profile cannot be updated.")
            Return ProfileTestResults.NoSubkeysExist
        End If

        Return ProfileTestResults.Success
    End Function
    ''' <summary>
    ''' Maps exact four-part versions to labels; it is filled once and reused by every later call.
    ''' </summary>
    Private Shared _spru As New Dictionary(Of Version, String)
    Public Shared Function GetOutlookSPandRU() As String
        ' Item2 of the tuple holds the executable's version, or Nothing when none is known.
        Dim o As Version = AutoDiscoverUtils.OutlookExe.Item2
        'https://technet.microsoft.com/en-us/library/dn631828(v=ws.11).aspx
        If _spru.Count = 0 Then
            ' Filled only when empty. Dictionary.Add throws on a repeated key, so every version
            ' listed below must be unique.
            _spru.Add(New Version("16.0.6228.1038"), "RTM: November 15 2015 - first Insider Build.")
            _spru.Add(New Version("16.0.4229.1024"), "RTM. Released September 22 2015")
            _spru.Add(New Version("16.0.4266.1003"), "Volume license version is ")
            _spru.Add(New Version("16.0.4229.1009"), "Public Preview (July 28 2015)")

            _spru.Add(New Version("15.0.4737.1000"), "SP1: Updated by KB3054940 in July 2015")
            _spru.Add(New Version("15.0.4727.1000"), "SP1: Updated by KB3054855, released in June 2015")
            _spru.Add(New Version("15.0.4719.1001"), "SP1: KB3039799 May 2015")
            _spru.Add(New Version("15.0.4711.1000"), "SP1: Updated by KB2965270 April 2015")
            _spru.Add(New Version("15.0.4701.1000"), "SP1: Updated by KB2956170 March 2015")
            _spru.Add(New Version("15.0.4693.1000"), "SP1: Updated by KB2956087 February 2015")
            _spru.Add(New Version("15.0.4675.1003"), "SP1: Updated by KB2910923 December 2014")
            _spru.Add(New Version("15.0.4667.1000"), "SP1: Updated by KB2899544 November 2014")
            _spru.Add(New Version("15.0.4659.1000"), "SP1: Updated by KB2889951 October 2014")
            _spru.Add(New Version("15.0.4649.1000"), "SP1: Updated by KB2889873 September 2014")
            _spru.Add(New Version("15.0.4641.1001"), "SP1: Updated by KB2889859 August 2014")
            _spru.Add(New Version("15.0.4631.1000"), "SP1: Updated by KB2882991 July 2014")
            _spru.Add(New Version("15.0.4623.1000"), "SP1: KB2881040 June 2014")
            _spru.Add(New Version("15.0.4615.1000"), "SP1: Updated by KB2880961 May 2014")
            _spru.Add(New Version("15.0.4605.1000"), "SP1: Updated by KB2878323 April 2014")
            _spru.Add(New Version("15.0.4569.1503"), "SP1: KB2863911 March 2014")
            _spru.Add(New Version("15.0.4569.1506"), "SP1 update, released in February 2014. More information: KB2817430")
            _spru.Add(New Version("15.0.4551.1511"), "RTM: KB2850061 January 2014")
            _spru.Add(New Version("15.0.4551.1004"), "RTM: KB2825677 October 2013")
            _spru.Add(New Version("15.0.4535.1000"), "RTM: KB2817503 August 2013")
            _spru.Add(New Version("15.0.4517.1001"), "RTM: KB2768340 June 2013")
            _spru.Add(New Version("15.0.4481.1508"), "RTM: KB2768352 April 2013")
            _spru.Add(New Version("15.0.4481.1000"), "RTM: KB2752039 February 2013")
            _spru.Add(New Version("15.0.4420.1000"), "RTM")
            _spru.Add(New Version("15.0.4128.1014"), "Public Beta")

            _spru.Add(New Version("14.0.7153.5000"), "SP2: KB3054976 July 2015")
            _spru.Add(New Version("14.0.7151.5000"), "SP2: KB3054881 June 2015")
            _spru.Add(New Version("14.0.7149.5000"), "SP2: KB3015585 May 2015")
            _spru.Add(New Version("14.0.7147.5001"), "SP2: KB2965295 April 2015")
            _spru.Add(New Version("14.0.7143.5000"), "SP2: KB2956203 March 2015")
            _spru.Add(New Version("14.0.7140.5001"), "SP2: KB2878264 January 2015")
            _spru.Add(New Version("14.0.7137.5000"), "SP2: KB2899529 November 2014")
            _spru.Add(New Version("14.0.7134.5000"), "SP2: KB2889900 October 2014")
            _spru.Add(New Version("14.0.7130.5000"), "SP2: KB2889833 September 2014")
            _spru.Add(New Version("14.0.7127.5000"), "SP2: KB2883007 July 2014")
            _spru.Add(New Version("14.0.7124.5000"), "SP2: KB2881055 June 2014")
            _spru.Add(New Version("14.0.7119.5000"), "SP2: KB2878254 April 2014")
            _spru.Add(New Version("14.0.7116.5000"), "SP2: KB2863918 February 2014")
            _spru.Add(New Version("14.0.7113.5000"), "SP2: KB2849973 December 2013")
            _spru.Add(New Version("14.0.7109.5000"), "SP2: KB2825825 October 2013")
            _spru.Add(New Version("14.0.7105.5000"), "SP2: KB2794707 September 2013")
            _spru.Add(New Version("14.0.7015.1000"), "SP2, released July 2013 KB2687455")
            _spru.Add(New Version("14.0.7012.1000"), "Service Pack 2")
            _spru.Add(New Version("14.0.7101.5000"), "SP1: KB2817371 June 11 2013")
            _spru.Add(New Version("14.0.6136.5000"), "SP1: KB2791026 April 2013")
            _spru.Add(New Version("14.0.6133.5000"), "SP1: KB2760764 February 2013")
            _spru.Add(New Version("14.0.6131.5000"), "SP1: KB2553391 December 2012")
            _spru.Add(New Version("14.0.6129.5000"), "SP1: KB2687608 October 2012")
            _spru.Add(New Version("14.0.6126.5003"), "SP1: KB2687623 November 2012")
            _spru.Add(New Version("14.0.6126.5000"), "SP1: KB2687351 August 2012")
            _spru.Add(New Version("14.0.6123.5000"), "SP1: KB2598374 June 2012")
            _spru.Add(New Version("14.0.6120.5000"), "SP1: KB2598318 April 2012")
            _spru.Add(New Version("14.0.6117.5000"), "SP1: KB2597137 February 2012")
            _spru.Add(New Version("14.0.6114.5000"), "SP1: KB2597061 December 2011")
            _spru.Add(New Version("14.0.6112.5000"), "SP1: KB2596485October 2011")
            _spru.Add(New Version("14.0.6109.5004"), "SP1: KB2584053August 2011")
            _spru.Add(New Version("14.0.6106.5000"), "SP1: KB2544027July 2011")
            _spru.Add(New Version("14.0.6029.1000"), "SP1 released June 2011KB2460049")
            _spru.Add(New Version("14.0.5138.5000"), "RTM: KB2516474April 2011")
            _spru.Add(New Version("14.0.5136.5000"), "RTM: KB2475877February 2011")
            _spru.Add(New Version("14.0.5130.5000"), "RTM: KB2459115December 2010")
            _spru.Add(New Version("14.0.5128.5000"), "RTM: KB2405793October 2010")
            _spru.Add(New Version("14.0.5123.5000"), "RTM: KB2281463August 2010")
            _spru.Add(New Version("14.0.4760.1000"), "Released to Manufacturing April 16 2010")

            _spru.Add(New Version("12.0.6767.5000"), "SP3: KB3127890  April 2017")
            _spru.Add(New Version("12.0.6691.5000"), "SP3: KB2863811 April 2014")
            _spru.Add(New Version("12.0.6680.5000"), "SP3: KB2768023 August 2013")
            _spru.Add(New Version("12.0.6673.5000"), "SP3: KB2799874 April 2013")
            _spru.Add(New Version("12.0.6668.5000"), "SP3: KB2687540 October 2012")
            _spru.Add(New Version("12.0.6665.5003"), "SP3: KB2687404 November 2012")
            _spru.Add(New Version("12.0.6664.5000"), "SP3: KB2687336 August 2012")
            _spru.Add(New Version("12.0.6662.5000"), "SP3: KB2687262 June 2012")
            _spru.Add(New Version("12.0.6661.5003"), "SP3: KB2598135 April 2012")
            _spru.Add(New Version("12.0.6658.5002"), "SP3: KB2597964 March 2012")
            _spru.Add(New Version("12.0.6656.5000"), "SP3: KB2596993 December 2011")
            _spru.Add(New Version("12.0.6607.1000"), "SP3 - released October 2011KB2526086")
            _spru.Add(New Version("12.0.6565.5000"), "SP2: KB2553028 August 2011")
            _spru.Add(New Version("12.0.6562.5003"), "SP2: KB2583910 September 2011")
            _spru.Add(New Version("12.0.6562.5000"), "SP2: KB2544404 June 2011")
            _spru.Add(New Version("12.0.6557.5000"), "SP2: KB2512788 April 2011")
            _spru.Add(New Version("12.0.6554.5000"), "SP2: KB2475891 February 2011")
            _spru.Add(New Version("12.0.6550.5003"), "SP2: KB2412171 January 2011")
            _spru.Add(New Version("12.0.6550.5001"), "SP2: SP2: KB2458611 December 2010")
            _spru.Add(New Version("12.0.6548.5000"), "SP2: KB2412273 October 2010")
            _spru.Add(New Version("12.0.6545.5000"), "SP2: KB2276479 August 2010")
            _spru.Add(New Version("12.0.6539.5000"), "SP2: KB983316 June 2010")
            _spru.Add(New Version("12.0.6535.5000"), "SP2: KB981735 April  2010")
            _spru.Add(New Version("12.0.6529.5000"), "SP2: KB978401 February 2010")
            _spru.Add(New Version("12.0.6524.5000"), "SP2: KB977032 December 2009")
            _spru.Add(New Version("12.0.6520.5000"), "SP2: KB974994 October 2009")
            _spru.Add(New Version("12.0.6514.5000"), "SP2: KB973404 August 2009")
            _spru.Add(New Version("12.0.6510.5000"), "SP2: June 30 2009 hotfix – see KB 970944")
            _spru.Add(New Version("12.0.6504.5000"), "Service pack 2, released April 2009 KB968858")
            _spru.Add(New Version("12.0.6423.1000"), "SP2, released April 2009KB953195")
            _spru.Add(New Version("12.0.6341.5000"), "SP1: February 24, 2009 pre-SP2 Cumulative Update")
            _spru.Add(New Version("12.0.6335.5000"), "SP1: KB959642 December 2008")
            _spru.Add(New Version("12.0.6331.5000"), "SP1: KB957692 October 2008")
            _spru.Add(New Version("12.0.6316.5000"), "SP1: iCalendar and IMAP update released May 29, 2008. Also adds yearly recurrences to Recurring appointment dialog. See KB 950219")
            _spru.Add(New Version("12.0.6308.5000"), "SP1: KB950485 March 2008")
            _spru.Add(New Version("12.0.6302.5000"), "SP1: KB948716 February 2008")
            _spru.Add(New Version("12.0.6300.5000"), "SP1: KB941275 January 2008")
            _spru.Add(New Version("12.0.6212.1000"), "SP1 - December 2008KB936982")
            _spru.Add(New Version("12.0.6014.5000"), "RTM: April 13, 2007 Update to fix calendar and performance issues. See KB 933493")
            _spru.Add(New Version("12.0.4518.1014"), "RTM. Released November 2006")

            _spru.Add(New Version("11.0.8326.0"), "SP3: December 2010 KB2449798")
            _spru.Add(New Version("11.0.8325.0"), "SP3: KB980373July 2010")
            _spru.Add(New Version("11.0.8323.0"), "SP3: KB980998February 2010")
            _spru.Add(New Version("11.0.8313.0"), "SP3: KB975123September 2009")
            _spru.Add(New Version("11.0.8312.0"), "SP3: KB971366June 2009")
            _spru.Add(New Version("11.0.8309.0"), "SP3: KB968689April 2009")
            _spru.Add(New Version("11.0.8241.0"), "SP3: KB959628December 2008")
            _spru.Add(New Version("11.0.8234.0"), "SP3: KB957142October 2008")
            _spru.Add(New Version("11.0.8233.0"), "SP3: KB956310August 2008")
            _spru.Add(New Version("11.0.8217.8202"), "SP3: Update released July 8, 2008 KB 953432")
            _spru.Add(New Version("11.0.8206.8202"), "Outlook 2003 SP3")
            _spru.Add(New Version("11.0.8173.0"), "SP2: KB923618SP3- September 2007")
            _spru.Add(New Version("11.0.7969.0"), "SP2: KB887616SP2 - September 2005")
            _spru.Add(New Version("11.0.6568.0"), "Service pack 2")
            _spru.Add(New Version("11.0.6359.6360"), "Outlook 2003 SP1, released August 2003. The Internet header reports 'X-Mailer: Microsoft Office Outlook, Build 11.0.6353'")
            _spru.Add(New Version("11.0.6353.0"), "KB842532 SP1 - July 2004")
            _spru.Add(New Version("11.0.5608.5606"), "Initial release Oct. 2003. RTM build.")
            _spru.Add(New Version("11.0.5608.5703"), "Outlook 2003 with critical update released on 11.4.2003. See KB828041.")
            _spru.Add(New Version("11.0.5510.0"), "RTM")
        End If
        If o IsNot Nothing Then
            ' Version equality compares all four parts, so an unlisted build such as
            ' 14.0.7015.1001 falls through to its own version text.
            If _spru.ContainsKey(o) Then
                Return _spru.Item(o)
            Else
                Return o.ToString
            End If
        Else
            ' Callers get an empty string, not Nothing, when no version is known.
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Copies srcKey with its values under dstParent, then recurses into each source subkey.
    ''' NewName renames only the top copy; deeper keys keep their source names. The returned top key
    ''' is open and must be closed by the caller.
    ''' </summary>
    Shared Function CopySubTree(ByRef srcKey As Microsoft.Win32.RegistryKey, ByRef dstParent As Microsoft.Win32.RegistryKey, Optional NewName As String = "") As Microsoft.Win32.RegistryKey
        Dim NewParentKey As Microsoft.Win32.RegistryKey = CopyKey(srcKey, dstParent, NewName)
        For Each keyname In srcKey.GetSubKeyNames
            ' Subkeys are opened read-only, since they are only read from.
            Using sk As Microsoft.Win32.RegistryKey = srcKey.OpenSubKey(keyname)
                ' Each nested copy is closed at once; only the top key's handle leaves this
                ' method.
                CopySubTree(sk, NewParentKey).Close()
            End Using
        Next
        Return NewParentKey
    End Function
    ''' <summary>
    ''' Creates one writable child under dstParent and copies srcKey's values, but not its subkeys.
    ''' It throws DuplicateNameException, before anything is written, if a child with that name
    ''' already exists.
    ''' </summary>
    Shared Function CopyKey(ByRef srcKey As Microsoft.Win32.RegistryKey, ByRef dstParent As Microsoft.Win32.RegistryKey, Optional NewName As String = "") As Microsoft.Win32.RegistryKey
        ' Takes the last path segment: "HKEY_CURRENT_USER\Software\A\B" matches "\B" and becomes
        ' "B". A name with no backslash gives an empty match, and Substring(1) then throws.
        Dim KeyName As String = Text.RegularExpressions.Regex.Match(srcKey.Name, "\\[^\\]+$").Value.Substring(1)
        Dim dstKey As Microsoft.Win32.RegistryKey
        If String.IsNullOrEmpty(NewName) Then
            For Each sk In dstParent.GetSubKeyNames
                ' The comparison ignores case to match how registry key names are compared.
                If sk.Equals(KeyName, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Data.DuplicateNameException("A key with the same name already exists in the destinaion")
                End If
            Next
            dstKey = dstParent.CreateSubKey(KeyName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Else
            For Each sk In dstParent.GetSubKeyNames
                If sk.Equals(NewName, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Data.DuplicateNameException("A key with the same name as NewName already exists in the destinaion")
                End If
            Next
            dstKey = dstParent.CreateSubKey(NewName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        End If
        For Each vName In srcKey.GetValueNames
            ' DoNotExpandEnvironmentNames together with the source value kind keeps expandable
            ' strings as their unexpanded %VAR% text. The default value appears under the name ""
            ' and is copied too.
            dstKey.SetValue(vName, srcKey.GetValue(vName, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), srcKey.GetValueKind(vName))
        Next
        ' Returned open with write access; the caller owns the handle.
        Return dstKey
    End Function
End Class
End Namespace

''' <summary>
''' Program-wide access point to the registry profiles.
''' </summary>
Public Module RegProfs
    ''' <summary>
    ''' Created once when the module is first used, so every caller shares the same collection.
    ''' </summary>
    Private _regProfiles As New RegistryProfile.Profiles
    Public ReadOnly Property RegistryProfiles As RegistryProfile.Profiles
        Get
            Return _regProfiles
        End Get
    End Property
    Public Function GetRegistryProfile(name As String) As RegistryProfile.Profile
        ' Relies on the String-to-Profile CType conversion, so that conversion's handling of
        ' unknown names applies here.
        Return CType(name, RegistryProfile.Profile)
    End Function
    Public ReadOnly Property DefaultRegistryProfile As RegistryProfile.Profile
        Get
            ' Delegates to the shared collection, so it reflects whatever that instance reports at
            ' the time of the call.
            Return _regProfiles.DefaultProfile
        End Get
    End Property
End Module
End Namespace
