' Turns the tree of action view definitions from the provider into ToolStrip items and keeps their
' look in step with action state. OnBuildViewComponents walks the root definitions recursively. A
' plain group becomes a separator followed by its children inline, default and sub groups become
' drop-down items holding their children, and single definitions become buttons, each wrapped in a
' ToolStripViewItem. Nested components go into their parent's DropDownItems during the walk, while
' root components reach the host only in OnHostViewComponents. After hosting, and after each
' change of action subjects, a separator pass hides separators that would be leading, trailing or
' doubled.
Imports System.Windows.Forms

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions
    Public Class ToolStripActionViewBuilder
        Inherits ActionViewBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal host As ToolStrip)
            MyBase.New(host)
        End Sub

        '**************************************************************************************************
        ' Properties
        '**************************************************************************************************
        Public Property ViewHost() As ToolStrip
            Get
                ' TryCast yields Nothing when the base host is not a ToolStrip, which is why the
                ' separator pass tests for Nothing before using it.
                Return TryCast(MyBase.ViewHost, ToolStrip)
            End Get
            Set(ByVal value As ToolStrip)
                MyBase.ViewHost = value
            End Set
        End Property

        '**************************************************************************************************
        ' Methods
        '**************************************************************************************************
        Protected Overrides Sub OnBuildViewComponents()
            ' Root definitions start with no parent view item, so their items are registered on
            ' the builder rather than nested.
            For Each rootLevelActionViewDefinition As IActionViewDefinition In Me.ActionViewProvider.ActionViewDefinitions()
                BuildViewDefinition(Nothing, rootLevelActionViewDefinition)
            Next rootLevelActionViewDefinition
        End Sub

        Private Sub BuildViewDefinition(ByVal parentViewItem As ToolStripViewItem, ByVal actionViewDefn As IActionViewDefinition)
            ' The order of the tests matters. Any ActionViewGroup that is not a SubActionViewGroup
            ' is taken here, before the DefaultActionViewGroup test, and gets no item of its own.
            ' Instead a separator is registered and the children are built against the same
            ' parent, so they appear inline after that separator.
            If (TypeOf actionViewDefn Is ActionViewGroup AndAlso Not (TypeOf actionViewDefn Is SubActionViewGroup)) Then
                RegisterViewItem(parentViewItem, New ToolStripSeparatorViewItem(Me, Nothing))
                For Each childActionViewDefinition As IActionViewDefinition In CType(actionViewDefn, ActionViewGroup).ChildViewDefinitions
                    BuildViewDefinition(parentViewItem, childActionViewDefinition)
                Next childActionViewDefinition
            ElseIf (TypeOf actionViewDefn Is DefaultActionViewGroup) Then
                ' Default groups get their item from the overridable factory (a split button
                ' here). Children are built with the new view item as parent, so their components
                ' land in its DropDownItems.
                Dim newGroupViewComponent As ToolStripItem = CreateToolStripItemForDefaultActionViewGroup(parentViewItem, actionViewDefn)
                Dim newGroupViewItem As ToolStripViewItem = CreateToolStripViewItem(actionViewDefn, newGroupViewComponent)
                RegisterViewItem(parentViewItem, newGroupViewItem)
                For Each childActionViewDefinition As IActionViewDefinition In actionViewDefn.ChildViewDefinitions
                    BuildViewDefinition(newGroupViewItem, childActionViewDefinition)
                Next

            ElseIf (TypeOf actionViewDefn Is ActionViewGroup) Then
                ' Only a SubActionViewGroup can reach this branch, since any other ActionViewGroup
                ' was taken by the first test. It becomes a drop-down button with its children
                ' nested.
                Dim newGroupViewComponent As ToolStripItem = CreateToolStripItemForActionViewGroup(parentViewItem, actionViewDefn)
                Dim newGroupViewItem As ToolStripViewItem = CreateToolStripViewItem(actionViewDefn, newGroupViewComponent)
                RegisterViewItem(parentViewItem, newGroupViewItem)
                For Each childActionViewDefinition As IActionViewDefinition In actionViewDefn.ChildViewDefinitions
                    BuildViewDefinition(newGroupViewItem, childActionViewDefinition)
                Next
            ElseIf (TypeOf actionViewDefn Is ActionViewDefinition) Then
                ' Leaf definitions get an item and no recursion, so children on such a definition
                ' are not built. A definition matching none of the four types produces nothing.
                Dim newViewComponent As ToolStripItem = CreateToolStripItemForActionViewDefinition(parentViewItem, actionViewDefn)
                Dim newViewItem As ToolStripViewItem = CreateToolStripViewItem(actionViewDefn, newViewComponent)
                RegisterViewItem(parentViewItem, newViewItem)
            End If
        End Sub

        ''' <summary>
        ''' Factory hooks that derived builders override to pick the item type for each kind of
        ''' definition. The defaults here are split button, drop-down button and button.
        ''' </summary>
        Protected Overridable Function CreateToolStripItemForDefaultActionViewGroup(ByVal parentViewItem As ToolStripViewItem, ByVal actionViewDefn As IActionViewDefinition) As ToolStripItem
            Return New ToolStripSplitButton
        End Function

        Protected Overridable Function CreateToolStripItemForActionViewGroup(ByVal parentViewItem As ToolStripViewItem, ByVal actionViewDefn As IActionViewDefinition) As ToolStripItem
            Return New ToolStripDropDownButton
        End Function

        Protected Overridable Function CreateToolStripItemForActionViewDefinition(ByVal parentViewItem As ToolStripViewItem, ByVal actionViewDefn As IActionViewDefinition) As ToolStripItem
            Return New ToolStripButton
        End Function

        ''' <summary>
        ''' Overridable so a derived builder can wrap components in its own ToolStripViewItem
        ''' subclass. The constructor it calls also hooks the component's Click.
        ''' </summary>
        Protected Overridable Function CreateToolStripViewItem(ByVal actionViewDefn As IActionViewDefinition, ByVal viewComponent As ToolStripItem) As ToolStripViewItem
            Return New ToolStripViewItem(Me, actionViewDefn, viewComponent)
        End Function

        Private Overloads Sub RegisterViewItem(ByVal parentViewItem As ToolStripViewItem, ByVal newChildViewItem As ToolStripViewItem)

            ' A root item goes to the one-argument overload and is not placed in any collection
            ' here. A child is recorded on its parent view item, and its component is put straight
            ' into the parent's drop-down list.
            If (parentViewItem Is Nothing) Then
                RegisterViewItem(newChildViewItem)
            Else
                parentViewItem.RegisterViewItem(newChildViewItem)

                GetParentToolStripItemCollection(parentViewItem).Add(newChildViewItem.ViewComponent)
            End If

        End Sub

        Private Function GetParentToolStripItemCollection(ByVal parentViewItem As ToolStripViewItem) As ToolStripItemCollection

            ' Split buttons, drop-down buttons and menu items all derive from
            ' ToolStripDropDownItem and so own a DropDownItems collection. For any other component
            ' the result is Nothing.
            If (TypeOf parentViewItem.ViewComponent Is ToolStripDropDownItem) Then
                Return CType(parentViewItem.ViewComponent, ToolStripDropDownItem).DropDownItems
            End If

            Return Nothing
        End Function


        Protected Overrides Sub OnUnHostViewComponents()
            ' Mirrors OnHostViewComponents: the component of each item in ViewItems is taken out
            ' of the host's Items.
            For Each hostedViewItem As ToolStripViewItem In ViewItems
                ViewHost.Items.Remove(hostedViewItem.ViewComponent)
            Next hostedViewItem
        End Sub

        Protected Overrides Sub OnHostViewComponents()
            For Each hostedViewItem As ToolStripViewItem In ViewItems
                ViewHost.Items.Add(hostedViewItem.ViewComponent)
            Next hostedViewItem
            ' Runs only once every component is in the host, since the pass reads the host's Items
            ' and their current Available values.
            CheckSeparators()
        End Sub


        Protected Overrides Sub OnActionSubjectsChanged()
            ' The base handling runs first, so the separator pass sees the availability it leaves
            ' behind.
            MyBase.OnActionSubjectsChanged()
            CheckSeparators()
        End Sub

        Private Sub CheckSeparators()
            If ViewHost IsNot Nothing Then
                CheckSeparators(ViewHost.Items)
            End If
        End Sub

        ''' <summary>
        ''' Hides separators that would show with no available item before them, right after another
        ''' kept separator, or at the end, then repeats this inside every drop-down item. Example
        ''' with all items available, [s1, A, s2, s3, B, s4]: s1 is hidden as leading, s2 is kept,
        ''' s3 is hidden as doubled, and B clears the flag. s4 is remembered, then hidden after the
        ''' loop, leaving A | B.
        ''' </summary>
        Private Shared Sub CheckSeparators(ByVal toolStripItems As ToolStripItemCollection)
            ' This flag stays True until the first available non-separator item.
            ' separatorAvailable is True while the last available item seen is a kept separator.
            Dim isFirstAvailableButtonPastSeparator As Boolean = True
            Dim separatorAvailable As Boolean = False
            Dim lastAvailableSeparator As ToolStripItem = Nothing
            For Each tsItem As ToolStripItem In toolStripItems
                If (TypeOf tsItem Is ToolStripSeparator) Then
                    ' Unavailable separators are ignored entirely: they are neither kept nor do
                    ' they reset the flags.
                    If (tsItem.Available) Then
                        If (isFirstAvailableButtonPastSeparator OrElse separatorAvailable) Then
                            tsItem.Visible = False
                        Else
                            separatorAvailable = True
                            lastAvailableSeparator = tsItem
                        End If
                    End If
                ElseIf (tsItem.Available) Then
                    isFirstAvailableButtonPastSeparator = False
                    separatorAvailable = False
                End If

                ' Each drop-down item is checked with fresh flags, available or not, so each
                ' submenu is handled on its own.
                If (TypeOf tsItem Is ToolStripDropDownItem) Then
                    CheckSeparators(DirectCast(tsItem, ToolStripDropDownItem).DropDownItems)
                End If
            Next tsItem

            ' A kept separator with no available item after it is trailing, so it is hidden as
            ' well.
            If separatorAvailable Then lastAvailableSeparator.Visible = False
        End Sub

        '**************************************************************************************************
        ' Inner classes
        '**************************************************************************************************
        Protected Class ToolStripViewItem
            Inherits ViewItem

            '**************************************************************************************************
            ' Constructors
            '**************************************************************************************************
            Public Sub New(ByVal builder As ActionViewBuilder, ByVal actionViewDefn As IActionViewDefinition, ByVal component As ToolStripItem)
                ' Click is hooked once for every component, separators included, and routed
                ' through the overridable OnViewComponentClick.
                MyBase.New(builder, actionViewDefn, component)
                AddHandler ViewComponent.Click, New EventHandler(AddressOf ViewComponent_Click)
            End Sub

            '**************************************************************************************************
            ' Properties
            '**************************************************************************************************
            Public ReadOnly Property ViewBuilder() As ToolStripActionViewBuilder
                Get
                    Return TryCast(MyBase.ViewBuilder, ToolStripActionViewBuilder)
                End Get
            End Property

            Public ReadOnly Property ViewComponent() As ToolStripItem
                Get
                    Return TryCast(MyBase.ViewComponent, ToolStripItem)
                End Get
            End Property


            '**************************************************************************************************
            ' Methods
            '**************************************************************************************************
            Private Sub ViewComponent_Click(ByVal sender As Object, ByVal e As EventArgs)
                OnViewComponentClick(e)
            End Sub

            ''' <summary>
            ''' Override to change or suppress what a click does; the default calls PerformAction.
            ''' </summary>
            Protected Overridable Sub OnViewComponentClick(ByVal e As EventArgs)
                PerformAction()
            End Sub

            Protected Friend Overrides Sub OnConfigureViewComponent()
                MyBase.OnConfigureViewComponent()

                ' Visible and Enabled are set from the view state first. A Hidden item returns
                ' early, so its text, tooltip, image and alignment keep their previous values.
                Dim viewState As ActionViewState = GetViewState()
                Select Case viewState
                    Case ActionViewState.Active
                        ViewComponent.Visible = True
                        ViewComponent.Enabled = True
                    Case ActionViewState.Disabled
                        ViewComponent.Visible = True
                        ViewComponent.Enabled = False
                    Case ActionViewState.Hidden
                        ViewComponent.Visible = False
                        Return
                End Select

                ViewComponent.Text = GetDisplayText()
                ViewComponent.ToolTipText = GetDisplayDescription()
                ViewComponent.Image = GetDisplayImage()

                ' Display style follows what is present: text and image give ImageAndText, text
                ' alone gives Text, and image alone gives Image. With neither, the previous style
                ' is kept.
                If Not String.IsNullOrEmpty(ViewComponent.Text) AndAlso _
                ViewComponent.Image IsNot Nothing Then
                    ViewComponent.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                ElseIf Not String.IsNullOrEmpty(ViewComponent.Text) Then
                    ViewComponent.DisplayStyle = ToolStripItemDisplayStyle.Text
                ElseIf ViewComponent.Image IsNot Nothing Then
                    ViewComponent.DisplayStyle = ToolStripItemDisplayStyle.Image
                End If

                ' Vertical host layouts left-align image and text so stacked items line up; other
                ' layouts keep the existing alignment.
                If ViewBuilder.ViewHost IsNot Nothing AndAlso ViewBuilder.ViewHost.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow Then
                    ViewComponent.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
                    ViewComponent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Wraps a new ToolStripSeparator; the builder creates these with no definition.
        ''' </summary>
        Protected Class ToolStripSeparatorViewItem
            Inherits ToolStripViewItem
            Public Sub New(ByVal builder As ActionViewBuilder, ByVal actionViewDefn As IActionViewDefinition)
                MyBase.New(builder, actionViewDefn, New ToolStripSeparator)
            End Sub
        End Class
    End Class
End Namespace
