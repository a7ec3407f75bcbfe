Imports System.Runtime.InteropServices

''' <summary>Small helpers over enums and types.</summary>
Public Module MiscExtensions
    ''' <summary>The values of the enum T, in declaration order.</summary>
    Public Function GetEnumValues(Of T)() As IEnumerable(Of T)
        Return [Enum].GetValues(GetType(T)).Cast(Of T)()
    End Function
End Module

Namespace vbNew
    Public Module Replacers
        ''' <summary>The value's text with CR and LF removed; Nothing gives "".</summary>
        Public Function SafeRemoveNewLine(value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString.Replace(vbCr, "").Replace(vbLf, "")
        End Function
    End Module
End Namespace

Namespace StructuredStorage
    ''' <summary>The ole32 structured-storage and kernel32 memory functions the attachment code calls.</summary>
    Public Class API
        <DllImport("ole32", ExactSpelling:=True)>
        Public Shared Function CreateILockBytesOnHGlobal(hGlobal As IntPtr, deleteOnRelease As Boolean, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(Utils.MapiMarshaller(Of COM.ILockBytes)))> ByRef lockBytes As COM.ILockBytes) As Structs.HResult
        End Function

        <DllImport("ole32", ExactSpelling:=True)>
        Public Shared Function StgCreateDocfileOnILockBytes(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(Utils.MapiMarshaller(Of COM.IUnknown)))> lockBytes As COM.ILockBytes, mode As Modes, reserved As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(Utils.MapiMarshaller(Of COM.IStorage)))> ByRef storage As COM.IStorage) As Structs.HResult
        End Function

        <DllImport("ole32", ExactSpelling:=True)>
        Public Shared Function WriteClassStg(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(Utils.MapiMarshaller(Of COM.IUnknown)))> storage As COM.IStorage, <MarshalAs(UnmanagedType.LPStruct)> clsid As Guid) As Structs.HResult
        End Function

        <DllImport("kernel32", EntryPoint:="RtlZeroMemory", ExactSpelling:=True)>
        Public Shared Sub ZeroMemory(destination As IntPtr, length As UInteger)
        End Sub
    End Class
End Namespace

Namespace Profiles.Security
    ''' <summary>
    ''' Hands the service's logon credentials to MAPI while a service is configured, and stores a
    ''' domain credential in the Windows credential store (advapi32 CredWrite) for Autodiscover.
    ''' </summary>
    Public Class CredShim
        Private ReadOnly _credentials As New Dictionary(Of Boolean, System.Net.NetworkCredential)

        ''' <summary>The credentials kept for the shim (the index tells whether they are persisted).</summary>
        Default Public Property Credentials(persist As Boolean) As System.Net.NetworkCredential
            Get
                Dim c As System.Net.NetworkCredential = Nothing
                _credentials.TryGetValue(persist, c)
                Return c
            End Get
            Set(value As System.Net.NetworkCredential)
                _credentials(persist) = value
            End Set
        End Property

        Public Property Enabled As Boolean

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure CREDENTIAL
            Public Flags As Integer
            Public Type As Integer
            Public TargetName As String
            Public Comment As String
            Public LastWritten As Long
            Public CredentialBlobSize As Integer
            Public CredentialBlob As IntPtr
            Public Persist As Integer
            Public AttributeCount As Integer
            Public Attributes As IntPtr
            Public TargetAlias As String
            Public UserName As String
        End Structure

        <DllImport("advapi32", EntryPoint:="CredWriteW", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function CredWrite(ByRef credential As CREDENTIAL, flags As Integer) As Boolean
        End Function

        ''' <summary>Stores creds as a domain password credential for target in the user's credential store.</summary>
        Public Shared Function SaveDomainCredential(target As String, creds As System.Net.NetworkCredential) As Boolean
            Dim userName = If(String.IsNullOrEmpty(creds.Domain), creds.UserName, creds.Domain & "\" & creds.UserName)
            Dim blob = Marshal.StringToCoTaskMemUni(creds.Password)
            Try
                Dim c As New CREDENTIAL With {.Type = 2, .TargetName = target, .UserName = userName, .CredentialBlob = blob,
                                              .CredentialBlobSize = If(creds.Password, "").Length * 2, .Persist = 2}
                Return CredWrite(c, 0)
            Finally
                Marshal.ZeroFreeCoTaskMemUnicode(blob)
            End Try
        End Function
    End Class
End Namespace
