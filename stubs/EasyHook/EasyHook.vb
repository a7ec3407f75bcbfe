' Plain stand-in for EasyHook (not served; it hooks Windows functions): only the members
' MapiServerBindingHook.vb calls. It hooks nothing. Looking up an export fails the way EasyHook
' fails when the module is not loaded in the process, which is always the case off Windows.
Namespace EasyHook
  Public Class HookAccessControl
    Public Sub SetExclusiveACL(threadIds As Integer())
    End Sub
  End Class
  Public Class LocalHook
    Implements IDisposable
    Public ReadOnly Property ThreadACL As New HookAccessControl
    Public Shared Function GetProcAddress(moduleName As String, symbolName As String) As IntPtr
      Throw New DllNotFoundException($"The given module '{moduleName}' is not loaded into the current process (no Windows API hooking here; wanted {symbolName}).")
    End Function
    Public Shared Function GetProcDelegate(Of TDelegate As Class)(moduleName As String, symbolName As String) As TDelegate
      Return DirectCast(CObj(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleName, symbolName), GetType(TDelegate))), TDelegate)
    End Function
    Public Shared Function Create(targetProc As IntPtr, newProc As [Delegate], callback As Object) As LocalHook
      Throw New NotSupportedException("Windows API hooking is not available here.")
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class
End Namespace
