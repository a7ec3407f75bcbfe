' Provides a common cmdlet base that, before any record is processed, warns when the license is
' reported expired and can force verbose output on by writing to both the bound parameters and the
' command runtime. Derived cmdlets read and change the shared settings object and may call
' CheckServiceStatus to warn when the sync service is not running. Forcing verbose through the
' constructor runs the property setter, and BeginProcessing applies it again unless the caller
' bound -Verbose.
Imports System.ServiceProcess
Imports System.Management.Automation

Imports ServiceSettings

Public MustInherit Class BaseCmdlet
    Inherits PSCmdlet

    ''' <summary>
    ''' Each cmdlet instance creates its own settings object, and derived cmdlets change values on
    ''' it in ProcessRecord.
    ''' </summary>
    Protected settings As New SyncServiceSettings

    Private _forceVerbose As Boolean
    Friend Property ForceVerbose As Boolean
        Get
            Return _forceVerbose
        End Get
        Set(value As Boolean)
            _forceVerbose = value
            ' Verbose is set both in BoundParameters and through the runtime's non-public Verbose
            ' property. The reflection call throws if the runtime type has no such property. A
            ' -Verbose the user passed is left as given when forcing.
            If _forceVerbose AndAlso Not MyInvocation.BoundParameters.ContainsKey("Verbose") Then
                MyInvocation.BoundParameters("Verbose") = True
                Me.CommandRuntime.GetType.GetProperty("Verbose", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Me.CommandRuntime, True)
            ElseIf Not _forceVerbose Then
                ' Turning forcing off writes False over any -Verbose the caller passed.
                MyInvocation.BoundParameters("Verbose") = False
                Me.CommandRuntime.GetType.GetProperty("Verbose", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Me.CommandRuntime, False)
            End If
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ForceVerbose As Boolean)
        Me.ForceVerbose = ForceVerbose
    End Sub

    Protected Overrides Sub BeginProcessing()
        Loader.bf(False)

        If Loader.IsExpired Then
            WriteWarning("The currently installed license has expired.  Unlicensed and/or expired versions of SuperExMerge allow for only one sync task at a time.")
        End If

        ' Reapplies forced verbose at the start of processing, again leaving a caller-supplied
        ' -Verbose untouched.
        If Me.ForceVerbose Then
            If Not MyInvocation.BoundParameters.ContainsKey("Verbose") Then
                MyInvocation.BoundParameters("Verbose") = True
                Me.CommandRuntime.GetType.GetProperty("Verbose", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Me.CommandRuntime, True)
            End If
        End If
    End Sub


    Protected Sub CheckServiceStatus()

        Try
            'Check to see if we're running under a debugger/manual on the console...
            If Process.GetProcessesByName("UserModeSyncEngine").Any() Then Exit Sub

            Using sc As New ServiceController("SuperExMerge")
                If sc.Status <> ServiceControllerStatus.Running Then
                    WriteWarning("The SuperExMerge service is not currently running.  Tasks added to the task queue will not be processed until the service is started.")
                    WriteWarning("Use Start-SyncService to start the SuperExMerge service")
                End If
            End Using

        Catch ex As Exception
            ' Any failure, such as the service not being installed, is reported as a warning
            ' rather than stopping the cmdlet.
            WriteWarning("The SuperExMerge service could not be found or has issues.  A re-install may be necessary.  Tasks added to the task queue will not start unless the service is installed and running.")
        End Try
    End Sub


End Class
