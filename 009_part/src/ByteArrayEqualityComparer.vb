' Compares byte arrays by content. A single shared instance, reached through Instance or the Equal
' helper, checks for nulls and unequal lengths first, then pins both arrays and passes their
' addresses to the C runtime's memcmp. Hash codes hash an ANSI string read from the pinned bytes,
' so arrays with equal content always yield equal hashes.
Imports System.Runtime.InteropServices

Public Class ByteArrayEqualityComparer
  Inherits EqualityComparer(Of Byte())

  <DllImport("msvcrt.dll", EntryPoint:="memcmp", CharSet:=CharSet.Auto, SetLastError:=True)>
  Private Shared Function memcmp(ByVal mem1 As IntPtr, ByVal mem2 As IntPtr, ByVal len As Integer) As Integer
  End Function

  ''' <summary>
  ''' The constructor is private, so this field holds the only instance.
  ''' </summary>
  Private Shared _instance As ByteArrayEqualityComparer = New ByteArrayEqualityComparer()

  Public Shared ReadOnly Property Instance As ByteArrayEqualityComparer
    Get
      Return _instance
    End Get
  End Property

  Public Shared Function Equal(ByVal a As Byte(), ByVal b As Byte()) As Boolean
    Return _instance.Equals(a, b)
  End Function

  Private Sub New()
  End Sub

  Public Overloads Overrides Function Equals(ByVal x As Byte(), ByVal y As Byte()) As Boolean
    Dim result As Boolean
    ' Two null arrays count as equal, and a null array never equals a non-null one; e.g. lengths 3
    ' and 4 give False without calling memcmp.
    If x Is Nothing AndAlso y Is Nothing Then
      result = True
    ElseIf x Is Nothing OrElse y Is Nothing Then
      result = False
    ElseIf x.Length <> y.Length Then
      result = False
    Else
      ' Pinning keeps the arrays from moving while memcmp reads them; the Finally frees both
      ' handles even if the call throws.
      Dim xHandle As GCHandle = GCHandle.Alloc(x, GCHandleType.Pinned)
      Dim yHandle As GCHandle = GCHandle.Alloc(y, GCHandleType.Pinned)
      Try
        result = memcmp(xHandle.AddrOfPinnedObject(), yHandle.AddrOfPinnedObject(), x.Length) = 0
      Finally
        xHandle.Free()
        yHandle.Free()
      End Try
    End If
    Return result
  End Function

  Public Overloads Overrides Function GetHashCode(ByVal obj As Byte()) As Integer
    Dim result As Integer
    ' The string is built from obj.Length characters at the pinned address.
    Dim handle As GCHandle = GCHandle.Alloc(obj, GCHandleType.Pinned)
    Try
      result = Marshal.PtrToStringAnsi(handle.AddrOfPinnedObject(), obj.Length).GetHashCode()
    Finally
      handle.Free()
    End Try
    Return result
  End Function
End Class
