Namespace Install
    ''' <summary>
    ''' What Installer.InitiateInstall is to install and how. An unset TargetServiceExe means the
    ''' running program's executable; an unset LogFilePath is filled in with the default install log.
    ''' </summary>
    Public Class InstallerOptions

        Private _installID As String
        Private _installPackageFilePath As String
        Private _targetServiceExe As String
        Private _tempInstallFolder As String
        Private _logFilePath As String
        Private _deleteInstallPackageFile As Boolean
        Private _restartUIAfterInstall As Boolean
        Private _allowSourceProcessShutdown As Boolean

        ''' <summary>
        ''' Only the ID and package path are set here. Every other path stays Nothing and every
        ''' Boolean option False until assigned.
        ''' </summary>
        Public Sub New(ByVal installID As String, ByVal installPackageFilePath As String)
            _installID = installID
            _installPackageFilePath = installPackageFilePath
        End Sub

        Public Property InstallID() As String
            Get
                Return _installID
            End Get
            Set(ByVal value As String)
                _installID = value
            End Set
        End Property

        Public Property InstallPackageFilePath() As String
            Get
                Return _installPackageFilePath
            End Get
            Set(ByVal value As String)
                _installPackageFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing and empty string both count as unset. In that case the entry assembly's location
        ''' is computed on each read and never stored. GetEntryAssembly returns Nothing when managed
        ''' code is hosted from unmanaged code; then the unset value itself comes back.
        ''' </summary>
        Public Property TargetServiceExe() As String
            Get
                If String.IsNullOrEmpty(_targetServiceExe) AndAlso Reflection.Assembly.GetEntryAssembly() IsNot Nothing Then
                    Return Reflection.Assembly.GetEntryAssembly().Location
                End If
                Return _targetServiceExe
            End Get
            Set(ByVal value As String)
                _targetServiceExe = value
            End Set
        End Property

        ''' <summary>
        ''' No fallback is applied here; reads Nothing until a value is assigned.
        ''' </summary>
        Public Property TempInstallFolder() As String
            Get
                Return _tempInstallFolder
            End Get
            Set(ByVal value As String)
                _tempInstallFolder = value
            End Set
        End Property

        ''' <summary>
        ''' The getter applies no default of its own, unlike TargetServiceExe, so it reads Nothing
        ''' until a value is assigned.
        ''' </summary>
        Public Property LogFilePath() As String
            Get
                Return _logFilePath
            End Get
            Set(ByVal value As String)
                _logFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' Starts False.
        ''' </summary>
        Public Property DeleteInstallPackageFile() As Boolean
            Get
                Return _deleteInstallPackageFile
            End Get
            Set(ByVal value As Boolean)
                _deleteInstallPackageFile = value
            End Set
        End Property

        Public Property RestartUIAfterInstall() As Boolean
            Get
                Return _restartUIAfterInstall
            End Get
            Set(ByVal value As Boolean)
                _restartUIAfterInstall = value
            End Set
        End Property

        Public Property AllowSourceProcessShutdown() As Boolean
            Get
                Return _allowSourceProcessShutdown
            End Get
            Set(ByVal value As Boolean)
                _allowSourceProcessShutdown = value
            End Set
        End Property

    End Class
End Namespace
