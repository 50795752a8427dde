Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Coms.Serialization

Namespace Install.Definition
    ''' <summary>
    ''' One file of a package definition: the file-level half of DefinitionFolder. Its own settings
    ''' fall back to the inherited package's file, and its effective values consult the parent
    ''' folder the same way a folder's do.
    ''' </summary>
    Public Class DefinitionFile
        Inherits File

        ''' <summary>
        ''' Raised by CheckDeploymentActionChanged only when the effective action, after inherited
        ''' file and parent are applied, differs from the value cached in _finalDeployAction.
        ''' Setting this file's own value is not enough on its own to raise it.
        ''' </summary>
        Public Event DeploymentActionChanged As EventHandler
        Public Event InstallModeChanged As EventHandler

        ''' <summary>
        ''' AddSource fills this list during a merge, and ClearSources empties it. A non-empty list
        ''' is one of the two things IsSupported accepts.
        ''' </summary>
        Private _sourceFiles As List(Of File)                              ' Source files this file comes from (when merging sources)
        Private _source As Source                                          ' The source whose content is packaged for this file
        ''' <summary>
        ''' When this file's own setting is Default, BaseDeploymentAction and BaseInstallMode fall
        ''' back to this file's values. Those fall back the same way, so the lookup can run through
        ''' several inherited files.
        ''' </summary>
        Private _inheritedFile As DefinitionFile

        ''' <summary>
        ''' _deployAction and _installMode hold only this file's own setting, with Default meaning
        ''' unset. The _final fields cache the last effective value reported, so the Check methods
        ''' raise an event only on a real change.
        ''' </summary>
        Private _deployAction As DeploymentActions
        Private _finalDeployAction As DeploymentActions
        Private _installMode As InstallIncludeModes
        Private _finalInstallMode As InstallIncludeModes

        Protected Friend Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

#Region " Serialization "

        ''' <summary>
        ''' Only the own settings are written, never the effective values. The order, action then
        ''' mode, must match OnDeserialize.
        ''' </summary>
        Protected Overrides Sub OnSerialize(ByVal writer As ISerializationWriter)
            MyBase.OnSerialize(writer)
            writer.WriteEnumValue(_deployAction)
            writer.WriteEnumValue(_installMode)
        End Sub

        Protected Overrides Sub OnDeserialize(ByVal reader As ISerializationReader)
            MyBase.OnDeserialize(reader)
            _deployAction = reader.ReadEnumValue(Of DeploymentActions)()
            _installMode = reader.ReadEnumValue(Of InstallIncludeModes)()
        End Sub

        ''' <summary>
        ''' Seeds the caches with the effective values as they stand after loading, so a later Check
        ''' raises no change event for a value that was only read.
        ''' </summary>
        Protected Friend Overrides Sub OnDeserialized()
            _finalDeployAction = DeploymentAction
            _finalInstallMode = InstallMode
            MyBase.OnDeserialized()
        End Sub

#End Region

#Region " Copy "

        ''' <summary>
        ''' Takes the base values, meaning the own value or else the inherited one, so inherited
        ''' settings are flattened into the copy's own fields. The copy gets no inherited file,
        ''' sources or parent, and its caches are computed while it has no parent.
        ''' </summary>
        Private Function CreateShallowCopy() As DefinitionFile
            Dim file As New DefinitionFile(Name)
            file.LastWriteTime = LastWriteTime
            file._deployAction = BaseDeploymentAction
            file._finalDeployAction = file.DeploymentAction
            ' Example: own mode Default and inherited file's own mode Exclude gives the copy
            ' _installMode = Exclude. HasChangesFromDefaults is then True on the copy, though it
            ' is False on the original.
            file._installMode = BaseInstallMode
            file._finalInstallMode = file.InstallMode
            Return file
        End Function

        ''' <summary>
        ''' CreateInstallCopy and CreateStorageCopy both return the same shallow copy.
        ''' </summary>
        Friend Function CreateInstallCopy() As DefinitionFile
            Return CreateShallowCopy()
        End Function

        Friend Function CreateStorageCopy() As DefinitionFile
            Return CreateShallowCopy()
        End Function

        Friend Function HasChangesFromDefaults() As Boolean
            ' Looks only at the own fields, so a file whose settings all come from an inherited
            ' file reports no changes.
            Return _deployAction <> DeploymentActions.Default OrElse _installMode <> InstallIncludeModes.Default
        End Function

