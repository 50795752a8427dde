' Runs an application host as a Windows service. The constructor taking a description names the
' service from its ServiceInfo, logs the initialization, creates the host and routes its log
' events into HostServiceLog. OnStart and OnStop log a line and then start or stop that host; the
' parameterless constructor creates no host. InitializeComponent runs first in both constructors,
' setting CanShutdown and a default name, which the description's name then replaces.
Imports System.ServiceProcess

Namespace ServiceProcess
    Friend Class BaseService
        Inherits ServiceBase

#Region " New "

        Public Sub New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal appDescr As RadixApplicationDescription)
            InitializeComponent()

            Me.ServiceName = appDescr.ServiceInfo.ServiceName

            HostServiceLog.Instance.Write(Logging.LogEntryTypes.Log_Info, String.Format("Initializing service {0}", ServiceName))

            _appHost = appDescr.CreateApplicationHost
            AddHandler _appHost.LogEvent, AddressOf _appHost_LogEvent

        End Sub

#End Region

#Region " LogEvent "

        ''' <summary>
        ''' Maps event log entry types to log levels: Error and FailureAudit become errors, Warning
        ''' becomes a warning, and every other type, SuccessAudit included, is logged as
        ''' information.
        ''' </summary>
        Private Sub _appHost_LogEvent(ByVal message As String, ByVal type As System.Diagnostics.EventLogEntryType)

            Select Case type

                Case EventLogEntryType.Error, EventLogEntryType.FailureAudit
                    HostServiceLog.Instance.Write(Dravimex.Logging.LogEntryTypes.Log_Error, message)

                Case EventLogEntryType.Warning
                    HostServiceLog.Instance.Write(Dravimex.Logging.LogEntryTypes.Log_Warning, message)

                Case Else
                    HostServiceLog.Instance.Write(Dravimex.Logging.LogEntryTypes.Log_Info, message)

            End Select

        End Sub

#End Region

#Region " OnStart "

        Protected Overrides Sub OnStart(ByVal args() As String)
            HostServiceLog.Instance.Write(Dravimex.Logging.LogEntryTypes.Log_Info, String.Format("Starting service {0}", Me.ServiceName))
            _appHost.Start()
        End Sub

#End Region

#Region " OnStop "

        Protected Overrides Sub OnStop()
            HostServiceLog.Instance.Write(Dravimex.Logging.LogEntryTypes.Log_Info, String.Format("Stopping service {0}", Me.ServiceName))
            _appHost.Stop()
        End Sub

#End Region

#Region " Fields "

        Private _appHost As AppHost.ApplicationHost

#End Region

#Region " Dispose "

        ''' <summary>
        ''' Disposes the designer components only on explicit disposal, then lets ServiceBase
        ''' release its own resources; the application host is not disposed here.
        ''' </summary>
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Component Designer generated code "

        'Required by the Component Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Component Designer
        'It can be modified using the Component Designer.  
        'Do not modify it using the code editor.
        Private Sub InitializeComponent()
            Me.CanShutdown = True
            Me.ServiceName = "BaseService"
        End Sub

#End Region

    End Class
End Namespace
