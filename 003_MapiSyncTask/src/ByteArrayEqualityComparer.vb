Imports System.Runtime.InteropServices

''' <summary>
''' Compares byte arrays by content using memcmp from the C runtime, and hashes them by content.
''' </summary>
Public Class ByteArrayEqualityComparer
   Inherits EqualityComparer(Of Byte())

   <DllImport("msvcrt.dll", EntryPoint:="memcmp", SetLastError:=True, CharSet:=CharSet.Auto)>
   Private Shared Function memcmp(ByVal mem1 As IntPtr, ByVal mem2 As IntPtr, ByVal len As Integer) As Integer
   End Function

   Private Shared _instance As ByteArrayEqualityComparer = New ByteArrayEqualityComparer

   ''' <summary>
   ''' Returns the singleton instance of the <see cref="ByteArrayEqualityComparer"/>, see also <seealso cref="Equal"/>
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Shared ReadOnly Property Instance As ByteArrayEqualityComparer
      Get
         Return _instance
      End Get
   End Property


   ''' <summary>
   ''' Provides comparison call semantics to the method <see cref="Equals">Equals(Of Byte())</see>on the singleton <see cref="ByteArrayEqualityComparer.Instance">Instance</see>
   ''' </summary>
   ''' <param name="a">An array of bytes</param>
   ''' <param name="b">An array of bytes to be compared.</param>
   ''' <returns>True or False</returns>
   ''' <remarks>All nullable cases are accounted for. Lengths are compared, if unequal, False is immediately returned.
   ''' If lengths are equal, the contents of the arrays are compared, via the memcmp function of the C runtime (msvcrt.dll).</remarks>
   Public Shared Function Equal(a As Byte(), b As Byte()) As Boolean
      Return _instance.Equals(a, b)
   End Function

   ''' <summary>
   ''' Private, so Instance is the only object of this class.
   ''' </summary>
   Private Sub New()
   End Sub

   Public Overrides Function Equals(x As Byte(), y As Byte()) As Boolean
      If x Is Nothing AndAlso y Is Nothing Then
         Return True
      ElseIf x Is Nothing OrElse y Is Nothing Then
         Return False
      ElseIf x.Length <> y.Length Then
         ' Lengths must be equal before memcmp is called, because it reads x.Length bytes from
         ' both arrays.
         Return False
      End If

      ' Both arrays are pinned so the garbage collector cannot move them while native code
      ' reads from their addresses. The Finally block always frees the handles.
      Dim mem1 As GCHandle = GCHandle.Alloc(x, GCHandleType.Pinned)
      Dim mem2 As GCHandle = GCHandle.Alloc(y, GCHandleType.Pinned)
      Try
         ' Two empty arrays compare zero bytes and count as equal.
         Return (memcmp(mem1.AddrOfPinnedObject(), mem2.AddrOfPinnedObject(), x.Length) = 0)
      Finally
         mem1.Free()
         mem2.Free()
      End Try
   End Function

   Public Overrides Function GetHashCode(obj As Byte()) As Integer
      Dim mem As GCHandle = GCHandle.Alloc(obj, GCHandleType.Pinned)
      Try
         ' Hashes the bytes as an ANSI string of obj.Length characters, so arrays that Equals
         ' treats as equal get the same hash.
         Return Marshal.PtrToStringAnsi(mem.AddrOfPinnedObject(), obj.Length).GetHashCode()
      Finally
         mem.Free()
      End Try
   End Function
End Class
