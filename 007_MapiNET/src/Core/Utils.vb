Imports Mapi.NET.Structs

Namespace Utils
    ''' <summary>
    ''' Process-wide MAPI state: the buffer and interface trackers, the settings, and the per-thread
    ''' MAPIInitialize / MAPIUninitialize pairing.
    ''' </summary>
    Public Module Utils
        Friend ReadOnly MapiBuffers As New BufferManager
        Public ReadOnly Settings As New ComponentModel.MapiSettings

        <ThreadStatic> Private _initCount As Integer

        ''' <summary>
        ''' Initializes MAPI on the calling thread (with multithreaded notifications unless False
        ''' is passed). Each call is matched by one Uninitialize.
        ''' </summary>
        Public Sub Initialize(Optional multithreadNotifications As Boolean = True)
            Dim hr As HResult
            If multithreadNotifications Then
                hr = Unmanaged.__.MapiInit(New MAPIINIT_0 With {.ulVersion = 0, .ulFlags = 1})
            Else
                hr = Unmanaged.__.MapiInit()
            End If
            If Not hr.Success Then Throw hr.Exception(Nothing, "MAPIInitialize failed")
            _initCount += 1
        End Sub

        ''' <summary>
        ''' Uninitializes MAPI on the calling thread: every initialization of the thread, or (given
        ''' False) only the last one.
        ''' </summary>
        Public Sub Uninitialize(Optional allOfThread As Boolean = True)
            Do While _initCount > 0
                _initCount -= 1
                Unmanaged.__.MapiUninit()
                If Not allOfThread Then Exit Do
            Loop
        End Sub
    End Module
End Namespace