#End Region

#Region " Properties "

        Public Shadows Property Parent() As DefinitionFolder
            Get
                ' CType throws InvalidCastException if the base parent is a folder of some other
                ' type.
                Return CType(MyBase.Parent, DefinitionFolder)
            End Get
            Set(ByVal value As DefinitionFolder)
                MyBase.Parent = value
            End Set
        End Property

        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.Category("Item Info")> _
        Public ReadOnly Property IsInherited() As Boolean
            Get
                Return _inheritedFile IsNot Nothing
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property InheritedFile() As DefinitionFile
            Get
                Return _inheritedFile
            End Get
        End Property

        Friend Sub SetInheritedFile(ByVal inheritedFile As DefinitionFile)
            _inheritedFile = inheritedFile
        End Sub

        <System.ComponentModel.Category("(Install Settings)")> _
        <System.ComponentModel.Description(UI.UISettings.DeploymentActionDescription)> _
        Public Overridable Property DeploymentAction() As DeploymentActions
            Get
                ' Same precedence as DefinitionFolder.DeploymentAction.
                Dim parentAction As DeploymentActions = DeploymentActions.Default
                ' Parent.DeploymentAction is resolved up its own chain first, so the file combines
                ' its base value with the folder tree's effective action.
                If Parent IsNot Nothing Then parentAction = Parent.DeploymentAction
                Return DeploymentActionUtil.GetFinalAction(BaseDeploymentAction, parentAction)
            End Get
            Set(ByVal value As DeploymentActions)
                ' Compares with the own value, not the effective one. Setting Default on a file
                ' that already holds Default does nothing, even when its effective action differs.
                If _deployAction <> value Then
                    _deployAction = value
                    CheckDeploymentActionChanged()
                    OnChanged()
                End If
            End Set
        End Property

        Private ReadOnly Property BaseDeploymentAction() As DeploymentActions
            Get
                ' A non-Default own value wins. Otherwise the inherited chain is walked, and
                ' Default at the end means no file in the chain set it.
                If _deployAction <> DeploymentActions.Default Then Return _deployAction
                If _inheritedFile IsNot Nothing Then Return _inheritedFile.BaseDeploymentAction
                Return DeploymentActions.Default
            End Get
        End Property

        ''' <summary>
        ''' Under the ComponentModel ShouldSerialize/Reset naming pattern, a property grid shows the
        ''' value as changed only when the own value is not Default, and Reset returns it to
        ''' Default.
        ''' </summary>
        Protected Function ShouldSerializeDeploymentAction() As Boolean
            Return _deployAction <> DeploymentActions.Default
        End Function

        Protected Sub ResetDeploymentAction()
            Me.DeploymentAction = DeploymentActions.Default
        End Sub

        Friend Sub CheckDeploymentActionChanged()
            ' Recomputes the effective action and raises the event only if it differs from the
            ' cache. Repeated calls, such as after a parent change, therefore raise no duplicate
            ' events.
            Dim action As DeploymentActions = Me.DeploymentAction
            If action <> _finalDeployAction Then
                _finalDeployAction = action
                RaiseEvent DeploymentActionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        <System.ComponentModel.Category("(Install Settings)")> _
        <System.ComponentModel.Description(UI.UISettings.InstallModeDescription)> _
        Public Property InstallMode() As InstallIncludeModes
            Get
                ' Same precedence as DefinitionFolder.InstallMode: an excluded parent forces Exclude.
                Dim parentMode As InstallIncludeModes = InstallIncludeModes.Default
                If Parent IsNot Nothing Then
                    parentMode = Parent.InstallMode
                    ' Examples: parent Exclude and own Include gives Exclude. Parent Include and
                    ' own Default gives Include. No parent, own Default and inherited Exclude
                    ' gives Exclude.
                    If parentMode = InstallIncludeModes.Exclude Then Return InstallIncludeModes.Exclude
                End If
                Dim baseMode As InstallIncludeModes = Me.BaseInstallMode
                If baseMode <> InstallIncludeModes.Default Then Return baseMode
                Return parentMode
            End Get
            Set(ByVal value As InstallIncludeModes)
                If _installMode <> value Then
                    _installMode = value
                    ' Including a file under an excluded folder includes the folders above it.
                    If _installMode = InstallIncludeModes.Include AndAlso Parent IsNot Nothing Then
                        ' This runs before CheckInstallModeChanged, so the effective mode
                        ' recomputed there already sees the folders above made included.
                        Parent.EnsureParentInclude()
                    End If
                    CheckInstallModeChanged()
                    OnChanged()
                End If
            End Set
        End Property

        Private ReadOnly Property BaseInstallMode() As InstallIncludeModes
            Get
                ' Same fallback as BaseDeploymentAction: own value, then the inherited chain, then
                ' Default.
                If _installMode <> InstallIncludeModes.Default Then Return _installMode
                If _inheritedFile IsNot Nothing Then Return _inheritedFile.BaseInstallMode
                Return InstallIncludeModes.Default
            End Get
        End Property

        Protected Function ShouldSerializeInstallMode() As Boolean
            Return _installMode <> InstallIncludeModes.Default
        End Function

        Protected Sub ResetInstallMode()
            Me.InstallMode = InstallIncludeModes.Default
        End Sub

        Friend ReadOnly Property InternalInstallMode() As InstallIncludeModes
            Get
                ' The raw own value, Default when unset, with no inherited file or parent applied,
                ' unlike InstallMode.
                Return _installMode
            End Get
        End Property

        Private Sub CheckInstallModeChanged()
            Dim value As InstallIncludeModes = Me.InstallMode
            If value <> _finalInstallMode Then
                _finalInstallMode = value
                RaiseEvent InstallModeChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Friend Sub InternalParentInstallModeChanged()
            ' Only rechecks the effective mode. If this file's own Include or Exclude still
            ' decides the result after the parent's change, no event fires.
            CheckInstallModeChanged()
        End Sub

        Protected Overrides Sub OnParentChanged()
            ' Both getters consult Parent, so moving the file to another folder can change both
            ' effective values.
            MyBase.OnParentChanged()
            CheckDeploymentActionChanged()
            CheckInstallModeChanged()
        End Sub

#End Region

#Region " Sources "

        ''' <summary>
        ''' The source that supplies this file's content when a package is made; the last source
        ''' merged in wins.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Source() As Source
            Get
                Return _source
            End Get
        End Property

        Friend Sub AddSource(ByVal sourceFile As File, ByVal source As Source)
            If _sourceFiles Is Nothing Then _sourceFiles = New List(Of File)
            ' Sources are appended in merge order. _source and LastWriteTime are overwritten on
            ' each call, so when two sources supply the same file, the later one gives both the
            ' content and the time.
            _sourceFiles.Add(sourceFile)
            _source = source
            LastWriteTime = sourceFile.LastWriteTime
        End Sub

        Friend Sub ClearSources()
            If _sourceFiles IsNot Nothing Then _sourceFiles.Clear()
            _source = Nothing
            ' The inherited link is cleared too, so IsSupported stays False until a merge or
            ' SetInheritedFile supplies one again. The own settings in _deployAction and
            ' _installMode are kept.
            _inheritedFile = Nothing
        End Sub

        ''' <summary>
        ''' A file survives pruning while a source or an inherited package still holds it.
        ''' </summary>
        Friend ReadOnly Property IsSupported() As Boolean
            Get
                ' Own settings do not count: a file that has settings but neither a source nor an
                ' inherited file is not supported.
                Return (_sourceFiles IsNot Nothing AndAlso _sourceFiles.Count > 0) OrElse _inheritedFile IsNot Nothing
            End Get
        End Property

#End Region

    End Class
End Namespace
