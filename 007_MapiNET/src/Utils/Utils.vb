' Wraps strings and GUIDs for unmanaged calls in holders that record whether a value was given at
' all. MarshalledString is built by implicit conversion, either from a String, which it encodes to
' bytes, or from a native pointer, whose text it reads into two cached strings. AsUnicode and
' AsAnsi return a non-empty cache first and otherwise decode the stored bytes. MarshalledGuid
' pairs a Guid with the same null flag.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Unmanaged.WIN32

Namespace Utils
Public Class MarshalledString
   Private _string As Byte()
   Public IsUnicode As Boolean
   Private _unicode As String
   Private _ansi As String
   ''' <summary>
   ''' Defaults to False, so a bare instance, as returned by Null or for Nothing or IntPtr.Zero,
   ''' reports IsNull.
   ''' </summary>
   Private _isNotNull As Boolean

   ReadOnly Property IsNull As Boolean
      Get
         Return Not _isNotNull
      End Get
   End Property

   Shared ReadOnly Property Null
      Get
         Return New MarshalledString
      End Get
   End Property

   Public Shared Widening Operator CType(s As String) As MarshalledString
      If s Is Nothing Then
         Return New MarshalledString
      ElseIf s.StartsWith("ÿþ") Then
         ' Text after the leading "ÿþ" is stored as UTF-16 bytes and flagged Unicode; for example
         ' "ÿþAB" becomes four bytes.
         Return New MarshalledString With {.IsUnicode = True, ._string = System.Text.Encoding.Unicode.GetBytes(s.Substring(2)), ._isNotNull = True}
      Else
         ' Any other string is encoded with the system default code page, and IsUnicode stays
         ' False.
         Return New MarshalledString With {._string = System.Text.Encoding.Default.GetBytes(s), ._isNotNull = True}
      End If
   End Operator


   <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
   Public Shared Widening Operator CType(p As IntPtr) As MarshalledString
      If p = IntPtr.Zero Then
         Return New MarshalledString
      End If
      Dim ms As New MarshalledString With {._isNotNull = True}
      ' ANSI is tried first, so text is read as wide when its first byte is zero, or when one ANSI
      ' character is followed by more wide ones, as in a wide string starting with ASCII. Both
      ' caches get the same text, so either accessor returns it.
      Dim ansiLength = Functions.lstrlenA(p)
      If ansiLength > 1 OrElse (ansiLength = 1 AndAlso Functions.lstrlenW(p) = 1) Then
         ms._ansi = Marshal.PtrToStringAnsi(p)
         ms._unicode = ms._ansi
      ElseIf Functions.lstrlenW(p) > 0 Then
         ms._unicode = Marshal.PtrToStringUni(p)
         ms._ansi = ms._unicode
      End If
      Return ms
   End Operator

   ReadOnly Property AsUnicode As String
      Get
         ' An empty cache falls through, so stored bytes are decoded instead.
         If Not String.IsNullOrEmpty(_unicode) Then
            Return _unicode
         End If
         ' Nothing comes back only for a null instance.
         If _string Is Nothing Then Return If(_isNotNull, String.Empty, Nothing)
         Return System.Text.Encoding.Unicode.GetString(_string)
      End Get
   End Property

   ReadOnly Property AsAnsi As String
      Get
         If Not String.IsNullOrEmpty(_ansi) Then
            Return _ansi
         End If
         If _string Is Nothing Then Return If(_isNotNull, String.Empty, Nothing)
         Return System.Text.Encoding.Default.GetString(_string)
      End Get
   End Property

End Class


Public Class MarshalledGuid
   Private _guid As Guid
   Private _isNotNull As Boolean

   ReadOnly Property IsNull As Boolean
      Get
         Return Not _isNotNull
      End Get
   End Property

   ''' <summary>
   ''' Returns the Guid's 16 bytes even when IsNull is True.
   ''' </summary>
   Function ToByteArray()
      Return _guid.ToByteArray
   End Function

   Shared ReadOnly Property Null
      Get
         Return New MarshalledGuid
      End Get
   End Property

   Public Shared Widening Operator CType(g As Guid) As MarshalledGuid
      Return New MarshalledGuid With {._guid = g, ._isNotNull = True}
   End Operator

   ''' <summary>
   ''' Ignores the null flag, so a null instance converts to the default Guid.
   ''' </summary>
   Public Shared Narrowing Operator CType(g As MarshalledGuid) As Guid
      Return g._guid
   End Operator

End Class
End Namespace
