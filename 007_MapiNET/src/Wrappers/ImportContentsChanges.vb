Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Sub_Structures

Namespace Wrappers
    ''' <summary>
    ''' The managed contents importer that IExchangeExportChanges.Config / ConfigForSelectiveSync
    ''' hand to the exporter: native MAPI calls back into it through COM interop for every change.
    ''' Each change is passed on to the matching event; a message change nobody takes is ignored.
    ''' </summary>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class ImportContentsChanges
        Implements COM.IExchangeImportContentsChanges

        ''' <summary>
        ''' Returned by every callback except ImportMessageChange, so deletions, moves, read states
        ''' and state updates are always reported as accepted.
        ''' </summary>
        Private Const S_OK As Integer = 0
        ''' <summary>
        ''' The default answer for a message change. It tells the exporter that the change was not
        ''' taken.
        ''' </summary>
        Private Const SYNC_E_IGNORE As Integer = &H80040801

        ''' <summary>
        ''' Both message and result are ByRef. A handler can therefore supply the IMessage the
        ''' exporter should fill and replace the default result.
        ''' </summary>
        Public Delegate Sub MessageChangeHandler(propCount As UInteger, changes As IntPtr, flags As Flags.ICS_Flags, ByRef message As COM.IMessage, ByRef result As HResult)

        Public Event MessageChange As MessageChangeHandler
        Public Event MessageDeletion(flags As Enums.ICS_DeletionFlags, srcEntries As LPEidList)
        Public Event PerUserReadStateChange(count As UInteger, readState As LPReadStates)
        Public Event MessageMove(srcFolderSK As Byte(), srcMsgSK As Byte(), pclMessage As Byte(), dstMsgSK As Byte(), dstChangeNum As Byte())
        Public Event StateUpdated(stream As COM.IStream)

        ''' <summary>
        ''' Gives no error detail: er is set to Nothing and success is returned.
        ''' </summary>
        Public Function GetLastError(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult Implements COM.IExchangeImportContentsChanges.GetLastError
            er = Nothing
            Return S_OK
        End Function

        ''' <summary>
        ''' The stream given at configuration is neither read nor kept.
        ''' </summary>
        Public Function Config(stream As COM.IStream, flagZeroUnused As UInteger) As HResult Implements COM.IExchangeImportContentsChanges.Config
            Return S_OK
        End Function

        ''' <summary>
        ''' Hands the sync-state stream to subscribers, who must read it during the event if they
        ''' want to persist it.
        ''' </summary>
        Public Function UpdateState(stream As COM.IStream) As HResult Implements COM.IExchangeImportContentsChanges.UpdateState
            RaiseEvent StateUpdated(stream)
            Return S_OK
        End Function

        Public Function ImportMessageChange(propCount As UInteger, changes As IntPtr, flags As Flags.ICS_Flags, ByRef message As COM.IMessage) As HResult Implements COM.IExchangeImportContentsChanges.ImportMessageChange
            ' Starts at SYNC_E_IGNORE. When no handler is attached, RaiseEvent does nothing and
            ' the exporter is told to skip the change.
            Dim result As HResult = SYNC_E_IGNORE
            RaiseEvent MessageChange(propCount, changes, flags, message, result)
            Return result
        End Function

        Public Function ImportMessageDeletion(flags As Enums.ICS_DeletionFlags, srcEntries As LPEidList) As HResult Implements COM.IExchangeImportContentsChanges.ImportMessageDeletion
            RaiseEvent MessageDeletion(flags, srcEntries)
            Return S_OK
        End Function

        Public Function ImportPerUserReadStateChange(count As UInteger, readState As LPReadStates) As HResult Implements COM.IExchangeImportContentsChanges.ImportPerUserReadStateChange
            RaiseEvent PerUserReadStateChange(count, readState)
            Return S_OK
        End Function

        Public Function ImportMessageMove(srcFolderSkLen As UInteger, srcFolderSK() As Byte, srcMsgSkLen As UInteger, srcMsgSk() As Byte, pclMessageLen As UInteger, pclMessage() As Byte, dstMsgSkLen As UInteger, dstMsgSk() As Byte, dstChangeNumLen As UInteger, dstChangeNum() As Byte) As HResult Implements COM.IExchangeImportContentsChanges.ImportMessageMove
            ' The length arguments are dropped; subscribers get only the arrays.
            RaiseEvent MessageMove(srcFolderSK, srcMsgSk, pclMessage, dstMsgSk, dstChangeNum)
            Return S_OK
        End Function
    End Class
End Namespace
