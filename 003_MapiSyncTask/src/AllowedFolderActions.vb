''' <summary>
''' Describes which create, delete and modify actions a folder sync may take on each side, whether
''' an item deleted on one side is restored from the other, and which side wins property conflicts.
''' The settings travel in three forms: the fields, set directly or through the preset properties; a
''' space-separated token string, read by the String conversion and written by ToString; and a
''' 32-bit mask, written by ToBitMask and read by SetFromBitMask. Both readers treat ATD with RSFT
''' and ASD with RTFS as exclusive: the string form throws, and the mask form ignores the restore
''' bit.
''' </summary>
Public Class AllowedFolderActions
    ''' <summary>
    ''' Values are 0, 1 and 2 in declaration order. ToBitMask stores them in bits 30 and 31, and
    ''' LastModified is what a new instance holds.
    ''' </summary>
    Public Enum EnvironmentPreference
        LastModified
        Source
        Target
    End Enum

    Public AllowSourceCreate As Boolean
    Public AllowTargetCreate As Boolean

    Public AllowSourceDelete As Boolean
    Public AllowTargetDelete As Boolean

    Public AllowSourceModify As Boolean
    Public AllowTargetModify As Boolean

    Public RestoreSourceFromTargetIfDeleted As Boolean
    Public RestoreTargetFromSourceIfDeleted As Boolean

    Public PropertyPreference As EnvironmentPreference

    Public Shared Widening Operator CType(var As UInt32) As AllowedFolderActions
        Return FromBitMask(var)
    End Operator

    Public Shared Narrowing Operator CType(var As AllowedFolderActions) As UInt32
        Return var.ToBitMask
    End Operator

    Public Shared Widening Operator CType(var As String) As AllowedFolderActions
        ' Null, empty or whitespace input gives a default instance: no rights, no restores and the
        ' LastModified preference.
        If String.IsNullOrWhiteSpace(var) Then
            Return New AllowedFolderActions
        End If
        Dim RetVal As New AllowedFolderActions
        ' Tokens match case-insensitively, and only as whole words bounded by a non-word character
        ' or an end of the string. So "asc, atd" sets two flags, while "ASCX" or "ASC_ATD" sets
        ' none, and unknown words are skipped.
        Dim RX As New Text.RegularExpressions.Regex("(?<=^|\W)(?:ASC|ASD|ASM|ATC|ATD|ATM|RSFT|RTFS|PPLM|PPS|PPT)(?=\W|$)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The first pass sets only the six allow flags and leaves restore and preference tokens to
        ' the second pass.
        For Each match In RX.Matches(var).OfType(Of Text.RegularExpressions.Match)
            Select Case match.Value.ToUpper
                Case "ASC" : RetVal.AllowSourceCreate = True
                Case "ASD" : RetVal.AllowSourceDelete = True
                Case "ASM" : RetVal.AllowSourceModify = True
                Case "ATC" : RetVal.AllowTargetCreate = True
                Case "ATD" : RetVal.AllowTargetDelete = True
                Case "ATM" : RetVal.AllowTargetModify = True
            End Select
        Next
        ' This is a second pass so the restore checks see every delete flag, whatever the token
        ' order: "RSFT ATD" fails just like "ATD RSFT". When several PP codes appear, the last one
        ' wins.
        For Each match In RX.Matches(var).OfType(Of Text.RegularExpressions.Match)
            Select Case match.Value.ToUpper
                Case "RSFT"
                    ' Example: "ATD RSFT" throws here, but "ASD RSFT" passes, because RSFT only
                    ' clashes with ATD.
                    If RetVal.AllowTargetDelete Then Throw New FormatException("The folder sync rights string has ambiguous settings.  Cannot have both ATD and RSFT at the same time.")
                    RetVal.RestoreSourceFromTargetIfDeleted = True
                Case "RTFS"
                    If RetVal.AllowSourceDelete Then Throw New FormatException("The folder sync rights string has ambiguous settings.  Cannot have both ASD and RTFS at the same time.")
                    RetVal.RestoreTargetFromSourceIfDeleted = True
                Case "PPLM" : RetVal.PropertyPreference = EnvironmentPreference.LastModified
                Case "PPS" : RetVal.PropertyPreference = EnvironmentPreference.Source
                Case "PPT" : RetVal.PropertyPreference = EnvironmentPreference.Target
            End Select
        Next
        Return RetVal
    End Operator

    Public Overrides Function ToString() As String
        Dim RetVal As New System.Text.StringBuilder
        If AllowSourceCreate Then RetVal.Append("ASC ")
        If AllowSourceDelete Then RetVal.Append("ASD ")
        If AllowSourceModify Then RetVal.Append("ASM ")
        If AllowTargetCreate Then RetVal.Append("ATC ")
        If AllowTargetDelete Then RetVal.Append("ATD ")
        If AllowTargetModify Then RetVal.Append("ATM ")

        If RestoreSourceFromTargetIfDeleted Then RetVal.Append("RSFT ")
        If RestoreTargetFromSourceIfDeleted Then RetVal.Append("RTFS ")

        Select Case PropertyPreference
            Case EnvironmentPreference.LastModified : RetVal.Append("PPLM ")
            Case EnvironmentPreference.Source : RetVal.Append("PPS ")
            Case EnvironmentPreference.Target : RetVal.Append("PPT ")
        End Select

        ' Length is used as a Boolean, and the character removed is the space left after the last
        ' token. Because a named preference always adds a token, a default instance prints "PPLM".
        ' "NONE" appears only when no flag is set and the preference holds an unnamed value, such
        ' as 3 from a mask with both top bits set.
        If RetVal.Length Then
            RetVal.Length -= 1
        Else
            RetVal.Append("NONE")
        End If
        Return RetVal.ToString
    End Function

    ''' <summary>
    ''' Bits 0 to 7 carry the eight flags, bits 30 and 31 carry the preference, and the bits between
    ''' stay zero. Example: OneWayFromSource gives 2+8+32 = 42, plus 1&lt;&lt;30 = 1073741824, for a
    ''' total of 1073741866.
    ''' </summary>
    Public Function ToBitMask() As UInt32
        Dim RetVal As UInt32 = 0
        If AllowSourceCreate Then RetVal = RetVal Or 1UI
        If AllowTargetCreate Then RetVal = RetVal Or 2UI

        If AllowSourceDelete Then RetVal = RetVal Or 4UI
        If AllowTargetDelete Then RetVal = RetVal Or 8UI

        If AllowSourceModify Then RetVal = RetVal Or 16UI
        If AllowTargetModify Then RetVal = RetVal Or 32UI

        If RestoreSourceFromTargetIfDeleted Then RetVal = RetVal Or 64UI
        If RestoreTargetFromSourceIfDeleted Then RetVal = RetVal Or 128UI

        RetVal = RetVal Or (CUInt(PropertyPreference) << 30)

        Return RetVal
    End Function

    Public Sub SetFromBitMask(mask As UInt32)
        AllowSourceCreate = (mask And 1UI) = 1UI
        AllowTargetCreate = (mask And 2UI) = 2UI

        AllowSourceDelete = (mask And 4UI) = 4UI
        AllowTargetDelete = (mask And 8UI) = 8UI

        AllowSourceModify = (mask And 16UI) = 16UI
        AllowTargetModify = (mask And 32UI) = 32UI

        ' A restore bit is read only when the matching delete right is off. With the delete bit
        ' set, the field keeps its current value, so a fresh instance from FromBitMask leaves it
        ' False. Example: mask 72 (ATD 8 + RSFT 64) yields AllowTargetDelete alone.
        If Not AllowTargetDelete Then RestoreSourceFromTargetIfDeleted = (mask And 64UI) = 64UI
        If Not AllowSourceDelete Then RestoreTargetFromSourceIfDeleted = (mask And 128UI) = 128UI

        ' Both top bits are read, so the result can be 3, which is not a named member.
        PropertyPreference = CType((mask >> 30) And 3UI, EnvironmentPreference)

    End Sub

    Public Shared Function FromBitMask(mask As UInt32) As AllowedFolderActions
        Dim RetVal As New AllowedFolderActions
        RetVal.SetFromBitMask(mask)
        Return RetVal
    End Function

    ''' <summary>
    ''' Each preset builds a new instance on every get, so changing a returned object does not
    ''' affect later calls.
    ''' </summary>
    Public Shared ReadOnly Property FullSync As AllowedFolderActions
        Get
            ' 63 sets the six allow bits and leaves the preference at 0: both sides may create,
            ' delete and modify, and LastModified wins.
            Return AllowedFolderActions.FromBitMask(63UI)
        End Get
    End Property

    Public Shared ReadOnly Property FullSyncNoDeletes As AllowedFolderActions
        Get
            ' As a mask this is 1+2+16+32+64+128 = 243. Both restores can be on only because both
            ' deletes are off.
            Return New AllowedFolderActions With {
                .AllowSourceCreate = True, .AllowTargetCreate = True,
                .AllowSourceDelete = False, .AllowTargetDelete = False,
                .AllowSourceModify = True, .AllowTargetModify = True,
                .RestoreSourceFromTargetIfDeleted = True, .RestoreTargetFromSourceIfDeleted = True,
                .PropertyPreference = EnvironmentPreference.LastModified
            }
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromSource As AllowedFolderActions
        Get
            Return New AllowedFolderActions With {
                .AllowSourceCreate = False, .AllowTargetCreate = True,
                .AllowSourceDelete = False, .AllowTargetDelete = True,
                .AllowSourceModify = False, .AllowTargetModify = True,
                .RestoreSourceFromTargetIfDeleted = False, .RestoreTargetFromSourceIfDeleted = False,
                .PropertyPreference = EnvironmentPreference.Source
            }
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromTarget As AllowedFolderActions
        Get
            Return New AllowedFolderActions With {
                .AllowSourceCreate = True, .AllowTargetCreate = False,
                .AllowSourceDelete = True, .AllowTargetDelete = False,
                .AllowSourceModify = True, .AllowTargetModify = False,
                .RestoreSourceFromTargetIfDeleted = False, .RestoreTargetFromSourceIfDeleted = False,
                .PropertyPreference = EnvironmentPreference.Target
            }
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromSourceNoDeletes As AllowedFolderActions
        Get
            Return New AllowedFolderActions With {
                .AllowSourceCreate = False, .AllowTargetCreate = True,
                .AllowSourceDelete = False, .AllowTargetDelete = False,
                .AllowSourceModify = False, .AllowTargetModify = True,
                .RestoreSourceFromTargetIfDeleted = True, .RestoreTargetFromSourceIfDeleted = True,
                .PropertyPreference = EnvironmentPreference.Source
            }
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromTargetNoDeletes As AllowedFolderActions
        Get
            Return New AllowedFolderActions With {
                .AllowSourceCreate = True, .AllowTargetCreate = False,
                .AllowSourceDelete = False, .AllowTargetDelete = False,
                .AllowSourceModify = True, .AllowTargetModify = False,
                .RestoreSourceFromTargetIfDeleted = True, .RestoreTargetFromSourceIfDeleted = True,
                .PropertyPreference = EnvironmentPreference.Target
            }
        End Get
    End Property
End Class
