Imports System.IO
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition
Imports ELBEFEN.Dravimex.Coms.Serialization
Imports ELBEFEN.Dravimex.NZip

Namespace Install.Container
    ''' <summary>
    ''' The package's deployment instructions: the install folder tree with each item's settings.
    ''' The tree is kept in the entry header, so it is read with the container's entries.
    ''' </summary>
    Public Class InstallDefinitionEntry
        Inherits NZipEntry

        Protected SerializationVersion As Int32
        Private _deploymentFolder As DefinitionFolder

        'Deserialization Constructor
        Protected Sub New()
        End Sub

        Public Sub New(ByVal deploymentFolder As DefinitionFolder)
            _deploymentFolder = deploymentFolder
            Me.StorageProviders.Add(New ComsCompressionStorageProvider())
            Me.SerializationVersion = Me.CurrentImplementationVersion
        End Sub

        Protected Overridable ReadOnly Property CurrentImplementationVersion() As Int32
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property DeploymentFolder() As DefinitionFolder
            Get
                Return _deploymentFolder
            End Get
        End Property

        ''' <summary>
        ''' Adds the entry to the container; it has no data of its own.
        ''' </summary>
        Friend Sub WriteToContainer(ByVal container As InstallContainer)
            Using Me.WriteDataStream(container)
            End Using
        End Sub

        Protected Overrides Sub OnSerialize(ByVal container As NZipContainer, ByVal stream As Stream)
            InstallerUtils.WriteSerializeVersion(stream, Me.SerializationVersion)
            Dim writer As New Global.ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter(stream)
            writer.WriteSerializableAbstractObject(_deploymentFolder)
            stream.Flush()
        End Sub

        Protected Overrides Sub OnDeserialize(ByVal stream As Stream)
            Me.SerializationVersion = InstallerUtils.ReadSerializeVersion(stream)
            Dim reader As New Global.ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader(stream)
            _deploymentFolder = reader.ReadSerializableAbstractObject(Of DefinitionFolder)()
        End Sub

    End Class
End Namespace
