Imports System.Runtime.InteropServices

''' <summary>
''' STATSTG read from native memory. It sits in the root namespace so that it wins over the
''' framework's STATSTG in files that import System.Runtime.InteropServices.
''' </summary>
Public Class StatStg
    Public Property Name As String
    Public Property Type As Integer
    Public Property Size As ULong
    Public Property ModifiedTime As Date
    Public Property CreatedTime As Date
    Public Property AccessedTime As Date
    Public Property Mode As Integer
    Public Property LocksSupported As LockTypes
    Public Property Clsid As Guid
    Public Property StateBits As Integer

    Public Enum LockTypes
        Write = 1
        Exclusive = 2
        OnlyOnce = 4
    End Enum
    ''' <summary>STATFLAG</summary>
    Public Enum Flags
        [Default] = 0
        NoName = 1
        NoOpen = 2
    End Enum
    ''' <summary>STGC commit flags.</summary>
    Public Enum STGC
        [Default] = 0
        Overwrite = 1
        OnlyIfCurrent = 2
        DangerouslyCommitMerelyToDiskCache = 4
        Consolidate = 8
    End Enum

    ''' <summary>
    ''' Size of one native STATSTG. On 64-bit it is 80: an 8-byte name pointer, type at 8, size
    ''' aligned to 16, three FILETIMEs to 48, mode, locks, CLSID and state bits to 76, then 4
    ''' reserved bytes. On 32-bit the same sequence ends at 72.
    ''' </summary>
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            Return If(IntPtr.Size = 8, 80, 72)
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are read in native order through NativeReader, so the 8-byte alignment before each
    ''' Int64 gives the same offsets as the layout SizeOf assumes. A zero pointer returns with every
    ''' property left at its default.
    ''' </summary>
    Public Sub New(p As IntPtr)
        If p = IntPtr.Zero Then Return
        Dim r As New Structs.NativeReader(p)
        Dim pName = r.Ptr()
        Type = r.Int32()
        Size = CULng(r.Int64())
        ' Each time goes through FileTimeToDate, so a zero or out-of-range FILETIME becomes
        ' Date.MinValue rather than throwing.
        ModifiedTime = Structs.PropValueUnion.FileTimeToDate(r.Int64())
        CreatedTime = Structs.PropValueUnion.FileTimeToDate(r.Int64())
        AccessedTime = Structs.PropValueUnion.FileTimeToDate(r.Int64())
        Mode = r.Int32()
        LocksSupported = CType(r.Int32(), LockTypes)
        Clsid = New Guid(r.Bytes(16))
        StateBits = r.Int32()
        ' The name pointer is read first but dereferenced last. A zero pointer leaves Name as
        ' Nothing.
        If pName <> IntPtr.Zero Then Name = Marshal.PtrToStringUni(pName)
    End Sub
End Class
