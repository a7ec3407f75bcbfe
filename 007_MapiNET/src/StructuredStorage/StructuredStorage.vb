' Declares managed counterparts of COM structured storage constants, structures and one interface
' so they can be passed through interop to native storage calls. Flag enums are combined with Or
' into one mode or option value. Zero-valued members such as Read, Direct and FailIfThere are the
' defaults a caller gets by setting no bit. Modes repeats the STGM values under other names, so
' either enum converts to the same integer.
Imports System.Runtime.InteropServices

Namespace StructuredStorage
    <Flags()>
    Public Enum STGM As UInteger
        'These are from WinBase.h
        Create = &H1000
        Write = 1
        Priority = &H40000
        Read = 0
        ''' <summary>
        ''' The top bit, 2147483648, fits only because the enum is based on UInteger.
        ''' </summary>
        SOFUniqueFilename = &H80000000L
        DeleteOnRelease = &H4000000
        DirectSWMR = &H400000
        Simple = &H8000000
        NoSnapshot = &H200000
        NoScratch = &H100000
        Transacted = &H10000
        Direct = 0
        FailIfThere = 0
        ''' <summary>
        ''' The share values form a two-bit field, not separate bits: ShareDenyRead, &amp;H30,
        ''' equals ShareExclusive Or ShareDenyWrite, so compare the masked field rather than test
        ''' single bits.
        ''' </summary>
        ShareExclusive = &H10
        ShareDenyWrite = &H20
        ShareDenyRead = &H30
        ShareDenyNone = &H40

        'These are from ObjBase.w
        ReadWrite = 2
        Convert = &H20000
    End Enum

    <Flags()> _
 Public Enum STATFLAG As UInteger
        NoOpen = &H2
        NoName = &H1
        [Default] = &H0
    End Enum

    Public Enum STGFMT
        STGFMT_STORAGE = 0
        STGFMT_FILE = 3
        STGFMT_ANY = 4
        STGFMT_DOCFILE = 5
    End Enum

    Public Enum PRPSPEC
        PRSPEC_LPWSTR = 0
        PRSPEC_PROPID = 1
        ''' <summary>
        ''' &amp;HFFFFFFFF is an Integer literal, so this member equals -1, with all 32 bits set.
        ''' </summary>
        PRSPEC_INVALID = &HFFFFFFFF
    End Enum

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
  Public Structure PROPSPEC
        ''' <summary>
        ''' Decides whether Name_Or_ID is read as a wide-string pointer or as a property ID.
        ''' </summary>
        Public ulKind As PRPSPEC
        'Beware - This union contains two elements, but they are the same size
        ' so we can ignore it for our purposes.
        Public Name_Or_ID As IntPtr
    End Structure

    <Flags()> _
    Public Enum CommitFlags
        [Default] = 0
        Overwrite = 1
        OnlyIfCurrent = 2
        DangeroslyCommitMerelyToDiskCache = 4
        Consolidate = 8
    End Enum


    <StructLayout(LayoutKind.Explicit, Size:=12, CharSet:=CharSet.Unicode)> _
    Public Structure STGOPTIONS
        <FieldOffset(0)> _
        Public usVersion As Short  'MUST be 1 (actually it's just unused)
        <FieldOffset(2)> _
        Public reserved As Short  'MUST be 0
        <FieldOffset(4)> _
        Public ulSectorSize As Integer
        <MarshalAs(UnmanagedType.LPWStr)> <FieldOffset(8)> _
        Public pwcsTemplateFile As String
    End Structure


    <ComImport()> _
    <Guid("00000012-0000-0000-C000-000000000046")> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IRootStorage
        ''' <summary>
        ''' Being IUnknown-based, this method follows QueryInterface, AddRef and Release in the
        ''' vtable, and the path is marshalled as a null-terminated UTF-16 pointer.
        ''' </summary>
        Sub SwitchToFile(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal File As String)
    End Interface

    <Flags()> _
 Public Enum Modes
        'These are from WinBase.h
        ModeDirect = 0
        ModeTransacted = &H10000
        ModeSimple = &H8000000

        AccessRead = 0
        AccessWrite = 1
        AccessReadWrite = 2

        ShareDenyNone = &H40
        ShareDenyRead = &H30
        ShareDenyWrite = &H20
        ShareExclusive = &H10

        Priority = &H40000
        DeleteOnRelease = &H4000000
        NoScratch = &H100000
        Create = &H1000
        Convert = &H20000
        FailIfThere = &H0
        NoSnapShot = &H200000
        Direct_SWMR = &H400000
    End Enum
    Public Enum MoveFlags
        STGMOVE_MOVE = 0
        STGMOVE_COPY = 1
        STGMOVE_SHALLOWCOPY = 2
    End Enum
End Namespace
