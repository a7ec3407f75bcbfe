Imports System.ComponentModel
Imports System.Globalization
Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports System.Windows.Markup


''' <summary>
''' A numeric array of counters held in shared memory ad
''' array indexed by (but doesn't have to be) an Enum
''' </summary>
''' <typeparam name="TCounterNameEnum">A enum type that names the specific counters in the array</typeparam>
Public Class SharedMemoryCounter(Of TCounterNameEnum As {Structure, IConvertible, IFormattable, IComparable})

    'Infeted increment lock protect the IncrementCounter by locking on class level vriables
#Disable Warning BC42105, BC42106, BC42107
    ''' <summary>
    ''' Shared fields are separate for each closed generic type, so every enum type used as the
    ''' type argument has its own layout and its own lockers.
    ''' </summary>
    Private Shared _counterCount As Integer
    Private Shared _counterCountOffset As Long
    Private Shared _counterNameValues() As TCounterNameEnum
    Private Shared _valueTypeCode As TypeCode
    Private Shared _valueType As Type
    Private Shared _valueSize As Integer
    Private Shared _enumName As String

    ''' <summary>
    ''' This locker object used for protecting counter increments by locking on class level variable retrieved from this dictionary.
    ''' This allows atomic update in multithreading contexts
    ''' Enum name will not be globally unique in a system with mulitple applications
    ''' </summary>
    ''' <returns></returns>
    'This is a fairly involved pattern but I think it is ok in this case as it offers a very tight locking scheme.
    'There are many more lockers than required (only 1 locker per process is required for correct functioning (with a read lock optimization)). 
    'If we need to prevent false sharing we might increase cache lines from 1 to something larger.
    'The right locker is easy to access from the current code.
    'No locker should block on code other that the counter access so no lock wait should be very short 
    Private Shared ReadOnly _updateLockers As New Dictionary(Of TCounterNameEnum, Object)


#Enable Warning BC42105, BC42106, BC42107
    <ThreadStatic>
    Private _useMulitProcessLocks As Boolean

    Private _mmf As MemoryMappedFile
    Private _acc As MemoryMappedViewAccessor
    Private _mgr As CounterAndMessengerManager


    Private _mmfName As String
    Private _mx As System.Threading.Mutex

    Private _pid As Integer
    Private _processSpecific As Boolean
    Private _procName As String

    ''' <summary>
    ''' Reads the counter names from the Enum and the value type from its ValueSerializer attribute (Integer when absent)
    ''' </summary>
    Shared Sub New()
        Dim enumType As Type = GetType(TCounterNameEnum)
        ' A generic constraint cannot require an Enum, so this is checked at run time. An
        ' exception thrown from a shared constructor reaches callers wrapped in a
        ' TypeInitializationException.
        If Not enumType.IsEnum Then Throw New NotSupportedException("The generic class parmater 'TEnumType' must be an Enum type.")

        ' Enum aliases that share a value appear more than once here. They map to the same
        ' slot and, because the dictionary assignment overwrites, to the same lock.
        _counterNameValues = CType(GetType(TCounterNameEnum).GetEnumValues(), TCounterNameEnum())

        Dim attributes As Object()

        For Each v In _counterNameValues
            _updateLockers(v) = New Object
        Next

        _counterCountOffset = CLng(CObj(_counterNameValues.Min()))
        _counterCountOffset = Math.Abs(_counterCountOffset)
        ' The count covers the range from the lowest to the highest enum value. For example,
        ' values -2 to 5 give an offset of 2 and 5 + 1 + 2 = 8 counters. Values 0 to 3 give 4
        ' counters.
        _counterCount = CInt(CObj(_counterNameValues.Max()) + 1 + _counterCountOffset)

        attributes = enumType.GetCustomAttributes(GetType(ValueSerializerAttribute), False)
        _valueType = GetType(Integer)
        If attributes IsNot Nothing AndAlso attributes.Count <> 0 Then
            _valueType = attributes.OfType(Of ValueSerializerAttribute).First.ValueSerializerType
            ' Only primitive types are accepted as the declared value type.
            If Not _valueType.IsPrimitive OrElse _valueType Is GetType(Char) Then Throw New TypeLoadException("The 'ValueSerializer' attribute applied to the Enum type of this generic class does not describe primitive (numeric) type.")
            _valueTypeCode = Type.GetTypeCode(_valueType)
        Else
            ' Without the attribute, counters hold Int32 values in 4-byte slots.
            _valueTypeCode = Type.GetTypeCode(GetType(Integer))
        End If

        ' This size is the stride between slots and is also used by StructSize.
        _valueSize = Marshal.SizeOf(_valueType)
        _enumName = GetType(TCounterNameEnum).Name
    End Sub

    ''' <summary>
    ''' The size in bytes of the shared memory holding all the counters
    ''' </summary>
    Public Shared ReadOnly Property StructSize As Integer
        Get
            ' For example, 4 counters of Int32 need 16 bytes.
            Return _counterCount * _valueSize
        End Get
    End Property

    ''' <summary>
    ''' The type code of the counter values
    ''' </summary>
    Public Shared ReadOnly Property TypeCode As TypeCode
        Get
            Return _valueTypeCode
        End Get
    End Property

    ''' <summary>
    '''     Construct a shared memory block - to contain an arry of counters a numeric array indexed by an Enum
    '''     Note! Counters are specific to ether the current process, specific process or global to all process
    '''     The counterName is glabally unique
    ''' </summary>
    ''' <param name="name">The name of the shared memory file that must match given stynatx given naming scheme (<see cref="CounterAndMessengerManager"/>)</param>
    ''' <remarks>
    '''     A type and gloablly unique id in the form
    '''     Global\Counter#counterNameEnumType#countOfCounters#valueTypeCode#clrPid#clrProcessName
    ''' </remarks>
    Friend Sub New(name As String)

        ' The name has six parts: Global\Counter#Steps#4#Int32#0#Global is the enum name,
        ' counter count, value type code, process id and process name. The type and value type
        ' names accept only letters, digits and underscores.
        Dim m = Regex.Match(name, $"Global\\Counter#(?<tname>[a-z0-9_]+)#(?<ccount>[0-9]+)#(?<vtname>[a-z0-9_]+)#(?<pid>[0-9]+)#(?<pname>.+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        If m.Success Then
            ' Only the simple enum name is compared, without case and without namespace. Two
            ' enums with the same name in different namespaces therefore pass this check.
            If Not GetType(TCounterNameEnum).Name.Equals(m.Groups("tname").Value, StringComparison.OrdinalIgnoreCase) Then Throw New TypeLoadException("The Enum type of this generic class does not match the Enum type of the shared memory name.")

            ' The value type code is part of the name, so two processes that disagree on the
            ' value width cannot open the same block under one name.
            If Not _valueTypeCode.ToString.Equals(m.Groups("vtname").Value, StringComparison.OrdinalIgnoreCase) Then Throw New TypeLoadException("The value type defined as part of the Enum type does not match the value type described in the shared memory name provided.")

            _pid = Integer.Parse(m.Groups("pid").Value)
            ' In a single-line If, both statements after Then run only when the id is nonzero.
            ' An id of 0 means global: the process name part of the name is ignored and
            ' replaced by "Global".
            If _pid <> 0 Then _processSpecific = _pid <> 0 : _procName = m.Groups("pname").Value Else _procName = "Global"

            ' Process.GetProcessById throws an ArgumentException when no process has that id,
            ' so a name that refers to an exited process fails here.
            If _pid <> 0 Then If Process.GetProcessById(_pid) Is Nothing Then Throw New TypeLoadException("There is not active process matching the process ID in the shared memory name.")

            ' This check is skipped for global counters and for any process whose name in the
            ' string is "Global".
            If Not _procName.Equals("Global", StringComparison.OrdinalIgnoreCase) Then If Not Process.GetProcessById(_pid).ProcessName.Equals(_procName, StringComparison.OrdinalIgnoreCase) Then Throw New TypeLoadException("The active process matching the PID in the shared memory name does not have the expected process name")

            _mmfName = name
            ' The first process to use this name creates the block with StructSize bytes.
            ' Later processes open the existing block. Its security comes from
            ' CounterAndMessengerManager.MmfSec.
            _mmf = MemoryMappedFile.CreateOrOpen(_mmfName, StructSize, MemoryMappedFileAccess.ReadWrite, MemoryMappedFileOptions.None, CounterAndMessengerManager.MmfSec, System.IO.HandleInheritability.Inheritable)
            _acc = _mmf.CreateViewAccessor
            ' The mutex name is built from the block name, so every process that maps the same
            ' block gets the same mutex. It starts unowned.
            _mx = New System.Threading.Mutex(False, _mmfName & "-Mutex")

        Else
            Throw New FormatException("The specific shared memory name is incorrectly formatted for this type.")

        End If 'Enum name matches class generic parameter name

    End Sub

    ''' <summary>
    ''' Initialize the counters to 0
    ''' </summary>
    Public Sub InitializeCounters()

        For Each v In _counterNameValues
            ' CreateInstance of a primitive type gives its default value, 0 or False. Each
            ' counter is reset under its own lock, so a reader on another thread can see some
            ' counters reset and others not yet.
            SetCounter(v, Activator.CreateInstance(_valueType))
        Next

    End Sub

    ''' <summary>
    ''' Get all the counters at once
    ''' </summary>
    ''' <returns>A new snaphots in time of the counter values (not a live link).</returns>
    Public ReadOnly Property Counters As Dictionary(Of TCounterNameEnum, Object)
        Get
            Dim result As New Dictionary(Of TCounterNameEnum, Object)

            ' Each counter is read under its own lock in turn, so the snapshot is not
            ' consistent across counters that change while it is being built.
            For Each v In _counterNameValues
                result(v) = Me.Counter(v)
            Next
            Return result
        End Get

    End Property

    ''' <summary>
    '''     Increment a given counter by the given value
    '''     Uses a lock per counter in multithreading contexts
    ''' </summary>
    ''' <param name="counterName">The enum value naming the specific counter</param>
    ''' <param name="Amount">The amount to incriment the counter by</param>
    ''' <remarks>You can opt to enforce multprocess locking</remarks>
    Public Sub IncrementCounter(counterName As TCounterNameEnum, Amount As IConvertible)

        'Locking over the specific counter enum to achive thread safe operation (CPU can interleve mimstructions between counter increments)
        'This is hopefully not a performance problem because there will always be a lot more locks that CPU cores, so there will not be a lot of contention

        Dim k = _updateLockers(counterName) ' the object to lock on
        ' SyncLock orders only threads inside this process. The per-counter lock keeps updates
        ' to different counters from waiting on each other.
        SyncLock k

            ' GetValue returns a boxed value, so the addition is late bound. The amount is
            ' first converted to the counter's value type using the current culture. An amount
            ' out of that type's range throws, for example 300 with a Byte counter.
            Select Case _valueTypeCode
                Case TypeCode.Boolean
                    ' The sum is written back through ToBoolean, so any nonzero total is
                    ' stored as True. A current value of True counts as 1.
                    SetValue(counterName, If(CBool(Me.GetValue(counterName)), 1, 0) + Amount.ToInt32(CultureInfo.CurrentCulture))

                Case TypeCode.Byte
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToByte(CultureInfo.CurrentCulture))

                Case TypeCode.DateTime
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToDateTime(CultureInfo.CurrentCulture))

                Case TypeCode.Decimal
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToDecimal(CultureInfo.CurrentCulture))

                Case TypeCode.SByte
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToSByte(CultureInfo.CurrentCulture))

                Case TypeCode.Int16
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToInt16(CultureInfo.CurrentCulture))

                Case TypeCode.UInt16
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToUInt16(CultureInfo.CurrentCulture))

                Case TypeCode.Int32
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToInt32(CultureInfo.CurrentCulture))

                Case TypeCode.UInt32
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToUInt32(CultureInfo.CurrentCulture))

                Case TypeCode.Int64
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToInt64(CultureInfo.CurrentCulture))

                Case TypeCode.UInt64
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToUInt64(CultureInfo.CurrentCulture))

                Case TypeCode.Single
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToSingle(CultureInfo.CurrentCulture))

                Case TypeCode.Double
                    SetValue(counterName, Me.GetValue(counterName) + Amount.ToDouble(CultureInfo.CurrentCulture))

            End Select

        End SyncLock
    End Sub

    ''' <summary>
    '''     Increment a given counter by a value of 1
    '''     Uses a lock per counter in multithreading contexts
    ''' </summary>
    ''' <param name="counterName">The enum value naming the specific counter</param>
    ''' <remarks>You can opt to enforce multprocess locking</remarks>
    Public Sub IncrementCounter(counterName As TCounterNameEnum)

        Dim k = _updateLockers(counterName) ' the object to lock on
        SyncLock k

            ' Integer 1 is added to the boxed value. SetValue converts the result back to the
            ' counter's value type. A current value of True counts as 1.
            If _valueTypeCode = TypeCode.Boolean Then
                SetValue(counterName, If(CBool(Me.GetValue(counterName)), 1, 0) + 1)
            Else
                SetValue(counterName, Me.GetValue(counterName) + 1)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a named counter value.
    ''' </summary>
    ''' <typeparam name="T">The reuested type for the couter value - should match that used when setting it </typeparam>
    ''' <param name="counterName">The name of the specific counter</param>
    ''' <returns>The value cast to the expexted type T</returns>
    Public Function CounterOf(Of T)(counterName As TCounterNameEnum) As T

        ' The boxed value is converted to T by a late-bound conversion, so T must be
        ' convertible from the stored value type.
        Return Me.Counter(counterName)

    End Function

    ''' <summary>
    '''     Return a specific counter                        
    ''' </summary>
    ''' <param name="counterName"></param>
    ''' <returns>An object which need casting to a conrete value type</returns>
    Default Public ReadOnly Property Counter(counterName As TCounterNameEnum) As Object
        Get
            ' Reads take the same per-counter lock as writes, so inside this process a read
            ' never lands between the read and the write of an increment.
            Dim k = _updateLockers(counterName) ' the object to lock on
            SyncLock k

                Return GetValue(counterName)

            End SyncLock

        End Get
    End Property

    ''' <summary>
    ''' Sets a named counter value.
    ''' </summary>
    ''' <param name="counterName">The name of the specific counter</param>
    ''' <param name="value">The new value for the named count</param>
    Public Sub SetCounter(counterName As TCounterNameEnum, value As Object)

        Dim k = _updateLockers(counterName) ' the object to lock on
        SyncLock k
            ' The value must implement IConvertible. The object is converted on the call, and
            ' a value that does not implement it throws InvalidCastException.
            SetValue(counterName, value)
        End SyncLock


    End Sub


