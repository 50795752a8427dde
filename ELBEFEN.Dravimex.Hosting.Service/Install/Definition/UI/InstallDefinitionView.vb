' A designer-built control that pairs a folder tree with a source list and keeps both bound to one
' InstallDefinition. Setting InstallDefinition moves the content-invalidated subscription from the
' old definition to the new one. It also hands the definition to the tree and its Sources to the
' list. Folder-deleting and source-creating notices from the child controls are raised again as
' this control's own events through overridable On methods. The source-handler registration calls
' pass straight through to the source list.
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports System.IO
Imports ELBEFEN.Dravimex.Hosting.Service.Install
Imports System.ComponentModel
Imports ELBEFEN.Dravimex.Config
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition

Namespace Install.Definition.UI
    Public Class InstallDefinitionView

        Private _installDefinition As InstallDefinition

        Public Event InstallFolderDeleting As FolderTreeView.CancelDefinitionFolderEventHandler
        Public Event CreatingSource As SourceListControl.SourceEventHandler

        Public Sub New()

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' The child events are hooked once here, after InitializeComponent has created the
            ' child controls. They stay forwarded for the control's whole lifetime.
            AddHandler Me.FolderTree.InstallFolderDeleting, AddressOf FolderTree_InstallFolderDeleting
            AddHandler Me.SourceListView.CreatingSource, AddressOf SourceListView_CreatingSource
        End Sub

        ''' <summary>
        ''' These attributes hide the property from the property grid and from designer-generated
        ''' code, so the definition is set only at run time.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property InstallDefinition() As InstallDefinition
            Get
                Return Me._installDefinition
            End Get
            Set(ByVal value As InstallDefinition)
                ' Assigning the same instance again is ignored, which also avoids unhooking and
                ' rehooking the same handler.
                If (Me.InstallDefinition Is value) Then
                    Return
                End If
                If (Not (Me.InstallDefinition) Is Nothing) Then
                    ' The handler is removed from the old definition before the field changes, so
                    ' the old definition no longer triggers ResetContent on this view.
                    RemoveHandler Me._installDefinition.InstallContentInvalidated, AddressOf Me._installDefinition_InstallContentInvalidated
                End If
                Me._installDefinition = value
                If (Not (Me.InstallDefinition) Is Nothing) Then
                    AddHandler Me._installDefinition.InstallContentInvalidated, AddressOf Me._installDefinition_InstallContentInvalidated
                End If
                Me.FolderTree.InstallDefinition = Me.InstallDefinition
                If (Me.InstallDefinition Is Nothing) Then
                    ' With no definition, the list is cleared rather than left showing the
                    ' previous sources.
                    Me.SourceListView.Sources = Nothing
                Else
                    Me.SourceListView.Sources = Me.InstallDefinition.Sources
                End If
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property SelectedFolder() As DefinitionFolder
            Get
                Return Me.FolderTree.SelectedFolder
            End Get
        End Property

        Private Sub _installDefinition_InstallContentInvalidated(ByVal sender As Object, ByVal e As EventArgs)
            Me.ResetContent()
        End Sub

        Private Sub ResetContent()
            ' An invalidation raised by the definition is answered by resetting that same
            ' definition's content.
            Me.InstallDefinition.ResetContent()
        End Sub

        Private Sub FolderTree_InstallFolderDeleting(ByVal sender As Object, ByVal e As FolderTreeView.CancelDefinitionFolderEventArgs)
            Me.OnInstallFolderDeleting(e)
        End Sub

        ''' <summary>
        ''' This is Overridable so a derived view can handle the deletion notice before raising
        ''' InstallFolderDeleting to outside handlers, or instead of raising it.
        ''' </summary>
        Protected Overridable Sub OnInstallFolderDeleting(ByVal e As FolderTreeView.CancelDefinitionFolderEventArgs)
            RaiseEvent InstallFolderDeleting(Me, e)
        End Sub

        Private Sub SourceListView_CreatingSource(ByVal sender As Object, ByVal e As SourceListControl.SourceEventArgs)
            Me.OnCreatingSource(e)
        End Sub

        Protected Overridable Sub OnCreatingSource(ByVal e As SourceListControl.SourceEventArgs)
            RaiseEvent CreatingSource(Me, e)
        End Sub

        'Registers a callback delegate used to obtain a Source object for one of the registered source types
        Public Sub RegisterSourceHandler(ByVal sourceType As Type, ByVal name As String, ByVal displayImage As Image, ByVal attachSourceCallback As SourceListControl.AttachSourceHandler)
            Me.SourceListView.RegisterSourceHandler(sourceType, name, displayImage, attachSourceCallback)
        End Sub

        'Registers the file source type and hooks up its handler
        Public Sub RegisterStandardFileSourceHandler()
            Me.SourceListView.RegisterStandardFileSourceHandler()
        End Sub

        'Registers the folder source type and hooks up its handler
        Public Sub RegisterStandardFolderSourceHandler()
            Me.SourceListView.RegisterStandardFolderSourceHandler()
        End Sub

        'Registers the zip source type and hooks up its handler
        Public Sub RegisterStandardZipFileSourceHandler()
            Me.SourceListView.RegisterStandardZipFileSourceHandler()
        End Sub

    End Class
End Namespace
