Imports System.Reflection
Imports System.Windows.Forms
Imports ELBEFEN.Dravimex.Tools.UI.Controls.Actions

Namespace Tools

    Public Class ActionViewBuilderTests

        ''' <summary>Eats the chosen fruit; a fruit already eaten is not supported.</summary>
        Private Class EatAction
            Inherits ViewConfigurableAction

            ''' <summary>
            ''' Names of the fruits in the order PerformAction handled them, so tests can check
            ''' which subjects a click reached.
            ''' </summary>
            Public Eaten As New List(Of String)

            Public Overrides ReadOnly Property Name() As String
                Get
                    Return "Eat"
                End Get
            End Property
            Public Overrides ReadOnly Property Description() As String
                Get
                    Return "Eat the fruit"
                End Get
            End Property
            Public Overrides ReadOnly Property Image() As System.Drawing.Image
                Get
                    Return Nothing
                End Get
            End Property
            ''' <summary>
            ''' DirectCast assumes every subject is a Fruit. A fruit is supported only while it is
            ''' not yet eaten, so one click disables the action for that selection.
            ''' </summary>
            Protected Overrides Function IsActionSubjectSupported(actionSubject As Object) As Boolean
                Return Not DirectCast(actionSubject, Fruit).Eaten
            End Function
            Public Overrides Function PerformAction(host As Object, viewComponent As Object, actionSubjects As ICollection) As Boolean
                ' Each subject is marked eaten before its name is recorded. This flag is what
                ' IsActionSubjectSupported checks on the next selection change.
                For Each f As Fruit In actionSubjects
                    f.Eaten = True
                    Eaten.Add(f.Name)
                Next
                Return True
            End Function
        End Class

        <Fact>
        Public Sub ToolStripButton_FollowsTheSelection_AndItsClickRunsTheAction()
            Using form As New Form()
                Dim view As FruitListView = FruitListView.Show(form)
                Dim strip As New ToolStrip()
                form.Controls.Add(strip)
                Dim action As New EatAction()
                Dim builder As New ToolStripActionViewBuilder(strip)
                ' The provider is set before the subject provider, and strip.Items(0) below is
                ' expected to be the button created for this single action.
                builder.ActionViewProvider = New ActionViewProvider(New Action() {action})
                builder.ActionSubjectProvider = view
                Dim button As ToolStripItem = strip.Items(0)
                Assert.Equal("Eat", button.Text)
                ' Nothing is selected yet, so there is no subject to support and the button starts
                ' disabled.
                Assert.False(button.Enabled)

                ' Items(2) is cherry in the controller's list, the order the fruits were added in.
                view.SelectedItem = view.Controller.Items(2)
                Assert.True(button.Enabled)
                button.PerformClick()
                Assert.Equal({"cherry"}, action.Eaten)
                ' Eaten now, so the same selection no longer supports the action.
                Assert.False(button.Enabled)

                ' Apple has not been eaten, so moving the selection enables the button again.
                view.SelectedItem = view.Controller.Items(0)
                Assert.True(button.Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub RightClickOnAnItem_SelectsIt_AndTheContextMenuActsOnIt()
            Using form As New Form()
                Dim view As FruitListView = FruitListView.Show(form)
                Dim menu As New ContextMenuStrip()
                Dim action As New EatAction()
                view.Controller.MenuViewBuilder = New ContextMenuStripActionViewBuilder(menu)
                view.Controller.ActionViewProvider = New ActionViewProvider(New Action() {action})

                ' The click point lies 5 pixels inside the left edge of banana's row, at half its
                ' height, so the list view resolves it to that item.
                Dim bounds As System.Drawing.Rectangle = view.ListView.Items(1).Bounds
                ' OnMouseClick is protected, so reflection invokes it to simulate a right click
                ' without real mouse input.
                GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view.ListView,
                    {New MouseEventArgs(MouseButtons.Right, 1, bounds.X + 5, bounds.Y + bounds.Height \ 2, 0)})
                Assert.Equal("banana", view.SelectedItem.Name)
                Assert.True(menu.Visible)
                Dim item As ToolStripItem = menu.Items(0)
                Assert.True(item.Enabled)
                item.PerformClick()
                ' The menu is closed after the click so it does not stay open on the form that is
                ' about to be disposed.
                menu.Close()
                Assert.Equal({"banana"}, action.Eaten)
            End Using
        End Sub

    End Class

End Namespace
