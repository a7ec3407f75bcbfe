Imports System.IO, System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
''' <summary>
''' Keeps one machine-wide list of the kernel names of shared-memory counters and messengers, so
''' that any process can find them. The list lives in a named memory-mapped file. A named mutex
''' serializes every read and write of it across processes.
''' </summary>
Public Class CounterAndMessengerManager
    Implements IEnumerable(Of CounterAndMessengerManager.Instance)
    Public Enum InstanceTypes
        Messenger
        Counter
    End Enum
    ''' <summary>
    ''' The name of the mutex is this constant plus "-Mutex". Every method that adds, removes or
    ''' reads names takes that mutex first.
    ''' </summary>
    Public Const CounterManagerKernelName As String = "Global\CounterManager-CB9115D18A23X"
    ''' <summary>
    ''' The placeholders are, in order: the enum type name, the slot count, the value TypeCode name,
    ''' the process id (0 when not process-specific) and the process name ("Global" when not
    ''' process-specific).
    ''' </summary>
    Public Const CounterKernelNameTemplate As String = "Global\Counter#{0}#{1}#{2}#{3}#{4}"
    ''' <summary>
    ''' Same layout as the counter template, except that the third field is always written as
    ''' UShort.MaxValue, which is the decimal "65535".
    ''' </summary>
    Public Const MessengerKernelNameTemplate As String = "Global\Messenger#{0}#{1}#{2}#{3}#{4}"
    Dim _mmf As MemoryMappedFile
    Dim _acc As MemoryMappedViewStream
    ''' <summary>
    ''' These patterns turn a stored name back into its fields. The instance classes read the pid,
    ''' pname and tname groups from them, and counters also read vtname.
    ''' </summary>
    Friend Const MessengerNamePattern = "Global\\Messenger#(?<tname>[a-z0-9_]+)#(?<mcount>[0-9]+)#(?<msize>[0-9a-f]+)#(?<pid>[0-9]+)#(?<pname>.+)"
    Friend Const CounterNamePattern = "Global\\Counter#(?<tname>[a-z0-9_]+)#(?<ccount>[0-9]+)#(?<vtname>[a-z0-9_]+)#(?<pid>[0-9]+)#(?<pname>.+)"
    ''' <summary>
    ''' Shared by every manager in the process and handed to other code through MmfSec, so all
    ''' mappings get the same access rule.
    ''' </summary>
    Private Shared _mmfSec As MemoryMappedFileSecurity
    Shared Sub New()
        _mmfSec = New MemoryMappedFileSecurity
        ' The rule gives the World SID (Everyone) full control. Processes running under any
        ' account can then open and write the mapping.
        _mmfSec.AddAccessRule(New Security.AccessControl.AccessRule(Of IO.MemoryMappedFiles.MemoryMappedFileRights)(
    New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing),
        IO.MemoryMappedFiles.MemoryMappedFileRights.FullControl,
        Security.AccessControl.AccessControlType.Allow))
    End Sub
    Friend Shared ReadOnly Property MmfSec As MemoryMappedFileSecurity
        Get
            Return _mmfSec
        End Get
    End Property
    Public Sub New()
        ' CreateOrOpen attaches to the mapping if another process already made it, and otherwise
        ' creates a new zero-filled 4 MiB one. In a fresh mapping the leading count reads 0, which
        ' is an empty list.
        _mmf = MemoryMappedFile.CreateOrOpen("Global\CounterManager", Capacity:=4 * 1024 * 1024, access:=MemoryMappedFileAccess.ReadWrite, options:=MemoryMappedFileOptions.None, inheritability:=HandleInheritability.Inheritable, memoryMappedFileSecurity:=_mmfSec)
        _acc = _mmf.CreateViewStream
        ' A background loop checks every registered name every 15 seconds and drops the entries
        ' whose memory-mapped file no longer exists.
        Dim OldNameCleaner As New Thread(
            Sub()
                While True
                    Threading.Thread.Sleep(15000)
                    ' ToArray takes a snapshot, so Remove can change the shared list while this
                    ' loop runs.
                    For Each itm In GetList.ToArray
                        Try
                            ' OpenExisting throws once no process holds the named mapping open any
                            ' more. The name is then removed from the list.
                            MemoryMappedFile.OpenExisting(itm.SharedMemoryName)
                        Catch ex As Exception
                            Remove(itm.SharedMemoryName)
                        End Try
                    Next
                End While
            End Sub) With {.Name = "OldNameCleaner", .IsBackground = True}
        OldNameCleaner.Start()
        ' The thread never ends, so Join(0) returns at once. IsBackground keeps the thread from
        ' holding the process open.
        OldNameCleaner.Join(0)
    End Sub
    ''' <summary>
    ''' Returns every registered counter whose type-name field matches TCounterNameEnum's name,
    ''' ignoring case, whatever process registered it.
    ''' </summary>
    Public Function GetCounters(Of TCounterNameEnum As {Structure, IComparable, IConvertible, IFormattable})() As IEnumerable(Of CounterAndMessengerManager.CounterInstance(Of TCounterNameEnum))
        Dim clist = New List(Of CounterInstance(Of TCounterNameEnum))
        For Each itm As String In GetNames()
            Dim m = Regex.Match(itm, CounterNamePattern, RegexOptions.IgnoreCase)
            If m.Success AndAlso m.Groups("tname").Value.Equals(GetType(TCounterNameEnum).Name, StringComparison.OrdinalIgnoreCase) Then
                clist.Add(New CounterInstance(Of TCounterNameEnum)(itm))
            End If
        Next
        Return clist
    End Function
    ''' <summary>
    ''' True builds a name tied to the current process's id. False uses id 0, so every process that
    ''' asks for the same enum gets the same name.
    ''' </summary>
    Public Function GetCounter(Of TCounterNameEnum As {Structure, IComparable, IConvertible, IFormattable})(ProcessSpecific As Boolean) As SharedMemoryCounter(Of TCounterNameEnum)
        Dim c As SharedMemoryCounter(Of TCounterNameEnum)
        If ProcessSpecific Then
            c = GetCounter(Of TCounterNameEnum)(Process.GetCurrentProcess.Id)
        Else
            c = GetCounter(Of TCounterNameEnum)(0)
        End If
        Return c
    End Function
    ''' <summary>
    ''' Builds the counter's kernel name from the enum, creates the counter and registers the name
    ''' in the shared list.
    ''' </summary>
    Public Function GetCounter(Of TCounterNameEnum As {Structure, IComparable, IConvertible, IFormattable})(ProcessID As Integer) As SharedMemoryCounter(Of TCounterNameEnum)
        Dim t As Type = GetType(TCounterNameEnum)
        If t.IsEnum = False Then
            Throw New NotSupportedException("The generic class parmater 'TEnumType' must be an Enum type.")
        Else
            Dim procName As String = "Global"
            ' Any nonzero id converts to True. Process.GetProcessById throws if no process has
            ' that id.
            If ProcessID Then
                procName = Process.GetProcessById(ProcessID).ProcessName
            End If
            ' The slot count is Max + 1 + |Min| over the enum's values. For values 0..4 that gives
            ' 5. For values -2..3 it gives 3 + 1 + 2 = 6.
            Dim eItems As TCounterNameEnum() = CType(GetType(TCounterNameEnum).GetEnumValues, TCounterNameEnum())
            Dim minVal As Object = eItems.Min()
            minVal = Math.Abs(minVal)
            Dim maxVal As Object = CObj(eItems.Max()) + 1 + minVal
            Dim underlyingType As TypeCode = Type.GetTypeCode(t.GetEnumUnderlyingType)
            Dim instanceTypeName As String = GetType(TCounterNameEnum).Name
            ' A ValueSerializer attribute on the enum chooses the numeric type of the counter
            ' values. Its type must be primitive, or a TypeLoadException is thrown. Without the
            ' attribute the type is Integer, whatever the enum's underlying type is.
            Dim vsAtr = t.GetCustomAttributes(GetType(System.Windows.Markup.ValueSerializerAttribute), False)
            If Not vsAtr Is Nothing AndAlso vsAtr.Length > 0 Then
                Dim VsItems = vsAtr.OfType(Of System.Windows.Markup.ValueSerializerAttribute)
                Dim counterValueType = VsItems.First.ValueSerializerType
                If counterValueType.IsPrimitive = False Then Throw New TypeLoadException("The 'ValueSerializer' attribute applied to the Enum type of this generic class does not describe primitive (numeric) type.")
                underlyingType = Type.GetTypeCode(counterValueType)
            Else
                underlyingType = Type.GetTypeCode(GetType(Integer))
            End If
            ' For example, an enum named Steps with values 0..4, no attribute and id 0 gives
            ' "Global\Counter#Steps#5#Int32#0#Global".
            Dim sName As String = String.Format(CounterKernelNameTemplate, instanceTypeName, maxVal, underlyingType.ToString, ProcessID, procName)
            Dim c As New SharedMemoryCounter(Of TCounterNameEnum)(sName)
            ' The counter is created before its name is registered. AddCounter ignores a name that
            ' is already present, so asking twice leaves one entry.
            AddCounter(sName)
            Return c
        End If
    End Function
    ''' <summary>
    ''' Works the same way as GetCounters. Because names are filtered by type name first, the
    ''' generic MessengerInstance constructor's type check passes for every name added.
    ''' </summary>
    Public Function GetMessengers(Of TMessengerEnum As {Structure, IComparable, IConvertible, IFormattable})() As IEnumerable(Of CounterAndMessengerManager.MessengerInstance(Of TMessengerEnum))
        Dim clist = New List(Of MessengerInstance(Of TMessengerEnum))
        For Each itm As String In GetNames()
            Dim m = Regex.Match(itm, MessengerNamePattern, RegexOptions.IgnoreCase)
            If m.Success AndAlso m.Groups("tname").Value.Equals(GetType(TMessengerEnum).Name, StringComparison.OrdinalIgnoreCase) Then
                clist.Add(New MessengerInstance(Of TMessengerEnum)(itm))
            End If
        Next
        Return clist
    End Function
    Public Function GetMessenger(Of TMessengerEnum As {Structure, IComparable, IConvertible, IFormattable})(ProcessSpecific As Boolean) As SharedMemoryMessenger(Of TMessengerEnum)
        Return GetMessenger(Of TMessengerEnum)(If(ProcessSpecific, Process.GetCurrentProcess.Id, 0))
    End Function

    ''' <summary>
    ''' Does not check that the type is an enum. GetEnumValues throws for a type that is not an
    ''' enum.
    ''' </summary>
    Public Function GetMessenger(Of TMessengerType As {Structure, IComparable, IConvertible, IFormattable})(ProcessID As Integer) As SharedMemoryMessenger(Of TMessengerType)
        Dim procName As String = "Global"
        If ProcessID Then procName = Process.GetProcessById(ProcessID).ProcessName
        Dim eItems As TMessengerType() = CType(GetType(TMessengerType).GetEnumValues, TMessengerType())
        Dim minVal As Object = eItems.Min()
        minVal = Math.Abs(minVal)
        Dim maxVal As Object = CObj(eItems.Max()) + 1 + minVal
        Dim instanceTypeName As String = GetType(TMessengerType).Name
        ' For example, an enum named Events with values 0..2 and id 0 gives
        ' "Global\Messenger#Events#3#65535#0#Global".
        Dim mName As String = String.Format(MessengerKernelNameTemplate, instanceTypeName, maxVal, UShort.MaxValue, ProcessID, procName)
        Dim c As New SharedMemoryMessenger(Of TMessengerType)(mName)
        AddMessenger(mName)
        Return c
    End Function
    ''' <summary>
    ''' Reads the list, adds the name if it is not there yet and rewrites the whole list, all while
    ''' holding the cross-process mutex.
    ''' </summary>
    Private Sub AddMessenger(name As String)
        Using theMutex As New Mutex(False, $"{CounterManagerKernelName}-Mutex")
            Try
                ' When the previous owner ended without releasing the mutex, WaitOne throws
                ' AbandonedMutexException, but this thread still holds the mutex. Swallowing the
                ' exception lets the update go on.
                theMutex.WaitOne()
            Catch ex As AbandonedMutexException
            End Try
            Try
            Dim NameList = GetNames()
            ' Exit Sub still runs the Finally block, so the mutex is released on the early exit.
            If NameList.Contains(name) Then Exit Sub
            NameList.Add(name)
            ' The list is always rewritten from offset 0 as a count followed by each string. Bytes
            ' left over past the new end are never read, because the reader stops after count
            ' strings.
            _acc.Position = 0
            Dim Bw As New BinaryWriter(_acc, Encoding.UTF8)
            Bw.Write(NameList.Count)
            For Each itm As String In NameList
                Bw.Write(itm)
            Next
            _acc.Flush()
            Finally
                theMutex.ReleaseMutex()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Same as AddMessenger. Both methods write to the same list.
    ''' </summary>
    Private Sub AddCounter(name As String)
        Using theMutex As New Mutex(False, $"{CounterManagerKernelName}-Mutex")
            Try
                theMutex.WaitOne()
            Catch ex As AbandonedMutexException
            End Try
            Try
            Dim NameList = GetNames()
            If NameList.Contains(name) Then Exit Sub
            NameList.Add(name)
            _acc.Position = 0
            Dim Bw As New BinaryWriter(_acc, Encoding.UTF8)
            Bw.Write(NameList.Count)
            For Each itm As String In NameList
                Bw.Write(itm)
            Next
            _acc.Flush()
            Finally
                theMutex.ReleaseMutex()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Public so that callers and the cleaner thread can unregister a name. Removing a name that is
    ''' missing changes nothing. Matching ignores case because GetNames builds the set with
    ''' OrdinalIgnoreCase.
    ''' </summary>
    Public Sub Remove(name As String)
        Using theMutex As New Mutex(False, $"{CounterManagerKernelName}-Mutex")
            Try
                theMutex.WaitOne()
            Catch ex As AbandonedMutexException
            End Try
            Try
            Dim NameList = GetNames()
            If Not NameList.Contains(name) Then Exit Sub
            NameList.Remove(name)
            _acc.Position = 0
            Dim Bw As New BinaryWriter(_acc, Encoding.UTF8)
            Bw.Write(NameList.Count)
            For Each itm As String In NameList
                Bw.Write(itm)
            Next
            _acc.Flush()
            Finally
                theMutex.ReleaseMutex()
            End Try
        End Using
    End Sub
    Private Sub SetList(list As IEnumerable(Of String))
        Using theMutex As New Mutex(True, "ProgressManager-Mutex")
            theMutex.WaitOne()
            _acc.Position = 0
            Dim Bw As New BinaryWriter(_acc, Encoding.UTF8)
            Bw.Write(list.Count)
            For Each itm As String In list
                Bw.Write(itm)
            Next
            _acc.Flush()
        End Using
    End Sub
    ''' <summary>
    ''' The layout is a 32-bit count followed by count BinaryWriter strings, each a length-prefixed
    ''' UTF-8 string. The result is a case-insensitive set, so names that differ only in case count
    ''' as one.
    ''' </summary>
    Private Function GetNames() As HashSet(Of String)
        Dim clist As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The list is read under the writers' mutex (which a writer calling here already holds),
        ' so no other thread moves the shared view's position while it is read.
        Using theMutex As New Mutex(False, $"{CounterManagerKernelName}-Mutex")
            Try
                theMutex.WaitOne()
            Catch ex As AbandonedMutexException
            End Try
            Try
        _acc.Position = 0
        Dim Br As New BinaryReader(_acc, Encoding.UTF8)
        ' A mapping nobody has written to yet reads a count of 0, which returns an empty set.
        Dim count = Br.ReadInt32
        For i = 1 To count
            Dim iName As String = Br.ReadString
            clist.Add(iName)
        Next
            Finally
                theMutex.ReleaseMutex()
            End Try
        End Using
        Return clist
    End Function
    ''' <summary>
    ''' Wraps each name as a non-generic CounterInstance or MessengerInstance, chosen by its prefix.
    ''' Names with neither prefix are skipped.
    ''' </summary>
    Public Function GetList() As HashSet(Of Instance)
        Dim clist As New HashSet(Of Instance)
        For Each iName As String In GetNames()
            If iName.StartsWith("Global\Counter#") Then
                clist.Add(New CounterAndMessengerManager.CounterInstance(iName))
            ElseIf iName.StartsWith("Global\Messenger#") Then
                clist.Add(New CounterAndMessengerManager.MessengerInstance(iName))
            End If
        Next
        Return clist
    End Function

    ''' <summary>
    ''' Each enumeration reads the shared list again and walks a fresh snapshot.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of Instance) Implements IEnumerable(Of Instance).GetEnumerator
        Return GetList.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
    ''' <summary>
    ''' Holds a registered name together with the process id, process name and type name that
    ''' subclasses parse out of it.
    ''' </summary>
    Public MustInherit Class Instance
        Protected _procID As Integer
        Protected _procName As String
        Protected _typeName As String
        Public MustOverride ReadOnly Property InstanceType As CounterAndMessengerManager.InstanceTypes
        Private _SharedMemoryName As String
        Public ReadOnly Property SharedMemoryName As String
            Get
                Return _SharedMemoryName
            End Get
        End Property
        Public Sub New(name As String)
            _SharedMemoryName = name
        End Sub
        Public ReadOnly Property ProcessID As Integer
            Get
                Return _procID
            End Get
        End Property
        Public ReadOnly Property ProcessName As String
            Get
                Return _procName
            End Get
        End Property
        Public ReadOnly Property InstanceTypeName As String
            Get
                Return _typeName
            End Get
        End Property
        ''' <summary>
        ''' Hashing the lowercased name makes names that differ only in case collide, which matches
        ''' the case-insensitive name list.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return SharedMemoryName.ToLower.GetHashCode
        End Function
        Public ReadOnly Property AsCounter As CounterAndMessengerManager.CounterInstance
            Get
                Return If(TypeOf Me Is CounterAndMessengerManager.CounterInstance, DirectCast(Me, CounterInstance), Nothing)
            End Get
        End Property
        Public ReadOnly Property AsMessenger As CounterAndMessengerManager.MessengerInstance
            Get
                Return If(TypeOf Me Is CounterAndMessengerManager.MessengerInstance, DirectCast(Me, MessengerInstance), Nothing)
            End Get
        End Property
        ''' <summary>
        ''' Two instances count as equal when the hashes of their lowercased names are equal. A
        ''' counter and a messenger therefore differ, because their prefixes differ. GetList's
        ''' HashSet relies on this.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is Instance Then
                Return DirectCast(obj, Instance).GetHashCode = Me.GetHashCode
            Else
                Return False
            End If
        End Function
    End Class
    ''' <summary>
    ''' A counter entry typed by its enum. GetCounter reopens the counter by its stored name.
    ''' </summary>
    Public Class CounterInstance(Of TCounterEnum As {Structure, IComparable, IConvertible, IFormattable})
        Inherits CounterAndMessengerManager.Instance
        Private _valueType As Type
        Friend Sub New(name As String)
            MyBase.New(name)
            ' If the name does not match the pattern, the pid group is empty and Integer.Parse
            ' throws a FormatException.
            Dim m = Regex.Match(name, CounterNamePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            _procID = Integer.Parse(m.Groups("pid").Value)
            _procName = m.Groups("pname").Value
            _typeName = m.Groups("tname").Value
            Try
                ' vtname is a TypeCode name such as "Int32", which gives System.Int32.
                ' Type.GetType returns Nothing for a name it cannot resolve, so ValueType can be
                ' Nothing.
                _valueType = Type.GetType($"System.{m.Groups("vtname").Value}")
            Catch ex As Exception
            End Try
        End Sub
        Public ReadOnly Property ValueType As Type
            Get
                Return _valueType
            End Get
        End Property
        Public Function GetCounter() As SharedMemoryCounter(Of TCounterEnum)
            Return New SharedMemoryCounter(Of TCounterEnum)(SharedMemoryName)
        End Function
        Public Overrides ReadOnly Property InstanceType As InstanceTypes
            Get
                Return InstanceTypes.Counter
            End Get
        End Property
    End Class
    ''' <summary>
    ''' The untyped form that GetList uses. It parses the same fields as the generic class but has
    ''' no way to open the counter.
    ''' </summary>
    Public Class CounterInstance
        Inherits CounterAndMessengerManager.Instance
        Private _valueType As Type
        Friend Sub New(name As String)
            MyBase.New(name)
            Dim m = Regex.Match(name, CounterNamePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            _procID = Integer.Parse(m.Groups("pid").Value)
            _procName = m.Groups("pname").Value
            _typeName = m.Groups("tname").Value
            Try
                _valueType = Type.GetType($"System.{m.Groups("vtname").Value}")
            Catch ex As Exception
            End Try
        End Sub
        Public ReadOnly Property ValueType As Type
            Get
                Return _valueType
            End Get
        End Property
        Public Overrides ReadOnly Property InstanceType As InstanceTypes
            Get
                Return InstanceTypes.Counter
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A messenger entry typed by its enum. The constructor rejects a name made for a different
    ''' enum.
    ''' </summary>
    Public Class MessengerInstance(Of TMessengerEnum As {Structure, IComparable, IConvertible, IFormattable})
        Inherits CounterAndMessengerManager.Instance

        Friend Sub New(name As String)
            MyBase.New(name)
            Dim m = Regex.Match(name, MessengerNamePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            _procID = Integer.Parse(m.Groups("pid").Value)
            _procName = m.Groups("pname").Value
            _typeName = m.Groups("tname").Value
            ' The type name is compared ignoring case, the same way GetMessengers filters names.
            If GetType(TMessengerEnum).Name.Equals(_typeName, StringComparison.OrdinalIgnoreCase) = False Then Throw New TypeLoadException("The shared memory name of the requested Messenger object does not match the Enum type of this generic class instance.")
        End Sub
        Public Overrides ReadOnly Property InstanceType As InstanceTypes
            Get
                Return InstanceTypes.Messenger
            End Get
        End Property
        Public Function GetMessenger() As SharedMemoryMessenger(Of TMessengerEnum)
            Return New SharedMemoryMessenger(Of TMessengerEnum)(SharedMemoryName)
        End Function
    End Class
    ''' <summary>
    ''' The untyped form that GetList uses. It parses pid, process name and type name only.
    ''' </summary>
    Public Class MessengerInstance
        Inherits CounterAndMessengerManager.Instance

        Friend Sub New(name As String)
            MyBase.New(name)
            Dim m = Regex.Match(name, MessengerNamePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            _procID = Integer.Parse(m.Groups("pid").Value)
            _procName = m.Groups("pname").Value
            _typeName = m.Groups("tname").Value
        End Sub
        Public Overrides ReadOnly Property InstanceType As InstanceTypes
            Get
                Return InstanceTypes.Messenger
            End Get
        End Property
    End Class
End Class
