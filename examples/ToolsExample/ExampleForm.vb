' Example of 004's list and action controls: a list of documents, and a toolbar and a context menu
' whose actions work on the selected document.
Public Class ExampleForm
    Inherits Form

    Public Class Document
        ''' <summary>
        ''' Approved starts False for all four sample documents, so Approve is offered for each at
        ''' first.
        ''' </summary>
        Public Name As String, Pages As Integer, Approved As Boolean
    End Class

    Public Class DocumentController
        Inherits ListViewController(Of Document, String)
        ''' <summary>
        ''' The controller's backing data: GetRefreshedState hands out this list, and Remove edits
        ''' it.
        ''' </summary>
        Public Documents As New List(Of Document) From {
            New Document With {.Name = "Invoice 1044", .Pages = 2}, New Document With {.Name = "Contract Miller", .Pages = 14},
            New Document With {.Name = "Delivery note 7", .Pages = 1}, New Document With {.Name = "Letter to bank", .Pages = 3}}
        Public Sub New(view As IEnhancedListView)
            MyBase.New(view)
        End Sub
        Protected Overrides Function GetColumns() As Column()
            ' Each column reads its cell through its lambda. Pages and Approved are boxed to
            ' Object.
            Return {New DocumentColumn("Document", Function(d) d.Name), New DocumentColumn("Pages", Function(d) d.Pages),
                    New DocumentColumn("Approved", Function(d) d.Approved)}
        End Function
        Protected Overrides Function GetKey(item As Document) As String
            ' The name is the row key, so names must be distinct; the four sample names are.
            Return item.Name
        End Function
        Protected Overrides Function GetRefreshedState() As IList(Of Document)
            ' Returns the live list, not a copy, so an edit to it shows on the next RefreshData.
            Return Documents
        End Function
        Public Sub Remove(item As Document)
            ' The document leaves the backing list first, so a later refresh cannot bring the row
            ' back; RemoveItem then drops it from the view.
            Documents.Remove(item)
            RemoveItem(item)
        End Sub
        Private Class DocumentColumn
            Inherits Column
            Private ReadOnly _value As Func(Of Document, Object)
            Public Sub New(text As String, value As Func(Of Document, Object))
                MyBase.New(text)
                _value = value
            End Sub
            Public Overrides Function GetCellValue(item As Document) As Object
                Return _value(item)
            End Function
        End Class
    End Class

    Public Class DocumentListView
        Inherits EnhancedListView(Of Document, String, DocumentController)
        Protected Overrides Function CreateListController() As DocumentController
            ' The view passes itself as the IEnhancedListView its controller works on.
            Return New DocumentController(Me)
        End Function
        Public ReadOnly Property Controller() As DocumentController
            Get
                ' Gives the form access to the base class's ListController, for Remove and for the
                ' action setup.
                Return ListController
            End Get
        End Property
    End Class

    ' One action class for both commands: Approve works on documents not yet approved, Remove on any.
    Private Class DocumentAction
        Inherits ViewConfigurableAction
        Private ReadOnly _work As Action(Of Document), _supports As Func(Of Document, Boolean)
        Public Overrides ReadOnly Property Name As String
        Public Overrides ReadOnly Property Description As String
        Public Overrides ReadOnly Property Image As Image = Nothing
        Public Sub New(name As String, supports As Func(Of Document, Boolean), work As Action(Of Document))
            ' Description is derived from the name, e.g. "Approve" gives "Approve the selected
            ' document".
            Me.Name = name : Description = name & " the selected document" : _supports = supports : _work = work
        End Sub
        Protected Overrides Function IsActionSubjectSupported(actionSubject As Object) As Boolean
            ' DirectCast throws on anything but a Document. The subjects come from _list, whose
            ' items are Documents.
            Return _supports(DirectCast(actionSubject, Document))
        End Function
        Public Overrides Function PerformAction(host As Object, viewComponent As Object, actionSubjects As ICollection) As Boolean
            ' With MultiSelect off there is at most one subject, but the loop handles any count.
            For Each d As Document In actionSubjects
                _work(d)
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' MultiSelect is False, so each action works on a single document.
    ''' </summary>
    Private ReadOnly _list As New DocumentListView With {.Dock = DockStyle.Fill, .MultiSelect = False}
    Private ReadOnly _status As New StatusStrip

    Public Sub New()
        Text = "ELBEFEN tools example"
        Size = New Size(520, 300)
        Dim strip As New ToolStrip
        ' _list is added first, so it is docked last and fills the space left between the strip at
        ' the top and the status bar at the bottom.
        Controls.AddRange({_list, strip, _status})
        _status.Items.Add("Select a document")

        Dim actions() As ELBEFEN.Dravimex.Tools.UI.Controls.Actions.Action = {
            New DocumentAction("Approve", Function(d) Not d.Approved,
                               Sub(d)
                                   d.Approved = True
                                   ' Re-reads GetRefreshedState, so the Approved cell shows True
                                   ' and Approve is no longer offered for this document.
                                   _list.RefreshData(True)
                                   _status.Items(0).Text = d.Name & " approved"
                               End Sub),
            New DocumentAction("Remove", Function(d) True,
                               Sub(d)
                                   ' Goes through the controller so both the backing list and the
                                   ' view lose the row.
                                   _list.Controller.Remove(d)
                                   _status.Items(0).Text = d.Name & " removed"
                               End Sub)}
        Dim toolbar As New ToolStripActionViewBuilder(strip)
        toolbar.ActionViewProvider = New ActionViewProvider(actions)
        ' The toolbar takes its action subjects from the list's selection.
        toolbar.ActionSubjectProvider = _list
        _list.Controller.MenuViewBuilder = New ContextMenuStripActionViewBuilder(New ContextMenuStrip)
        _list.Controller.ActionViewProvider = New ActionViewProvider(actions)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The first fill of the list. The constructor only wires things up.
        _list.RefreshData(True)
    End Sub

    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New ExampleForm)
    End Sub
End Class
