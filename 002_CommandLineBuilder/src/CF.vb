Imports System.Runtime.InteropServices

''' <summary>
''' Console helper: the console's window and font, and lines written in colour. An element's name
''' is its colour (a ConsoleColor name such as yellow or gray; "cur" or any other name keeps the
''' current colour); nested elements colour their own text.
''' </summary>
Public Module CF

  <DllImport("kernel32.dll")>
  Private Function GetConsoleWindow() As IntPtr
  End Function

  <DllImport("kernel32.dll", SetLastError:=True)>
  Private Function GetStdHandle(nStdHandle As Integer) As IntPtr
  End Function

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Private Structure CONSOLE_FONT_INFOEX
    Public cbSize As Integer
    Public nFont As Integer
    Public dwFontSizeX As Short
    Public dwFontSizeY As Short
    Public FontFamily As Integer
    Public FontWeight As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public FaceName As String
  End Structure

  <DllImport("kernel32.dll", SetLastError:=True)>
  Private Function SetCurrentConsoleFontEx(hConsoleOutput As IntPtr, bMaximumWindow As Boolean, ByRef lpConsoleCurrentFontEx As CONSOLE_FONT_INFOEX) As Boolean
  End Function

  Public Function ConsoleWindowExists() As Boolean
    Return GetConsoleWindow() <> IntPtr.Zero
  End Function

  ''' <summary>The console font: face name and height in pixels.</summary>
  Public WriteOnly Property CurrentFont As (Name As String, Size As Integer)
    Set(value As (Name As String, Size As Integer))
      Dim info As New CONSOLE_FONT_INFOEX With {.cbSize = Marshal.SizeOf(GetType(CONSOLE_FONT_INFOEX)), .dwFontSizeY = CShort(value.Size), .FaceName = value.Name, .FontWeight = 400}
      SetCurrentConsoleFontEx(GetStdHandle(-11), False, info)
    End Set
  End Property

  ''' <summary>The console's window as an owner for dialogs, or Nothing when there is none.</summary>
  Public Function GetConsoleNativeWindow() As IWin32Window
    Dim handle = GetConsoleWindow()
    If handle = IntPtr.Zero Then Return Nothing
    Dim window As New NativeWindow
    window.AssignHandle(handle)
    Return window
  End Function

  ''' <summary>Writes the element as one coloured line; unless consoleOnly, its text also goes to Trace.</summary>
  Public Sub WL(line As XElement, Optional consoleOnly As Boolean = False)
    SyncLock Console.Out
      Dim original = Console.ForegroundColor
      Write(line, original)
      Console.ForegroundColor = original
      Console.WriteLine()
    End SyncLock
    If Not consoleOnly Then Trace.WriteLine(line.Value)
  End Sub

  Private Sub Write(element As XElement, current As ConsoleColor)
    Dim colour As ConsoleColor
    If Not [Enum].TryParse(element.Name.LocalName, True, colour) Then colour = current
    For Each node In element.Nodes()
      If TypeOf node Is XElement Then
        Write(CType(node, XElement), colour)
      ElseIf TypeOf node Is XText Then
        Console.ForegroundColor = colour
        Console.Write(CType(node, XText).Value)
      End If
    Next
  End Sub

End Module
