' Represents one segment of a folder path: either a plain display name or a well-known folder
' token written as "{Token}" or "{Token:Display}". The shared constructor builds case-insensitive
' sets of accepted token names, plus a string of first characters. The string constructor uses
' these to decide whether text is a token. Equals and GetHashCode compare token names for
' well-known tokens and display names otherwise, so a plain name can equal a token of the same
' name. ToString renders the segment in one of the TokenStyle forms and can escape a delimiter
' inside the display name with a backtick.
Imports System.Text.RegularExpressions
Imports Mapi.NET.Store
''' <summary>
''' Class for referring to a well known folder.
''' </summary>
Public Class FolderPathToken : Implements ICloneable


    'Static ctor.
    Shared Sub New()
        Dim chrs = New HashSet(Of Char)()
        _knownTokenNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _knownRootTokenNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        'Add tokens for 'all root  type (unioning a hardcoded root paths and flagged as skeleta well known folder).
        Dim val As String
        ' Each hardcoded name goes into both sets, so parsing "{StoreRoot}" gives a token that is
        ' both well-known and root-level.
        For Each val In {"StoreRoot", "VisibleRoot", "NonVisibleRoot", "IPMSubtree", "Non_IPMSubtree", "NonIPMSubtree", "PublicFolderRoot", "PublicFoldersRoot", "PublicFolders"}


            _knownTokenNames.Add(val)
            _knownRootTokenNames.Add(val)

        Next

        'Then get those defined in the WellKnownFolderTypes enum.
        Dim wkft As WellKnownFolderTypes
        ' Enum names only join the known set, not the root set, so a string parsed as "{Name}"
        ' from the enum is never marked root-level.
        For Each wkft In [Enum].GetValues(GetType(WellKnownFolderTypes))

            'we want to avoid the 0 value.
            If wkft = WellKnownFolderTypes.Unknown Then Continue For

            ' Only enum member names contribute first characters here; the hardcoded root names
            ' above do not.
            chrs.Add(CChar(wkft.ToString()(0)))

            _knownTokenNames.Add($"{wkft.ToString}")

        Next

        ' Duplicates collapse in the hash set: enum names Inbox and Drafts would give "ID" or
        ' "DI", order being unspecified. The result goes into a regex character class.
        _wellKnownNamesFirstChars = String.Join("", chrs)

    End Sub

    ''' <summary>
    ''' Lowercasing the token name or display name keeps the hash in step with the case-insensitive
    ''' Equals; a Nothing display name hashes as "".
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If IsWellKnown Then
            Return TokenName.ToLower.GetHashCode()
        Else
            Return If(DisplayName, "").ToLower.GetHashCode()
        End If

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is FolderPathToken Then
            Dim pathToTest = DirectCast(obj, FolderPathToken)
            ' A well-known token and a plain name are compared token name against display name, so
            ' a plain "inbox" equals the well-known Inbox token.
            If pathToTest.IsWellKnown Then
                If IsWellKnown Then
                    Equals = Me.TokenName.Equals(pathToTest.TokenName, StringComparison.OrdinalIgnoreCase)
                Else
                    ' A plain name equals a well-known token when it matches that token's name.
                    Equals = String.Equals(Me.DisplayName, pathToTest.TokenName, StringComparison.OrdinalIgnoreCase)
                End If

            ElseIf IsWellKnown Then
                Equals = String.Equals(Me.TokenName, pathToTest.DisplayName, StringComparison.OrdinalIgnoreCase)
            Else
                Equals = String.Equals(Me.DisplayName, pathToTest.DisplayName, StringComparison.OrdinalIgnoreCase)
            End If
        Else

            Equals = False
        End If
    End Function

    Public Shared Operator =(ByVal a As FolderPathToken, ByVal b As FolderPathToken) As Boolean
        ' A Nothing on the left is equal only to another Nothing; a Nothing on the right reaches
        ' Equals, where the TypeOf test fails and gives False.
        If a Is Nothing Then Return b Is Nothing
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(ByVal a As FolderPathToken, ByVal b As FolderPathToken) As Boolean
        If a Is Nothing Then Return b IsNot Nothing
        Return Not a.Equals(b)
    End Operator


    Private Shared _knownTokenNames As HashSet(Of String)
    Private Shared _knownRootTokenNames As HashSet(Of String)
    Private Shared _wellKnownNamesFirstChars As String

    Private _displayName As String
    Private _tokenName As String
    Private _isRootLevel As Boolean
    Private _isWellKnown As Boolean


