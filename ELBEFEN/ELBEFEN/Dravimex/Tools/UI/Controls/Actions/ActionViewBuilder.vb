' Builds and maintains a tree of view items, each pairing a view component with an action view
' definition, and keeps them in step with a host and a set of action subjects. Setting
' ActionViewProvider clears the old items and calls the derived OnBuildViewComponents, which
' registers items through RegisterViewItem; setting ViewHost unhosts them and hosts them again.
' Subjects come either directly or from an IActionSubjectProvider and are copied into an array
' snapshot; every change is pushed down the item tree so each item reconfigures. Items run their
' action through OnPerformAction, after which all items are reconfigured.
Option Explicit On 
Option Strict On

Imports System.Collections.ObjectModel

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public MustInherit Class ActionViewBuilder
        Implements IActionViewBuilder

        ''' <summary>
        ''' Owner of the view components; items configure themselves only while this is not Nothing.
        ''' </summary>
        Private _host As Object

        Private _actionViewProvider As ActionViewProvider

        ''' <summary>
        ''' Top-level items only; child items are held by their parent ViewItem.
        ''' </summary>
        Private _viewItems As List(Of ViewItem)

        ''' <summary>
        ''' Array snapshot of the current subjects, or Nothing when there are none.
        ''' </summary>
        Private _subjects As System.Collections.ICollection

        Private _subjectProvider As IActionSubjectProvider

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(ByVal host As Object)
            Me._host = host
            Me._viewItems = New List(Of ViewItem)
        End Sub


#Region "Properties"

#Region "Host"
        Public Property ViewHost() As Object Implements IActionViewBuilder.ViewHost
            Get
                Return Me._host
            End Get
            Set(ByVal value As Object)
                ' Order matters: derived code unhosts against the old host before it is replaced,
                ' then hosts against the new one, and only then do items reconfigure. Assigning
                ' the same reference does nothing.
                If Not Object.ReferenceEquals(value, Me.ViewHost) Then
                    If Me.ViewHost IsNot Nothing Then
                        Me.OnUnHostViewComponents()
                    End If

                    Me._host = value

                    If Me.ViewHost IsNot Nothing Then
                        Me.OnHostViewComponents()
                    End If

                    Me.OnViewHostChanged()

                End If
            End Set
        End Property

        ''' <summary>
        ''' Each item reconfigures only when the new host is not Nothing, but it still forwards the
        ''' change to its children.
        ''' </summary>
        Protected Overridable Sub OnViewHostChanged()
            For Each viewItem As ViewItem In Me._viewItems
                viewItem.OnViewHostChanged()
            Next
        End Sub

#End Region

#Region "Action View Definition"

        Public Property ActionViewProvider() As ActionViewProvider Implements IActionViewBuilder.ActionViewProvider
            Get
                Return _actionViewProvider
            End Get
            Set(ByVal value As ActionViewProvider)
                ' Replacing the provider drops all existing items before the new ones are built.
                ' Hosting happens here only if a host is already set; otherwise it waits for the
                ' ViewHost setter.
                If value IsNot Me.ActionViewProvider Then
                    Me.OnClearViewComponents()
                    Me._actionViewProvider = value
                    If Me.ActionViewProvider IsNot Nothing Then
                        Me.OnBuildViewComponents()
                        If Me.ViewHost IsNot Nothing Then
                            Me.OnHostViewComponents()
                        End If
                    End If
                End If
            End Set
        End Property

        Protected Overridable Sub OnClearViewComponents()
            Me.OnUnHostViewComponents()
            Me._viewItems.Clear()
        End Sub

        ''' <summary>
        ''' Items registered while no host is set stay unconfigured until OnViewHostChanged runs.
        ''' </summary>
        Protected Sub RegisterViewItem(ByVal viewItem As ViewItem)
            Me._viewItems.Add(viewItem)
            If Me.ViewHost IsNot Nothing Then
                viewItem.OnConfigureViewComponent()
            End If
        End Sub

        Protected MustOverride Sub OnBuildViewComponents()

        Protected MustOverride Sub OnHostViewComponents()

        Protected MustOverride Sub OnUnHostViewComponents()

        ''' <summary>
        ''' A read-only wrapper over the live list, so it reflects later registrations and clears.
        ''' </summary>
        Protected ReadOnly Property ViewItems() As IList(Of ViewItem)
            Get
                Return New ReadOnlyCollection(Of ViewItem)(Me._viewItems)
            End Get
        End Property

#End Region


#Region "Subjects"
        Public Property ActionSubjects() As System.Collections.ICollection Implements IActionViewBuilder.ActionSubjects
            Get
                ' Returns an empty array instead of Nothing, so callers such as
                ' ViewConfigurableAction.GetViewState can read Count without a null check.
                If Me._subjects Is Nothing Then
                    Return New Object() {}
                End If
                Return Me._subjects
            End Get
            Set(ByVal value As System.Collections.ICollection)
                ' Direct assignment is refused while a provider is attached, because the
                ' provider's change handler replaces the subjects with its own.
                If Me.ActionSubjectProvider IsNot Nothing Then
                    Throw New InvalidOperationException("Action subjects cannot be set directly when the the action subject provider is set.")
                End If
                Me.SetActionSubjects(value)
            End Set
        End Property

        ''' <summary>
        ''' Copies the items into a new array, so later changes to the source collection do not
        ''' reach the items until the next set; a three-element list, for example, becomes
        ''' Object(2). Both an empty collection and Nothing are stored as Nothing. Items are
        ''' notified every time, even when the subjects are unchanged.
        ''' </summary>
        Private Sub SetActionSubjects(ByVal subjects As System.Collections.ICollection)
            If subjects Is Nothing OrElse subjects.Count = 0 Then
                Me._subjects = Nothing
            Else
                Dim subjectArray(subjects.Count - 1) As Object
                Dim index As Int32 = 0
                For Each subject As Object In subjects
                    subjectArray(index) = subject
                    index += 1
                Next
                Me._subjects = subjectArray
            End If
            Me.OnActionSubjectsChanged()
        End Sub

        Public Property ActionSubjectProvider() As IActionSubjectProvider Implements IActionViewBuilder.ActionSubjectProvider
            Get
                Return Me._subjectProvider
            End Get
            Set(ByVal value As IActionSubjectProvider)
                ' The handler is detached from the old provider before switching. The new
                ' provider's current subjects are read before the handler is attached. Clearing
                ' the provider also clears the subjects.
                If Not Object.ReferenceEquals(value, Me.ActionSubjectProvider) Then
                    If Me.ActionSubjectProvider IsNot Nothing Then
                        RemoveHandler Me.ActionSubjectProvider.ActionSubjectsChanged, AddressOf ActionSubjectProvider_ActionSubjectsChanged
                    End If

                    Me._subjectProvider = value

                    If Me.ActionSubjectProvider IsNot Nothing Then
                        Me.SetActionSubjects(Me.ActionSubjectProvider.ActionSubjects)
                        AddHandler Me.ActionSubjectProvider.ActionSubjectsChanged, AddressOf ActionSubjectProvider_ActionSubjectsChanged
                    Else
                        Me.SetActionSubjects(Nothing)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Re-reads the whole collection from the provider on every change event.
        ''' </summary>
        Private Sub ActionSubjectProvider_ActionSubjectsChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.SetActionSubjects(Me.ActionSubjectProvider.ActionSubjects)
        End Sub

        Protected Overridable Sub OnActionSubjectsChanged()
            If Me._viewItems IsNot Nothing Then
                For Each viewItem As ViewItem In Me._viewItems
                    viewItem.OnActionSubjectsChanged()
                Next
            End If
        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Passes the host, the given component and the subject snapshot to the action. The Finally
        ''' block reconfigures every item in the tree even if the action throws, so states and text
        ''' reflect whatever the action changed; this step is skipped when no host is set.
        ''' </summary>
        Protected Overridable Function OnPerformAction(ByVal action As Action, ByVal viewComponent As Object) As Boolean
            Try
                Return action.PerformAction(Me.ViewHost, viewComponent, Me.ActionSubjects)
            Finally
                If Me._viewItems IsNot Nothing AndAlso Me.ViewHost IsNot Nothing Then
                    For Each viewItem As ViewItem In Me._viewItems
                        viewItem.ReconfigureView()
                    Next
                End If
            End Try
        End Function

        ''' <summary>
        ''' One node in the item tree. It holds the builder it belongs to, the definition that
        ''' supplies its state and text, the concrete view component, and any child items registered
        ''' beneath it.
        ''' </summary>
        Protected MustInherit Class ViewItem

            Public ReadOnly ViewBuilder As ActionViewBuilder

            Public ReadOnly ActionViewDefinition As IActionViewDefinition

            Private _viewComponent As Object

            Private _viewItems As List(Of ViewItem)

            Protected Sub New(ByVal viewBuilder As ActionViewBuilder, _
                             ByVal actionViewDefn As IActionViewDefinition, _
                             ByVal viewComponent As Object)

                Me.ViewBuilder = viewBuilder
                Me.ActionViewDefinition = actionViewDefn
                Me._viewComponent = viewComponent
                Me._viewItems = New List(Of ViewItem)

            End Sub

            ''' <summary>
            ''' Items with no definition leave their component untouched.
            ''' </summary>
            Protected Friend Overridable Sub OnConfigureViewComponent()
                If Me.ActionViewDefinition IsNot Nothing Then
                    Me.ActionViewDefinition.ConfigureViewComponent(Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End If
            End Sub

            Protected Friend Overridable Sub OnViewHostChanged()
                If Me.ViewBuilder.ViewHost IsNot Nothing Then
                    Me.OnConfigureViewComponent()
                End If
                If Me._viewItems IsNot Nothing Then
                    For Each viewItem As ViewItem In Me._viewItems
                        viewItem.OnViewHostChanged()
                    Next
                End If
            End Sub

            Protected Friend Overridable Sub OnActionSubjectsChanged()
                If Me.ViewBuilder.ViewHost IsNot Nothing Then
                    Me.OnConfigureViewComponent()
                End If
                If Me._viewItems IsNot Nothing Then
                    For Each viewItem As ViewItem In Me._viewItems
                        viewItem.OnActionSubjectsChanged()
                    Next
                End If
            End Sub


            ''' <summary>
            ''' Unlike the other notifications this does not check the host; OnPerformAction checks
            ''' it before calling.
            ''' </summary>
            Friend Sub ReconfigureView()
                Me.OnConfigureViewComponent()
                If Me._viewItems IsNot Nothing Then
                    For Each viewItem As ViewItem In Me._viewItems
                        viewItem.ReconfigureView()
                    Next
                End If
            End Sub
#Region "Properties"

            Public ReadOnly Property Action() As Action
                Get
                    If Me.ActionViewDefinition IsNot Nothing Then
                        Return Me.ActionViewDefinition.Action
                    End If
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' False for items without an action, such as plain groups, so PerformAction on them
            ''' returns False.
            ''' </summary>
            Public ReadOnly Property IsActionSupported() As Boolean
                Get
                    Return Me.Action IsNot Nothing AndAlso _
                        Me.Action.IsSupported(Me.ViewBuilder.ViewHost, Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End Get
            End Property

            Public ReadOnly Property ViewComponent() As Object
                Get
                    Return Me._viewComponent
                End Get
            End Property

#End Region

#Region "Methods"

            ''' <summary>
            ''' Unsupported actions are not run, and the method returns False. When the action runs,
            ''' the builder reconfigures every item tree, and this item is configured once more in
            ''' the Finally block, including when the action throws.
            ''' </summary>
            Protected Function PerformAction() As Boolean
                'implement try-finally to ensure call to configureviewcomponent even if exception is thrown
                If (IsActionSupported) Then
                    Try
                        Return Me.ViewBuilder.OnPerformAction(Me.Action, Me.ViewComponent)
                    Finally
                        If Me.ViewBuilder.ViewHost IsNot Nothing Then
                            Me.OnConfigureViewComponent()
                        End If
                    End Try
                End If
                Return False
            End Function

            ''' <summary>
            ''' Children are configured at once when a host is set, matching the builder's own
            ''' RegisterViewItem.
            ''' </summary>
            Public Sub RegisterViewItem(ByVal viewItem As ViewItem)
                If Me._viewItems Is Nothing Then
                    Me._viewItems = New List(Of ViewItem)
                End If
                Me._viewItems.Add(viewItem)

                If Me.ViewBuilder.ViewHost IsNot Nothing Then
                    viewItem.OnConfigureViewComponent()
                End If
            End Sub

            Public ReadOnly Property HasChildViewItems() As Boolean
                Get
                    Return Me._viewItems IsNot Nothing AndAlso Me._viewItems.Count > 0
                End Get
            End Property

            ''' <summary>
            ''' Returns a new read-only wrapper on each call; the wrapper reflects later
            ''' registrations.
            ''' </summary>
            Public ReadOnly Property ViewItems() As IList(Of ViewItem)
                Get
                    If Me._viewItems Is Nothing Then
                        Return New ViewItem() {}
                    End If
                    Return New ReadOnlyCollection(Of ViewItem)(Me._viewItems)
                End Get
            End Property

            ''' <summary>
            ''' An item whose action rejects the current subjects is Disabled without asking the
            ''' definition. Otherwise the definition decides, and an item with neither an action nor
            ''' a definition is Active. A group definition, whose Action is Nothing, goes straight
            ''' to its own GetViewState.
            ''' </summary>
            Protected Overridable Function GetViewState() As ActionViewState
                If Me.Action IsNot Nothing AndAlso Not Me.IsActionSupported Then
                    Return ActionViewState.Disabled
                ElseIf Me.ActionViewDefinition IsNot Nothing Then
                    Return Me.ActionViewDefinition.GetViewState(Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End If
                Return ActionViewState.Active
            End Function

            ''' <summary>
            ''' The display getters defer to the definition with the current subjects, falling back
            ''' to an empty string or Nothing when there is no definition.
            ''' </summary>
            Protected Overridable Function GetDisplayText() As String
                If Me.ActionViewDefinition IsNot Nothing Then
                    Return Me.ActionViewDefinition.GetDisplayText(Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End If
                Return String.Empty
            End Function

            Protected Overridable Function GetDisplayDescription() As String
                If Me.ActionViewDefinition IsNot Nothing Then
                    Return Me.ActionViewDefinition.GetDisplayDescription(Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End If
                Return String.Empty
            End Function

            Protected Overridable Function GetDisplayImage() As System.Drawing.Image
                If Me.ActionViewDefinition IsNot Nothing Then
                    Return Me.ActionViewDefinition.GetDisplayImage(Me.ViewComponent, Me.ViewBuilder.ActionSubjects)
                End If
                Return Nothing
            End Function

#End Region

        End Class


    End Class


End Namespace
