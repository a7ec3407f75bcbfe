' Maps named fields onto the bytes of a store entry ID that follow the base EntryID data: a
' version byte, a flag byte, the provider DLL name, the store type GUID and the 4-byte open flags,
' and for personal stores a resource path. The GUID, flag and path offsets are recomputed from
' DLLFileName on every access, so the name must be written before any of those fields.
Imports System.Text

Namespace EIDs
Public Class StoreEntryID
	Inherits EntryID

	''' <summary>
	''' These are fixed at construction from EndOfBaseOffset: the version at that offset, the flag
	''' next, then the DLL name.
	''' </summary>
	Protected ReadOnly VersionOffset As Integer
	Protected ReadOnly FlagOffset As Integer
	Protected ReadOnly DLLFileNameOffset As Integer
	''' <summary>
	''' Set as a side effect whenever StoreResourceNameOffset is read for an mspst.dll entry; this
	''' class only ever sets it to True.
	''' </summary>
	Protected PSTUnicodeFilePath As Boolean

	Public Sub New()
		VersionOffset = EndOfBaseOffset
		FlagOffset = VersionOffset + 1
		DLLFileNameOffset = FlagOffset + 1
		ReDim Bytes(45)
	End Sub

	''' <summary>
	''' Example: if DLLFileNameOffset were 22, the GUID would start at 36 for mspst.dll and at 40
	''' for any other DLL name.
	''' </summary>
	Protected ReadOnly Property MdbTypeGuidOffset As Integer
		Get
			If DLLFileName.Equals("mspst.dll", StringComparison.OrdinalIgnoreCase) Then
				Return DLLFileNameOffset + 14
			Else
				Return DLLFileNameOffset + 18
			End If
		End Get
	End Property

	Protected ReadOnly Property StoreResourceNameOffset As Integer
		Get
			If DLLFileName.Equals("mspst.dll", StringComparison.OrdinalIgnoreCase) Then
				Dim pathStart As Integer = DLLFileNameOffset + 14 + 16
				' Two zero bytes right after the GUID mark a Unicode path that starts after them;
				' otherwise the path starts one byte later.
				If Bytes(pathStart) + Bytes(pathStart + 1) = 0 Then
					PSTUnicodeFilePath = True
					Return pathStart + 2
				Else
					Return pathStart + 1
				End If
			Else
				' Skips the 18-byte name field, the 16-byte GUID and the 4-byte open flags.
				Return DLLFileNameOffset + 18 + 20
			End If
		End Get
	End Property

	Public Property version As Byte
		Get
			Return Bytes(EndOfBaseOffset)
		End Get
		Set(value As Byte)
			Bytes(EndOfBaseOffset) = value
		End Set
	End Property

	Public Property Flag As Byte
		Get
			Return Bytes(EndOfBaseOffset + 1)
		End Get
		Set(value As Byte)
			Bytes(EndOfBaseOffset + 1) = value
		End Set
	End Property

	Public Property DLLFileName As String
		Get
			If Bytes Is Nothing OrElse Bytes.Length = 0 Then
				Return ""
			Else
				Dim name As New StringBuilder()
				Dim index As Integer = DLLFileNameOffset
				Dim count As Integer = 0
				Do While Bytes(index) <> 0 AndAlso count < 18
					name.Append(Chr(Bytes(index)))
					index += 1
					count += 1
				Loop
				Return name.ToString()
			End If
		End Get
		Set(value As String)
			' Always writes a 14-byte zero-padded field without growing Bytes; a name that encodes
			' to more than 14 bytes makes BlockCopy throw.
			Dim padded(13) As Byte
			Dim nameBytes As Byte() = Encoding.Default.GetBytes(value)
			Buffer.BlockCopy(nameBytes, 0, padded, 0, nameBytes.Length)
			Buffer.BlockCopy(padded, 0, Bytes, DLLFileNameOffset, padded.Length)
		End Set
	End Property

	Public Property MDBTypeGuid As Guid
		Get
			Dim result As Guid
			Dim guidBytes(15) As Byte
			' Needs more than 16 bytes from the GUID offset; a shorter array reads as Guid.Empty.
			If Not (MdbTypeGuidOffset + 16 < Bytes.Length) Then
				result = Guid.Empty
			Else
				Buffer.BlockCopy(Bytes, MdbTypeGuidOffset, guidBytes, 0, 16)
				result = New Guid(guidBytes)
			End If
			Return result
		End Get
		Set(value As Guid)
			If Not (MdbTypeGuidOffset + 16 < Bytes.Length) Then
				Dim grown(MdbTypeGuidOffset + 16) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(value.ToByteArray(), 0, Bytes, MdbTypeGuidOffset, 16)
		End Set
	End Property

	Public Property MDBOpenFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS
		Get
			Dim flagBytes(3) As Byte
			' There is no length check here, so the four flag bytes must already exist after the
			' GUID.
			Buffer.BlockCopy(Bytes, MdbTypeGuidOffset + 16, flagBytes, 0, 4)
			Return CType(BitConverter.ToUInt32(flagBytes, 0), Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS)
		End Get
		Set(value As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS)
			If MdbTypeGuidOffset + 16 + 4 > Bytes.Length Then
				Dim grown(MdbTypeGuidOffset + 16 + 4) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(CUInt(value)), 0, Bytes, MdbTypeGuidOffset + 16, 4)
		End Set
	End Property

	Public ReadOnly Property MDBType As Mapi.NET.Enums.EntryIDStoreType
		Get
			Dim typeGuid As Guid = MDBTypeGuid
			If typeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePersonal Then
				Return Mapi.NET.Enums.EntryIDStoreType.PersonalStore
			ElseIf typeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePrivate Then
				Return Mapi.NET.Enums.EntryIDStoreType.PrivateStore
			ElseIf typeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePublic Then
				Return Mapi.NET.Enums.EntryIDStoreType.PublicStore
			Else
				Return Mapi.NET.Enums.EntryIDStoreType.Unknown
			End If
		End Get
	End Property

End Class
End Namespace
