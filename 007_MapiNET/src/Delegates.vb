' Delegate whose parameters and result match the GetLastError method of the COM interfaces.
Imports Mapi.NET.Structs

Public Module Delegates
    Public Delegate Function D_GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As Wrappers.MapiError) As HResult
End Module
