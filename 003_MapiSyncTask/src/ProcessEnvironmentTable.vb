Imports System.Diagnostics
Imports System.Runtime.InteropServices

''' <summary>
''' Reads the environment variables of another process: on Windows from the environment block in
''' its process parameters, elsewhere from /proc/(pid)/environ, which holds the environment the
''' process started with.
''' </summary>
Public Class ProcessEnvironmentTable

    ''' <summary>
    ''' Parses a block of NUL-separated "name=value" entries into a case-insensitive lookup. The
    ''' Windows path and the /proc path both hand it a string of this shape.
    ''' </summary>
    Public Class EnvironmentVariables
        Private ReadOnly _vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(block As String)
            ' RemoveEmptyEntries drops the empty pieces left by the NULs that end the block, so
            ' "A=1\0B=2\0\0" yields exactly two entries.
            For Each entry In block.Split({ControlChars.NullChar}, StringSplitOptions.RemoveEmptyEntries)
                ' Windows keeps per-drive entries such as "=C:=C:\" whose name starts with "=".
                Dim eq = entry.IndexOf("="c, 1)
                ' Because the search for "=" starts at index 1, "=C:=C:\" splits at its second "="
                ' into the name "=C:". An entry with no "=" after its first character gets eq = -1
                ' and is skipped. When a name repeats, the first occurrence wins, and Add never
                ' sees a duplicate key.
                If eq > 0 AndAlso Not _vars.ContainsKey(entry.Substring(0, eq)) Then _vars.Add(entry.Substring(0, eq), entry.Substring(eq + 1))
            Next
        End Sub

        Public Function ContainsKey(name As String) As Boolean
            Return _vars.ContainsKey(name)
        End Function

        ''' <summary>
        ''' Nothing when the variable is not set.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As String
            Get
                ' TryGetValue leaves value as Nothing on a miss, so no separate ContainsKey call
                ' is needed.
                Dim value As String = Nothing
                _vars.TryGetValue(name, value)
                Return value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Nothing when the process is Nothing, has exited or cannot be read.
    ''' </summary>
    Public Shared Function TryReadEnvironmentVariables(proc As Process) As EnvironmentVariables
        If proc Is Nothing Then Return Nothing
        Try
            Dim block As String
            ' Only Win32NT uses the Windows memory reads. Every other platform reads the /proc
            ' file, whose entries are already NUL-separated.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                block = ReadWindowsBlock(proc.Id)
            Else
                block = Text.Encoding.UTF8.GetString(IO.File.ReadAllBytes($"/proc/{proc.Id}/environ"))
            End If
            ' ReadWindowsBlock returns Nothing when the handle cannot be opened, the bitness
            ' pairing is unsupported, or the block cannot be read.
            If block Is Nothing Then Return Nothing
            Return New EnvironmentVariables(block)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region " Windows "
    ''' <summary>
    ''' The two access rights are OR-ed together for OpenProcess. The query right serves
    ''' IsWow64Process and NtQueryInformationProcess, and VM read serves ReadProcessMemory.
    ''' </summary>
    Private Const PROCESS_QUERY_INFORMATION As Integer = &H400
    Private Const PROCESS_VM_READ As Integer = &H10
    Private Const ProcessBasicInformation As Integer = 0
    Private Const ProcessWow64Information As Integer = 26

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function OpenProcess(access As Integer, inherit As Boolean, pid As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function IsWow64Process(handle As IntPtr, ByRef wow64 As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function ReadProcessMemory(handle As IntPtr, address As IntPtr, buffer As Byte(), size As IntPtr, ByRef read As IntPtr) As Boolean
    End Function

    <DllImport("ntdll.dll")>
    Private Shared Function NtQueryInformationProcess(handle As IntPtr, infoClass As Integer, info As IntPtr(), size As Integer, ByRef returned As Integer) As Integer
    End Function

    ''' <summary>
    ''' Follows PEB, then RTL_USER_PROCESS_PARAMETERS, to the Unicode environment block. A 64-bit
    ''' reader follows a 32-bit (WOW64) process through its 32-bit PEB; a 32-bit reader cannot
    ''' read a 64-bit process and gets Nothing.
    ''' </summary>
    Private Shared Function ReadWindowsBlock(pid As Integer) As String
        Dim h = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, False, pid)
        If h = IntPtr.Zero Then Return Nothing
        Try
            Dim returned As Integer
            Dim targetWow64 As Boolean
            ' On a 32-bit OS, IsWow64Process is not called and targetWow64 stays False, so the
            ' native branch below is taken.
            If Environment.Is64BitOperatingSystem AndAlso Not IsWow64Process(h, targetWow64) Then Return Nothing
            Dim pointerSize = IntPtr.Size
            Dim peb As Long
            ' For a 64-bit reader and a WOW64 target, the WOW64 information class returns the
            ' 32-bit PEB address in a single pointer. Every later read then uses 4-byte pointers.
            If Environment.Is64BitProcess AndAlso targetWow64 Then
                Dim info(0) As IntPtr
                If NtQueryInformationProcess(h, ProcessWow64Information, info, IntPtr.Size, returned) <> 0 Then Return Nothing
                peb = info(0).ToInt64()
                pointerSize = 4
            ElseIf Environment.Is64BitOperatingSystem AndAlso Not Environment.Is64BitProcess AndAlso Not targetWow64 Then
                Return Nothing
            Else
                ' PROCESS_BASIC_INFORMATION: ExitStatus, PebBaseAddress and four more pointer-sized fields.
                Dim info(5) As IntPtr
                ' The buffer is six pointers long. The PEB address comes back in the second slot,
                ' info(1).
                If NtQueryInformationProcess(h, ProcessBasicInformation, info, IntPtr.Size * 6, returned) <> 0 Then Return Nothing
                peb = info(1).ToInt64()
            End If
            ' wide selects the offset set for the pointer size. Each ReadPointer follows one link:
            ' from the PEB to the parameters block, then from that block to the environment's
            ' address and to its size in bytes.
            Dim wide = (pointerSize = 8)
            Dim params = ReadPointer(h, peb + If(wide, &H20, &H10), pointerSize)
            Dim envAddress = ReadPointer(h, params + If(wide, &H80, &H48), pointerSize)
            Dim envSize = ReadPointer(h, params + If(wide, &H3F0, &H290), pointerSize)
            ' The size is a byte count, and those bytes are decoded as UTF-16 below.
            Dim block = ReadBytes(h, envAddress, CInt(envSize))
            If block Is Nothing Then Return Nothing
            Return Text.Encoding.Unicode.GetString(block)
        Finally
            ' The Finally releases the handle even when ReadPointer throws. The exception then
            ' reaches the Catch in TryReadEnvironmentVariables.
            CloseHandle(h)
        End Try
    End Function

    Private Shared Function ReadPointer(h As IntPtr, address As Long, pointerSize As Integer) As Long
        Dim bytes = ReadBytes(h, address, pointerSize)
        If bytes Is Nothing Then Throw New ComponentModel.Win32Exception()
        ' For 4-byte pointers, ToUInt32 widens to Long without sign extension, so addresses at or
        ' above 2 GB in a 32-bit process stay positive.
        Return If(pointerSize = 8, BitConverter.ToInt64(bytes, 0), BitConverter.ToUInt32(bytes, 0))
    End Function

    Private Shared Function ReadBytes(h As IntPtr, address As Long, size As Integer) As Byte()
        ' An array declared with upper bound size - 1 holds exactly size bytes.
        Dim buffer(size - 1) As Byte
        Dim read As IntPtr
        If Not ReadProcessMemory(h, New IntPtr(address), buffer, New IntPtr(size), read) Then Return Nothing
        Return buffer
    End Function
#End Region

End Class