#Region " Methods to set get and interploate to single valued counters - optionaly using inter process safe locking "

    ''' <summary>
    '''     Used within <see cref="IncrementCounter" /> and <see cref="SetCounter" /> to across all calls and threads
    ''' </summary>
    ''' <param name="counterName">The name of the counter as a string</param>
    ''' <param name="value">The value for the counter</param>
    ''' <remarks>
    '''     If calling this function directly wrap the call in a lock on the value object retrieved from
    '''     <see cref="_updateLockers" /> for Counter name
    ''' </remarks>
    Private Sub SetValue(counterName As TCounterNameEnum, value As System.IConvertible)

        ' An abandoned mutex still passes ownership to the waiting thread, so the exception is
        ' swallowed and the write goes ahead.
        If _useMulitProcessLocks Then
            Try
                _mx.WaitOne()
            Catch ex As System.Threading.AbandonedMutexException : End Try

        End If

        Select Case _valueTypeCode

            Case TypeCode.Boolean
                ' A counter's slot starts at its enum value plus the offset, times the value
                ' size. For example, enum value 3 with Int32 values and an offset of 0 starts at
                ' byte 12. Every process mapping this name must use the same enum and value type
                ' to agree on this layout, which is why the constructor checks the name.
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToBoolean(CultureInfo.CurrentCulture))

            Case TypeCode.Byte
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToByte(CultureInfo.CurrentCulture))

            Case TypeCode.DateTime
                _acc.Write(Of Date)(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToDateTime(CultureInfo.CurrentCulture))

            Case TypeCode.Decimal
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToDecimal(CultureInfo.CurrentCulture))

            Case TypeCode.SByte
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToSByte(CultureInfo.CurrentCulture))

            Case TypeCode.Int16
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToInt16(CultureInfo.CurrentCulture))

            Case TypeCode.UInt16
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToUInt16(CultureInfo.CurrentCulture))

            Case TypeCode.Int32
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToInt32(CultureInfo.CurrentCulture))

            Case TypeCode.UInt32
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToUInt32(CultureInfo.CurrentCulture))

            Case TypeCode.Int64
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToInt64(CultureInfo.CurrentCulture))

            Case TypeCode.UInt64
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToUInt64(CultureInfo.CurrentCulture))

            Case TypeCode.Single
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToSingle(CultureInfo.CurrentCulture))

            Case TypeCode.Double
                _acc.Write(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize), value.ToDouble(CultureInfo.CurrentCulture))

        End Select

        _acc.Flush()

        ' The mutex is released only on the path that waited for it above.
        If _useMulitProcessLocks Then _mx.ReleaseMutex()

    End Sub

    ''' <summary>
    '''     Read a value from the shared MMF memory using a type specific ReadTYPE() function
    ''' </summary>
    ''' <param name="counterName">The specific enum naming the specific counter to get</param>
    ''' <returns>An object of the expected type that needs to be cast to the desired type</returns>
    ''' <remarks>If calling this function directly wrap the call in a lock on the value object retrieved from <see cref="_updateLockers"/> for Counter name </remarks>
    Private Function GetValue(counterName As TCounterNameEnum) As Object

        ' If multiprocess locks are expected - use a Mutex (warning heavyweight) to protect the interprocess reads and writes to <see cref="_acc"/>
        If _useMulitProcessLocks Then
            Try
                _mx.WaitOne()

                Select Case _valueTypeCode

                    Case TypeCode.Boolean
                        Return _acc.ReadBoolean(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Byte
                        Return _acc.ReadByte(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Char
                        Return _acc.ReadChar(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.SByte
                        Return _acc.ReadSByte(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Int16
                        Return _acc.ReadInt16(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.UInt16
                        Return _acc.ReadUInt16(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Int32
                        Return _acc.ReadInt32(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.UInt32
                        Return _acc.ReadUInt32(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Int64
                        Return _acc.ReadInt64(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.UInt64
                        Return _acc.ReadUInt64(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Single
                        Return _acc.ReadSingle(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Double
                        Return _acc.ReadDouble(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case TypeCode.Decimal
                        Return _acc.ReadDecimal(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                    Case Else
                End Select

            Catch e As System.Threading.AbandonedMutexException
                ' An AbandonedMutexException can happen and you can still aquire hte mutex - do you need to dither?
            Finally
                ' Finally runs after the Return value inside Try has been computed, so the
                ' mutex is released on every path out of the Try.
                _mx.ReleaseMutex()
            End Try

        Else

            ' note faster code os expected if the no process safe lock case here because a case decision can be made at class level rather than at instance level

            Select Case _valueTypeCode

                Case TypeCode.Boolean
                    Return _acc.ReadBoolean(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Byte
                    Return _acc.ReadByte(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Char
                    Return _acc.ReadChar(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.SByte
                    Return _acc.ReadSByte(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Int16
                    Return _acc.ReadInt16(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.UInt16
                    Return _acc.ReadUInt16(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Int32
                    Return _acc.ReadInt32(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.UInt32
                    Return _acc.ReadUInt32(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Int64
                    Return _acc.ReadInt64(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.UInt64
                    Return _acc.ReadUInt64(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Single
                    Return _acc.ReadSingle(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Double
                    Return _acc.ReadDouble(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case TypeCode.Decimal
                    Return _acc.ReadDecimal(((counterName.ToInt64(CultureInfo.CurrentCulture) + _counterCountOffset) * _valueSize))

                Case Else

            End Select

        End If

        ' oops somthing is wrong
        Return 0
    End Function

#End Region

End Class
