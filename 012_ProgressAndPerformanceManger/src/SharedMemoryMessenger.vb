Imports System.Text
Imports System.IO.MemoryMappedFiles
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Public Class SharedMemoryMessenger(Of TMessageNameEnum As {Structure, IConvertible, IFormattable, IComparable})
  ''' <summary>Holds the total number of Message Name / Value pairs</summary>
  Private _messageCount As Integer
  ''' <summary>Offset of the message count value in the memory mapped file.</summary>
  Private _messageCountOffset As Long
  ''' <summary>Holds all of the possible values of <typeparamref name="TMessageNameEnum"/>.</summary>
  Private _messageNameValues() As TMessageNameEnum
  ''' <summary>The maximum size in bytes of each individual message data entry.</summary>
  Private _messageSize As Integer
  ''' <summary>Specify that a mulit-process lock is to be used for each Message read and write</summary>
  <ThreadStatic>
  Private _useMulitProcessLocks As Boolean
  ''' <summary>Memory mapped file that will hold the messages.</summary>
  Private _mmf As MemoryMappedFile
  ''' <summary>View accessor for the Memory mapped file.</summary>
  Private _acc As MemoryMappedViewAccessor
  ''' <summary>Address pointer that is repsonsible for the memory that is occupied by <see cref="_acc"/>.</summary>
  Private _accPtr As IntPtr
  ''' <summary>Holds the name of the Memory mapped file.</summary>
  Private _mmfName As String
  ''' <summary>Holds the pointers to the memory location for the Message Data of each message.</summary>
  Private _messages() As IntPtr
  ''' <summary>Provides cross process locking.</summary>
  Private _mx As Mutex
  ''' <summary>Prevents mulitple threads from causing motion blur in the building of the <see cref="Messages"/>.</summary>
  Private ReadOnly _updateLocker As Object = New Object
  ''' <summary>Holds the default value of a message of no data.</summary>
  Private _emptyValue() As Byte
  ''' <summary>When enabled, any message that has a Length larger than the configured message size will be truncated.</summary>
  Private _truncate As Boolean = True
  ''' <summary>Indicates if this instance contains the messages for a specific process instead of the public messenger.</summary>
  Private _processSpecific As Boolean
  ''' <summary>Name of the <typeparamref name="TMessageNameEnum"/> that is used in the construction name of the Memory Mapped file.</summary>
  Private Shared _enumName As String
  ''' <summary>Process ID of the process whose messages are located in the Memory mapped file.</summary>
  Private _pid As Integer
  ''' <summary>Holds the name of the process whose messages are located in the Memory mapped file.</summary>
  Private _procName As String

  Shared Sub New()
    ' Generic constraints cannot require an Enum, so it is checked when the type is first used.
    If (Not GetType(TMessageNameEnum).IsEnum) Then Throw New NotSupportedException("The generic class parmater 'TEnumType' must be an Enum type.")
    _enumName = GetType(TMessageNameEnum).Name
  End Sub

  ''' <summary>Size in bytes of the Memory mapped file.</summary>
  Public ReadOnly Property StructSize As Integer
    Get
      ' Sizes the mapping. For example, 4 messages of 100 bytes with 8-byte pointers gives 4 *
      ' (100 + 8 + 2) = 440.
      Return _messageCount * (_messageSize + IntPtr.Size + 2)
    End Get
  End Property

  Friend Sub New(ByVal name As String)
    Dim match = Regex.Match(name, "Global\\Messenger#(?<tname>[a-z0-9_]+)#(?<mcount>[0-9]+)#(?<msize>[0-9a-f]+)#(?<pid>[0-9]+)#(?<pname>.+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    If (Not match.Success) Then Throw New FormatException("The specific shared memory name is incorrectly formatted for this type.")
    If (Not GetType(TMessageNameEnum).Name.Equals(match.Groups("tname").Value, StringComparison.OrdinalIgnoreCase)) Then Throw New TypeLoadException("The Enum type of this generic class does not match the Enum type of the shared memory name.")
    _pid = Integer.Parse(match.Groups("pid").Value)
    ' PID 0 marks the public messenger.
    _processSpecific = (_pid <> 0)
    _procName = match.Groups("pname").Value
    If (_pid <> 0 AndAlso Process.GetProcessById(_pid) Is Nothing) Then Throw New TypeLoadException("There is not active process matching the process ID in the shared memory name.")
    ' The name "Global" skips the process-name check.
    If (Not _procName.Equals("Global", StringComparison.OrdinalIgnoreCase) AndAlso Not Process.GetProcessById(_pid).ProcessName.Equals(_procName, StringComparison.OrdinalIgnoreCase)) Then Throw New TypeLoadException("The active process matching the PID in the shared memory name does not have the expected process name")
    Dim MessageSize As ULong = ULong.Parse(match.Groups("msize").Value)
    ' The length prefix is 16 bits, so a larger size could not be recorded.
    If (MessageSize > UInt16.MaxValue) Then Throw New OverflowException(String.Format("The message size value in the shared memory name is '{0}' and exceeds the limit of {1}", MessageSize.ToString("N0"), UInt16.MaxValue))
    _messageSize = MessageSize
    Dim MessageCount As ULong = ULong.Parse(match.Groups("mcount").Value)
    If (MessageCount > Byte.MaxValue) Then Throw New OverflowException(String.Format("The message count value in the shared memory name is '{0}' and exceeds the limit of 256.", MessageCount))
    _messageCount = MessageCount
    ' The name is rebuilt from the parsed values. This drops leading zeros and uses the real enum
    ' name, so names that differ only in these respects map to the same file.
    _mmfName = String.Format("Global\Messenger#{0}#{1}#{2}#{3}#{4}", _enumName, _messageCount, _messageSize, _pid, _procName)
    ' The first process creates the mapping and later ones open the same memory.
    _mmf = MemoryMappedFile.CreateOrOpen(_mmfName, StructSize, MemoryMappedFileAccess.ReadWrite, MemoryMappedFileOptions.None, CounterAndMessengerManager.MmfSec, IO.HandleInheritability.Inheritable)
    _acc = _mmf.CreateViewAccessor()
    ReDim _messages(_messageCount - 1)
    _emptyValue = {}
    _messageNameValues = CType([Enum].GetValues(GetType(TMessageNameEnum)), TMessageNameEnum())
    ' Code within a "Constrained Execution Region"
    ' Prevents leaks of _acc.SafeMemoryMappedViewHandle and _mx
    Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions()
    Dim _messagesArraySize As Integer
    ' The work sits in an empty Try's Finally so that a thread abort cannot stop it between taking
    ' the handle reference and creating the mutex.
    Try
    Finally
      Dim AccS As Microsoft.Win32.SafeHandles.SafeMemoryMappedViewHandle = _acc.SafeMemoryMappedViewHandle
      Dim success As Boolean = True
      ' The reference added here keeps the view handle alive, so _accPtr and every slot pointer
      ' stay valid while this instance uses them.
      AccS.DangerousAddRef(success)
      _accPtr = _acc.SafeMemoryMappedViewHandle.DangerousGetHandle
      ' The mutex name is built from the file name, so every instance mapping the same file shares
      ' one lock.
      _mx = New Mutex(False, _mmfName & "-Mutex")
    End Try
    _messagesArraySize = _messages.Length * IntPtr.Size
    For i = 0 To _messages.Length - 1
      ' Slot i starts after a block of _messageCount pointer-sized bytes. Each slot is a 2-byte
      ' length followed by _messageSize data bytes. With 4 messages, size 100 and 8-byte pointers,
      ' slot 2 starts at base + 32 + 102 * 2 = base + 236.
      _messages(i) = _accPtr + _messagesArraySize + ((_messageSize + 2) * i)
    Next
  End Sub

  Public Sub InitializeMessages()
    For Each MessageName In _messageNameValues
      ' Every slot is set to _emptyValue, a message of no data.
      SetMessage(MessageName, _emptyValue)
    Next
  End Sub
  Public Function NewMessageData() As MessageData
    Return New MessageData("")
  End Function
  Public Function NewMessageData(ByVal data() As Byte) As MessageData
    Return New MessageData(data)
  End Function
  Public Function NewMessageData(ByVal text As String) As MessageData
    Return New MessageData(text)
  End Function

  ''' <summary>
  ''' Each entry is read separately, so the dictionary is not one consistent snapshot.
  ''' </summary>
  Public ReadOnly Property Messages As Dictionary(Of TMessageNameEnum, MessageData)
    Get
      Dim result As New Dictionary(Of TMessageNameEnum, MessageData)
      For Each MessageName In _messageNameValues
        result(MessageName) = Me(MessageName)
      Next
      Return result
    End Get
  End Property
  Default Public ReadOnly Property Message(ByVal messageName As TMessageNameEnum) As MessageData
    Get
      ' This lock covers threads in this process only. Other processes are covered only by the
      ' mutex.
      SyncLock _updateLocker
        Return GetValue(messageName)
      End SyncLock
    End Get
  End Property
  Public Sub SetMessage(ByVal messageName As TMessageNameEnum, ByVal data As SharedMemoryMessenger(Of TMessageNameEnum).MessageData)
    SetValue(messageName, data)
  End Sub
  Public Sub SetMessage(ByVal messageName As TMessageNameEnum, ByVal value() As Byte)
    SyncLock _updateLocker
      SetValue(messageName, New MessageData(value))
    End SyncLock
  End Sub
  Public Sub SetMessage(ByVal messageName As TMessageNameEnum, ByVal value As String)
    SyncLock _updateLocker
      SetValue(messageName, New MessageData(value))
    End SyncLock
  End Sub

  Private Sub SetValue(ByVal messageName As TMessageNameEnum, ByVal value As MessageData)
    Dim ValueSize As UShort = value.Length
    If (value.Length > _messageSize) Then
      ' With truncation on, only the first _messageSize bytes are stored and the rest is dropped.
      If (Not _truncate) Then Throw New OverflowException("The length of the incoming value exceeds the configured message size of this instance.")
      ValueSize = _messageSize
    End If
    ' The field is ThreadStatic, so each thread reads its own flag, and it defaults to False on
    ' threads that never set it.
    If (_useMulitProcessLocks) Then
      Try
        _mx.WaitOne()
        ' The enum's numeric value is the slot index, so enum values must run from 0 to
        ' _messageCount - 1. The length is written before the data.
        Marshal.WriteInt16(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)), UStoS.FromUShort(ValueSize).S)
        If (ValueSize <> 0) Then Marshal.Copy(value.Bytes, 0, _messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)) + 2, ValueSize)
      Catch ex As AbandonedMutexException
      Finally
        _mx.ReleaseMutex()
      End Try
    Else
      Marshal.WriteInt16(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)), UStoS.FromUShort(ValueSize).S)
      If (ValueSize <> 0) Then Marshal.Copy(value.Bytes, 0, _messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)) + 2, ValueSize)
    End If
  End Sub
  Private Function GetValue(ByVal messageName As TMessageNameEnum) As MessageData

    If (_useMulitProcessLocks) Then
      Try
        Try
          _mx.WaitOne()
        Catch ex As AbandonedMutexException
        End Try
        Dim ValueSize As UShort = UStoS.FromShort(Marshal.ReadInt16(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)))).U
        ' The stored length comes from shared memory, so it is capped to keep the copy inside this
        ' slot.
        If (ValueSize > _messageSize) Then ValueSize = _messageSize
        If (ValueSize <> 0) Then
          Dim Result(ValueSize - 1) As Byte
          Marshal.Copy(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)) + 2, Result, 0, ValueSize)
          Return New MessageData(Result)
        Else
          Return New MessageData()
        End If
      Finally
        _mx.ReleaseMutex()
      End Try
    End If

    Dim Size As UShort = UStoS.FromShort(Marshal.ReadInt16(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)))).U
    If (Size > _messageSize) Then Size = _messageSize
    If (Size <> 0) Then
      Dim Result(Size - 1) As Byte
      Marshal.Copy(_messages(messageName.ToInt64(Globalization.CultureInfo.CurrentCulture)) + 2, Result, 0, Size)
      Return New MessageData(Result)
    Else
      Return New MessageData()
    End If

  End Function

  Public Class MessageData

    ''' <summary>
    ''' This is shared by all MessageData instances. Processes exchanging text must agree on the
    ''' encoding.
    ''' </summary>
    Public Shared Encoding As System.Text.Encoding = System.Text.Encoding.Default

    Private _bytes() As Byte = New Byte() {}
    Private _length As UShort
    Public ReadOnly Property Length As UShort
      Get
        Return _length
      End Get
    End Property

    Friend Sub New(ByVal Text As String)
      Bytes = Encoding.GetBytes(Text)
    End Sub
    Friend Sub New(ByVal data() As Byte)
      Bytes = data
    End Sub
    Friend Sub New()
      Bytes = {}
    End Sub

    Public Shadows Property Bytes As Byte()
      Get
        ' Returns a copy, so callers cannot change the stored buffer.
        If (_length = 0) Then Return {}
        Dim Result(_length - 1) As Byte
        Array.Copy(_bytes, 0, Result, 0, _length)
        Return Result
      End Get
      Set(value() As Byte)
        ' Caps data at 32767 bytes, which fits the 16-bit length prefix.
        If (value IsNot Nothing AndAlso value.Length > 32767) Then Throw New OverflowException("The data value to be set exceeds the maximum size allowed of 32767 bytes with the current encoding.")
        If (value Is Nothing OrElse value.Length = 0) Then
          If (_bytes Is Nothing) Then _bytes = {}
        ElseIf (value.Length > Bytes.Length) Then
          ReDim _bytes(value.Length - 1)
          Array.Copy(value, 0, _bytes, 0, value.Length)
        Else
          Array.Copy(value, 0, _bytes, 0, value.Length)
        End If
        _length = If(value Is Nothing, 0, value.Length)
      End Set
    End Property
    Public Property Text(Optional textEncoding As System.Text.Encoding = Nothing) As String
      Get
        If (_length = 0) Then Return ""
        ' Decodes only the first _length bytes with the given encoding.
        If (textEncoding IsNot Nothing) Then Return textEncoding.GetString(Bytes, 0, _length)
        Return Encoding.GetString(Bytes)
      End Get
      Set(value As String)
        If (_length = 0) Then Bytes = {}
        If (If(textEncoding, Encoding).GetByteCount(value) > 32767) Then Throw New OverflowException("The text value to be set exceeds the maximum size allowed of 32767 bytes with the current encoding.")
        If (textEncoding IsNot Nothing) Then
          Bytes = textEncoding.GetBytes(value)
          Return
        End If
        Bytes = Encoding.GetBytes(value)
      End Set
    End Property
    Public Shared Narrowing Operator CType(ByVal var As MessageData) As Byte()
      Return var.Bytes
    End Operator
    Public Shared Narrowing Operator CType(ByVal var As MessageData) As String
      Return var.Text(Encoding)
    End Operator

  End Class

End Class

''' <summary>
''' Both fields share offset 0, so the same 16 bits can be read as either type without an overflow
''' check. For example, 40000 as UShort is stored as Short -25536 and reads back as 40000.
''' </summary>
<StructLayout(LayoutKind.Explicit)> Friend Structure UStoS
  <FieldOffset(0)> Public S As Short
  <FieldOffset(0)> Public U As UShort
  Public Shared Function FromShort(ByVal s As Short) As UStoS
    Return s
  End Function
  Public Shared Function FromUShort(ByVal u As UShort) As UStoS
    Return u
  End Function
  Public Shared Widening Operator CType(ByVal var As Short) As UStoS
    Dim tmp As New UStoS
    tmp.S = var
    Return tmp
  End Operator
  Public Shared Widening Operator CType(ByVal var As UShort) As UStoS
    Dim tmp As New UStoS
    tmp.U = var
    Return tmp
  End Operator
  Public Shared Narrowing Operator CType(ByVal var As UStoS) As Short
    Return var.S
  End Operator
  Public Shared Narrowing Operator CType(ByVal var As UStoS) As UShort
    Return var.U
  End Operator
End Structure
