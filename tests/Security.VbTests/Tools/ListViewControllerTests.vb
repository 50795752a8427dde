Imports System.Reflection
Imports System.Windows.Forms
Imports ELBEFEN.Dravimex.Tools.UI.Controls

Namespace Tools

    Friend Class Fruit
        ''' <summary>
        ''' Public fields are used so tests and EatAction can change a fruit in place, and the next
        ''' refresh shows the change.
        ''' </summary>
        Public Name As String
        Public Price As Decimal
        Public Eaten As Boolean
        Public Sub New(name As String, price As Decimal)
            Me.Name = name
            Me.Price = price
        End Sub
    End Class

    Friend Class FruitController
        Inherits ListViewController(Of Fruit, String)

        ''' <summary>
        ''' GetRefreshedState returns this list itself, so tests change the rows by editing Items
        ''' and calling RefreshData.
        ''' </summary>
        Public Items As New List(Of Fruit)

        Public Sub New(view As IEnhancedListView)
            MyBase.New(view)
        End Sub

        Protected Overrides Function GetColumns() As Column()
            ' The Name column has no format, while Price uses "N2". For example, 1.5D shows as
            ' "1.50" and 12D as "12.00", which is the text the tests compare.
            Return New Column() {New FruitColumn("Name", Function(f) f.Name, ""), New FruitColumn("Price", Function(f) f.Price, "N2")}
        End Function

        ''' <summary>
        ''' Rows are keyed by fruit name, so two fruits with the same name would share one key.
        ''' </summary>
        Protected Overrides Function GetKey(item As Fruit) As String
            Return item.Name
        End Function

        Protected Overrides Function GetRefreshedState() As IList(Of Fruit)
            Return Items
        End Function

        Private Class FruitColumn
            Inherits Column
            ''' <summary>
            ''' Each column reads its cell through the delegate passed in, for example f.Price for
            ''' the Price column.
            ''' </summary>
            Private ReadOnly _value As Func(Of Fruit, Object)
            Public Sub New(text As String, value As Func(Of Fruit, Object), displayFormat As String)
                MyBase.New(text, displayFormat)
                _value = value
            End Sub
            Public Overrides Function GetCellValue(item As Fruit) As Object
                Return _value(item)
            End Function
        End Class
    End Class

    Friend Class FruitListView
        Inherits EnhancedListView(Of Fruit, String, FruitController)

        Protected Overrides Function CreateListController() As FruitController
            Return New FruitController(Me)
        End Function

        Public ReadOnly Property Controller() As FruitController
            Get
                Return ListController
            End Get
        End Property

        ''' <summary>A form showing this list filled with apple 3, banana 1.5, cherry 12, mango 2.</summary>
        Public Shared Function Show(form As Form) As FruitListView
            ' The view is added and the form shown before RefreshData. DoEvents then processes the
            ' pending window messages so the list view's items exist when the tests read them.
            Dim view As New FruitListView() With {.Dock = DockStyle.Fill}
            view.Controller.Items.AddRange({New Fruit("apple", 3D), New Fruit("banana", 1.5D), New Fruit("cherry", 12D), New Fruit("mango", 2D)})
            form.Controls.Add(view)
            form.Show()
            view.RefreshData(True)
            Application.DoEvents()
            Return view
        End Function

        Public Function Rows() As String()
            ' Each row is rendered as the item's text, a space and the first subitem's text, for
            ' example "banana 1.50".
            Return ListView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " " & i.SubItems(1).Text).ToArray()
        End Function

        ''' <summary>A header click, as the ListView raises it.</summary>
        Public Sub ClickColumn(index As Integer)
            ' OnColumnClick is protected on ListView, so reflection invokes it with the column
            ' index as a header click would.
            GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ListView, {New ColumnClickEventArgs(index)})
        End Sub
    End Class

    Public Class ListViewControllerTests

        <Fact>
        Public Sub RefreshData_FillsFormattedRows_AndColumnClicksSortBothWays()
            Using form As New Form()
                Dim view As FruitListView = FruitListView.Show(form)
                Assert.Equal({"Name", "Price"}, view.ListView.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray())
                Assert.Equal({"apple 3.00", "banana 1.50", "cherry 12.00", "mango 2.00"}, view.Rows())

                ' The first click on Price sorts ascending by value, so 12.00 comes after 3.00,
                ' and the second click reverses the order.
                view.ClickColumn(1)
                Assert.Equal({"banana 1.50", "mango 2.00", "apple 3.00", "cherry 12.00"}, view.Rows())
                view.ClickColumn(1)
                Assert.Equal({"cherry 12.00", "apple 3.00", "mango 2.00", "banana 1.50"}, view.Rows())
            End Using
        End Sub

        <Fact>
        Public Sub Filter_HidesAndRestoresRows_AndARefreshedValueMovesItsRow()
            Using form As New Form()
                Dim view As FruitListView = FruitListView.Show(form)
                view.ClickColumn(1)
                ' "AN" keeps banana and mango but not apple or cherry, so the search ignores case.
                ' The ascending price order from the column click is kept.
                Dim filter As New FruitController.TextSearchFilter() With {.TextSearch = "AN"}
                view.Controller.Filters.Add(filter)
                Assert.Equal({"banana 1.50", "mango 2.00"}, view.Rows())

                ' Changing TextSearch on a filter already in the list re-applies it with no
                ' further call. An empty search shows every row again.
                filter.TextSearch = ""
                Assert.Equal({"banana 1.50", "mango 2.00", "apple 3.00", "cherry 12.00"}, view.Rows())

                ' Items(1) is banana in the source list's order, not the display order. At price
                ' 20 it moves to the end under the ascending price sort.
                view.Controller.Items(1).Price = 20D
                view.RefreshData(True)
                Assert.Equal({"mango 2.00", "apple 3.00", "cherry 12.00", "banana 20.00"}, view.Rows())
            End Using
        End Sub

    End Class

End Namespace