#Region "Ctors"
    ''' <summary>
    ''' Leaves every field unset; Clone relies on this before copying the fields.
    ''' </summary>
    Public Sub New()
        'Empty.
    End Sub

    Public Sub New(value As String)


        ' Text without a leading "{", or escaped as "{{", is kept literally as the display name. A
        ' Nothing value throws at StartsWith.
        If Not value.StartsWith("{") OrElse value.StartsWith("{{") Then

            _displayName = value
            Exit Sub
        End If

        ' Cheap prefilter: the character after "{" must be the first letter of some enum name, or
        ' the text is taken literally.
        If Not Regex.IsMatch(value, $"{{[{_wellKnownNamesFirstChars}]") Then
            _displayName = value
            Exit Sub
        End If

        ' Anchored at the start: for "{Inbox:Mail}", tkn is "Inbox" and disp is "Mail". For
        ' "{Inbox}", disp does not match and its Value is "".
        Dim m As Match = Regex.Match(value, "(?<=^{)(?<tkn>[a-zA-Z_]+)(?::(?<disp>.*(?=}$))|}$)")

        ' An unknown token name such as "{Foo}" keeps the whole text, braces included, as a plain
        ' display name.
        If m.Success AndAlso _knownTokenNames.Contains(m.Groups("tkn").Value) Then
            _tokenName = m.Groups("tkn").Value
            _displayName = m.Groups("disp").Value
            _isWellKnown = True
            If _knownRootTokenNames.Contains(_tokenName) Then _isRootLevel = True

        Else
            _displayName = value

        End If

    End Sub

    Public Sub New(token As WellKnownFolderTypes)
        If token = WellKnownFolderTypes.Unknown Then Throw New ArgumentException("Cannot create an instance using the WellKnownFolderTypes.Unknown token withatout providing a display name.", "token")
        _displayName = ""
        _isWellKnown = True
        ' Root-level is decided by comparing underlying values of WellKnownRootFolderTypes members
        ' against the token.
        _isRootLevel = MiscExtensions.GetEnumValues(Of WellKnownRootFolderTypes)().Any(Function(__) CType(__, WellKnownFolderTypes) = token)
        _tokenName = token.ToString

    End Sub

    Public Sub New(token As WellKnownFolderTypes, displayName As String)
        If token = WellKnownFolderTypes.Unknown AndAlso String.IsNullOrEmpty(displayName) Then Throw New ArgumentException("Cannot create an instance using the WellKnownFolderTypes.Unknown token with an empty display name.", "token")
        _displayName = displayName
        _isRootLevel = MiscExtensions.GetEnumValues(Of WellKnownRootFolderTypes)().Any(Function(__) CType(__, WellKnownFolderTypes) = token)
        ' Unknown with a display name yields a plain, non-well-known segment whose token name
        ' stays Nothing.
        If token <> WellKnownFolderTypes.Unknown Then
            _tokenName = token.ToString
            _isWellKnown = True
        End If

    End Sub

#End Region

    Public Enum TokenStyle
        ''' <summary>
        ''' Only display name, Root are discarded.
        ''' </summary>
        DisplayNameOnly

        ''' <summary>
        ''' Only display name only if not root level, otherwise empty.
        ''' </summary>
        DisplayNameOnlyRootEmpty

        ''' <summary>
        ''' Properly tokenized well known folder otherwise display name.
        ''' </summary>
        TokenOnly

        ''' <summary>
        ''' Proper tokens in the form {token:name} otherwsise the display name.
        ''' </summary>
        TokenAndDisplayName
        ' Names the engine uses: the relative display-name path (as FullPath's default) and the plain names.
        SafeDisplayName = DisplayNameOnlyRootEmpty
        ''' <summary>
        ''' These aliases share values with existing members, so ToString's Select Case handles them
        ''' without extra cases.
        ''' </summary>
        NamesOnly = DisplayNameOnly
    End Enum

    ''' <summary>
    ''' Overloads to String using the preferred naming representation
    ''' </summary>
    ''' <returns>The printable representation of this instance</returns>
    Public Overrides Function ToString() As String
        ToString = ToString(TokenStyle.DisplayNameOnly, Nothing)
    End Function

    Public Overloads Function ToString(tokenization As TokenStyle, Optional DelimterToEscape As String = vbNullString) As String

        Dim disp = _displayName

        If Not String.IsNullOrEmpty(disp) AndAlso Not String.IsNullOrEmpty(DelimterToEscape) Then
            ' With delimiter "\", display "a\b" becomes "a`\b"; only the display name is escaped,
            ' never the token name.
            disp = Replace(disp, DelimterToEscape, "`" & DelimterToEscape)
        End If

        Select Case tokenization
            Case TokenStyle.DisplayNameOnly
                ToString = disp
            Case TokenStyle.DisplayNameOnlyRootEmpty
                ' Root-level segments render empty, so a path built from this style can omit its
                ' root.
                ToString = If(_isRootLevel, "", disp)
            Case TokenStyle.TokenOnly
                If String.IsNullOrEmpty(_tokenName) Then
                    ToString = disp
                Else
                    ' Inbox renders as "{Inbox}", discarding any display name.
                    ToString = $"{{{_tokenName}}}"
                End If

            Case TokenStyle.TokenAndDisplayName
                If String.IsNullOrEmpty(_tokenName) Then
                    ToString = disp
                Else
                    ' An empty display name gives "{Inbox:}", which the string constructor reads
                    ' back as token Inbox with an empty display name.
                    ToString = $"{{{_tokenName}:{disp}}}"
                End If
        End Select

    End Function

    Public Shared Widening Operator CType(var As String) As FolderPathToken
        ' Any string assigned where a token is expected goes through the parsing constructor, with
        ' its brace rules.
        Return New FolderPathToken(var)
    End Operator

    Public Function Clone() As FolderPathToken
        ' Copies all four instance fields; the shared name sets are common to all instances and
        ' need no copying.
        Clone = New FolderPathToken
        Clone._displayName = _displayName
        Clone._isRootLevel = _isRootLevel
        Clone._isWellKnown = _isWellKnown
        Clone._tokenName = _tokenName
    End Function

    Private Function Clone1() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' A token built from a well-known enum value is never empty, even with an empty
            ' display name.
            Return String.IsNullOrEmpty(_displayName) AndAlso String.IsNullOrEmpty(_tokenName) AndAlso Not _isRootLevel AndAlso Not _isWellKnown
        End Get
    End Property

    Public Property DisplayName As String
        Get
            Return _displayName
        End Get

        Set(value As String)
            ' Changing the display name leaves the token name and flags alone, so equality between
            ' two well-known tokens is unaffected.
            _displayName = value
        End Set
    End Property

    Public ReadOnly Property TokenName() As String
        Get
            Return _tokenName
        End Get
    End Property

    Public ReadOnly Property IsWellKnown As Boolean
        Get
            Return _isWellKnown
        End Get

    End Property

    Public ReadOnly Property IsRootLevel As Boolean
        Get
            Return _isRootLevel
        End Get

    End Property


End Class
