' Opens an NZip-based package that holds the deployment definition and the files to deploy, and
' gives typed access to its key entries. The constructor registers the entry types and the
' compression storage provider with the base container before anything is read through Entries.
' The main service executable entry and the definition entry are each found by scanning Entries
' for the first entry of that type and caching it. The deployment folder tree is then taken from
' the definition entry.
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition
Imports ELBEFEN.Dravimex.NZip
Imports ELBEFEN.Dravimex.Config
Imports System.IO

Namespace Install.Container
    'Contains the deployment instructions and the deployed files 
    Public Class InstallContainer
        Inherits NZipContainer

        ''' <summary>
        ''' These hold the cached results of the entry scans. They stay Nothing while no matching
        ''' entry exists, so in that case the scan repeats on every access.
        ''' </summary>
        Private _mainServiceExeEntry As MainServiceExeFileEntry
        Private _deploymentInstrEntry As InstallDefinitionEntry

        Public Sub New(ByVal stream As System.IO.Stream, ByVal mode As ELBEFEN.Dravimex.NZip.NZipContainer.OpenModes)
            MyBase.New(stream, mode)

            'Register the file classes
            Me.RegisterEntryType(GetType(MainServiceExeFileEntry))
            Me.RegisterEntryType(GetType(InstallFileEntry))
            Me.RegisterEntryType(GetType(InstallDefinitionEntry))

            'Register the required compression provider
            Me.RegisterStorageProviderType(GetType(ComsCompressionStorageProvider))
        End Sub

        Public ReadOnly Property MainServiceEntry() As MainServiceExeFileEntry
            Get
                If (Me._mainServiceExeEntry Is Nothing) Then
                    For Each entry As NZipEntry In Me.Entries
                        If (TypeOf entry Is MainServiceExeFileEntry) Then
                            Me._mainServiceExeEntry = CType(entry, MainServiceExeFileEntry)
                            Exit For
                        End If
                    Next
                End If
                Return Me._mainServiceExeEntry
            End Get
        End Property

        Private ReadOnly Property DeploymentInstructionEntry() As InstallDefinitionEntry
            Get
                'Retrieve the common deployment instructions
                If (Me._deploymentInstrEntry Is Nothing) Then
                    For Each entry As NZipEntry In Me.Entries
                        If (TypeOf entry Is InstallDefinitionEntry) Then
                            Me._deploymentInstrEntry = CType(entry, InstallDefinitionEntry)
                            Exit For
                        End If
                    Next
                End If
                Return Me._deploymentInstrEntry
            End Get
        End Property

        Public ReadOnly Property DeploymentFolder() As DefinitionFolder
            Get
                ' A package with no definition entry yields Nothing here rather than an exception,
                ' so callers must check the result before walking the folder tree.
                If (Not DeploymentInstructionEntry Is Nothing) Then
                    Return DeploymentInstructionEntry.DeploymentFolder
                End If
                Return Nothing
            End Get
        End Property

    End Class


End Namespace
