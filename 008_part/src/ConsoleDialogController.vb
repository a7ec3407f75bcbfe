' Makes a dialog window, found by its exact title, the foreground window and disables this
' process's console window until the object is disposed. The constructor starts a background
' thread that polls FindWindow every 100 ms until a window with that title appears or Dispose
' runs. The thread then activates the dialog and disables the console. Dispose clears the shared
' doit flag, re-enables the console and brings it forward. doitLock makes the thread's final
' check-and-act and Dispose's restore mutually exclusive.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class ConsoleDialogController
    Implements IDisposable
    ''' <summary>
    ''' Flag bits for the uFlags argument of SetWindowPos, combined with Or; equal values are
    ''' aliases.
    ''' </summary>
    Public Const SWP_NOSIZE = &H1
    Public Const SWP_NOMOVE = &H2
    Public Const SWP_NOZORDER = &H4
    Public Const SWP_NOREDRAW = &H8
    Public Const SWP_NOACTIVATE = &H10
    Public Const SWP_DRAWFRAME = &H20
    Public Const SWP_FRAMECHANGED = &H20
    Public Const SWP_SHOWWINDOW = &H40
    Public Const SWP_HIDEWINDOW = &H80
    Public Const SWP_NOCOPYBITS = &H100
    Public Const SWP_NOOWNERZORDER = &H200
    Public Const SWP_NOREPOSITION = &H200
    Public Const SWP_NOSENDCHANGING = &H400
    Public Const SWP_DEFERERASE = &H2000
    Public Const SWP_ASYNCWINDOWPOS = &H4000
    Private tDialogFocuser As Thread
    Private _dialogTitle As String
    ''' <summary>
    ''' Cleared only by Dispose; the focuser thread stops polling and skips activation once it reads
    ''' False.
    ''' </summary>
    Private doit As Boolean = True
    ''' <summary>
    ''' Held around the focuser's final check-and-act and around Dispose's restore, so the console
    ''' cannot be disabled after Dispose has re-enabled it.
    ''' </summary>
    Private ReadOnly doitLock As New Object()

    ''' <summary>
    ''' A Nothing class name matches windows of any class, so only the title decides the match.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindWindow(
    lpClassName As String,
    lpWindowName As String) As IntPtr

    End Function

    ''' <summary>
    ''' Fills lpdwProcessId with the id of the process that created hwnd.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="BringWindowToTop", SetLastError:=True)>
    Private Shared Function BringHWNDToTop(
        ByVal hwnd As IntPtr) As Boolean
    End Function


    <DllImport("user32.dll")>
    Private Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal bEnable As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Returns the console window of the calling process, which EnableWindow and
    ''' SetForegroundWindow act on.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetConsoleWindow", ExactSpelling:=True, CharSet:=
 CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetConsoleWindow() As IntPtr
    End Function

    <DllImport("User32.dll", EntryPoint:="SetWindowPos", SetLastError:=True)>
    Private Shared Function SetWindowPos(
        ByVal hWnd As IntPtr,
        ByVal hWndInsertAfter As IntPtr,
        ByVal X As Integer,
        ByVal Y As Integer,
        ByVal cx As Integer,
        ByVal cy As Integer,
        ByVal uFlags As UInteger) As Boolean

    End Function


    Sub New(ByVal DialogTitle As String)
        _dialogTitle = DialogTitle

        tDialogFocuser = New Thread(
            Sub()
                ' The window may already exist, so one lookup happens before polling starts.
                Dim hWnd As IntPtr = FindWindow(Nothing, DialogTitle)
                Dim windowProcessId As Integer = 0
                GetWindowThreadProcessId(hWnd, windowProcessId)
                ' Polls every 100 ms until a window with the title is found or Dispose clears
                ' doit.
                Do While Volatile.Read(doit) AndAlso hWnd = 0 AndAlso windowProcessId <> Process.GetCurrentProcess.Id
                    hWnd = FindWindow(Nothing, DialogTitle)
                    If hWnd <> 0 Then
                        GetWindowThreadProcessId(hWnd, windowProcessId)
                    End If

                    Thread.Sleep(100)
                Loop
                ' Gives a window that was just found a moment before it is activated.
                Thread.Sleep(100)
                SyncLock doitLock
                    ' Re-checked under the lock because Dispose may have run during the sleep, or
                    ' the loop may have ended without finding a window.
                    If doit AndAlso hWnd <> IntPtr.Zero Then
                        SetForegroundWindow(hWnd)
                        ' Disabling the console blocks input to it while the dialog is up.
                        EnableWindow(GetConsoleWindow, False)
                    End If
                End SyncLock
            End Sub) With {
                .IsBackground = True
            }
        tDialogFocuser.Start()
    End Sub
    <DllImport("user32.dll", EntryPoint:="SetActiveWindow", ExactSpelling:=True, CharSet:=
 CharSet.Ansi, SetLastError:=True)>
    Private Shared Function SetActiveWindow(ByVal hwnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow", ExactSpelling:=True, CharSet:=
 CharSet.Ansi, SetLastError:=True)>
    Private Shared Function SetForegroundWindow(ByVal hwnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetFocus", ExactSpelling:=True, CharSet:=
CharSet.Ansi, SetLastError:=True)>
    Private Shared Function SetFocus(ByVal hwnd As IntPtr) As IntPtr
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The restore runs only on the first call.
        If Not Me.disposedValue Then
            SyncLock doitLock
                doit = False
                EnableWindow(GetConsoleWindow, True)
                SetForegroundWindow(GetConsoleWindow)
            End SyncLock
        End If
        Me.disposedValue = True
    End Sub


#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
