' Describes a PST file store for serialization and logging. ToStream writes the base descriptor
' fields first and then the file's full path and CreateIfNotExist. LoadFromStream reads them back
' in that same order, so the two must change together. The password goes into the inherited Creds
' under a fixed user name.
Imports System.IO

Public Class PstDescriptor : Inherits StoreDescriptor
    Private _logFileName As String
    Public Property PSTFile As FileInfo
    ''' <summary>
    ''' This setter writes into the existing Creds object, so Creds must be assigned before it runs.
    ''' </summary>
    Public WriteOnly Property Password As String
        Set(value As String)
            Creds.Username = "PSTFilePassword"
            Creds.Password = value
        End Set
    End Property
    Public Property CreateIfNotExist As Boolean = True

    Public Overrides ReadOnly Property LogFileName As String
        Get
            ' The name is built once from PSTFile.Name, with each invalid file-name character
            ' replaced by "_", and then cached. A later change to PSTFile does not change it.
            If String.IsNullOrEmpty(_logFileName) Then
                Dim RetVal As New Text.StringBuilder
                For Each c In PSTFile.Name
                    If Path.GetInvalidFileNameChars().Contains(c) Then
                        RetVal.Append("_")
                    Else
                        RetVal.Append(c)
                    End If
                Next
                _logFileName = RetVal.ToString
            End If
            Return _logFileName
        End Get
    End Property
    Protected Overrides Sub SetDescriptorVersion(value As Single)
        _descriptorVersion = 1.0
    End Sub

    Public Overrides Function ToStream(stm As System.IO.Stream) As Integer
        Dim start = stm.Position
        MyBase.ToStream(stm)
        Dim bw As New System.IO.BinaryWriter(stm)
        bw.Write(PSTFile.FullName)
        bw.Write(CreateIfNotExist)
        ' The count runs from the starting position, so it includes the base fields, and the
        ' stream must support Position.
        Return stm.Position - start
    End Function

    Public Overrides Function ToStream() As System.IO.MemoryStream
        Dim RetVal As New MemoryStream
        ToStream(RetVal)
        RetVal.Position = 0
        Return RetVal
    End Function

    Public Overrides Function LoadFromStream(stm As System.IO.Stream) As Integer
        Dim start = stm.Position
        MyBase.LoadFromStream(stm)
        Dim br As New System.IO.BinaryReader(stm)
        PSTFile = New FileInfo(br.ReadString())
        CreateIfNotExist = br.ReadBoolean
        Return stm.Position - start
    End Function

    Public Overrides Function ToString() As String
        Return PSTFile.FullName
    End Function
End Class
