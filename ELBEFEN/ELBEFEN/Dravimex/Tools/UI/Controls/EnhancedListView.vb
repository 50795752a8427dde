' Base user control that pairs an inner ListView with a list controller supplied by the derived
' class. It exposes the controller's data, selection and refresh features as designer-friendly
' properties. The constructor runs InitializeComponent, then creates the controller and subscribes
' to its mouse and selection events, which are re-raised with this control as sender. Loading
' starts from OnLoad outside design mode. As an action subject provider, its subjects are the
' selected items, and subscriptions to its change event are passed straight to the controller.
Imports System.Windows.Forms
Imports ELBEFEN.Dravimex.Tools.UI.Controls.Actions

Namespace ELBEFEN.Dravimex.Tools.UI.Controls
    Partial Public MustInherit Class EnhancedListView(Of TItem, TKey, TController As ListViewController(Of TItem, TKey))
        Implements IEnhancedListView
        Implements IActionSubjectProvider

        ' ListController + Events
        ' CREATE / LOAD / DATA REFRESH EVENTS

        Public Sub New()
            MyBase.New()

            'This call is required by the designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call.
            _controller = CreateListController()
            AddHandler _controller.ItemDoubleClick, AddressOf _controller_ItemDoubleClick
            AddHandler _controller.ItemRightClick, AddressOf _controller_ItemRightClick
            AddHandler _controller.SelectionChanged, AddressOf _controller_SelectionChanged
        End Sub

        ''' <summary>
        ''' Assigned once in the constructor after InitializeComponent, so members that forward to
        ''' it are usable only after that point.
        ''' </summary>
        Private _controller As TController

        ''' <summary>
        ''' Called from the base constructor, so the override runs before the derived class's field
        ''' initializers and constructor body. It must not rely on state those set.
        ''' </summary>
        Protected MustOverride Function CreateListController() As TController

        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property ListView() As System.Windows.Forms.ListView Implements IEnhancedListView.ListView
            Get
                ' Gives callers the inner list control itself, for settings not exposed here.
                Return Me.List
            End Get

        End Property

        ''' <summary>
        ''' MultiSelect and CheckBoxes hold no state of their own; they read and write the inner
        ''' list directly.
        ''' </summary>
        <System.ComponentModel.Category("Behavior")> _
         <System.ComponentModel.DefaultValue(True)> _
         Public Property MultiSelect() As Boolean
            Get
                Return List.MultiSelect
            End Get
            Set(ByVal value As Boolean)
                List.MultiSelect = value
            End Set
        End Property

        <System.ComponentModel.Category("Behavior")> _
         <System.ComponentModel.DefaultValue(False)> _
         Public Property CheckBoxes() As Boolean
            Get
                Return List.CheckBoxes
            End Get
            Set(ByVal value As Boolean)
                List.CheckBoxes = value
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue only tells the designer which value to leave unserialized. The value in
        ''' effect is whatever the controller holds.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)> _
        <System.ComponentModel.Category("Behavior")> _
        Public Property AutoRefreshEnabled() As Boolean
            Get
                Return _controller.AutoRefreshEnabled
            End Get
            Set(ByVal value As Boolean)
                _controller.AutoRefreshEnabled = value
            End Set
        End Property

        <System.ComponentModel.Category("Behavior")> _
        <System.ComponentModel.DefaultValue(15000)> _
        Public Property AutoRefreshInterval() As Integer
            Get
                Return _controller.AutoRefreshInterval
            End Get
            Set(ByVal value As Integer)
                _controller.AutoRefreshInterval = value
            End Set
        End Property

        Protected ReadOnly Property ListController() As TController
            Get
                Return _controller
            End Get
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)

            ' The controller's Load is skipped in the designer, so it is not started while the
            ' form is being edited.
            If (Not Me.DesignMode) Then
                _controller.Load()
            End If
        End Sub

        Public Sub RefreshData()
            ' Passes False, so the parameterless call requests a non-synchronous refresh.
            Me.RefreshData(False)
        End Sub

        Public Sub RefreshData(ByVal synchronousRefresh As Boolean)
            _controller.RefreshData(synchronousRefresh)
        End Sub

        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property SelectedItems() As TItem()
            Get
                Return _controller.SelectedItems
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property SelectedItemKeys() As TKey()
            Get
                Return _controller.SelectedItemKeys
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property SelectedItem() As TItem
            Get
                Return _controller.SelectedItem
            End Get
            Set(ByVal value As TItem)
                _controller.SelectedItem = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property CheckedItems() As TItem()
            Get
                Return _controller.CheckedItems
            End Get
        End Property

        Public Event ItemDoubleClick As ListViewController(Of TItem, TKey).ItemMouseHandler
        ''' <summary>
        ''' Each controller event is caught here and passed through an overridable On method, which
        ''' raises the public event with this control as sender, so handlers never see the
        ''' controller.
        ''' </summary>
        Private Sub _controller_ItemDoubleClick(ByVal sender As Object, ByVal e As ListViewController(Of TItem, TKey).ItemMouseEventArgs)
            OnItemDoubleClick(e)
        End Sub
        Protected Overridable Sub OnItemDoubleClick(ByVal e As ListViewController(Of TItem, TKey).ItemMouseEventArgs)
            RaiseEvent ItemDoubleClick(Me, e)
        End Sub

        Public Event ItemRightClick As ListViewController(Of TItem, TKey).ItemMouseHandler
        Private Sub _controller_ItemRightClick(ByVal sender As Object, ByVal e As ListViewController(Of TItem, TKey).ItemMouseEventArgs)
            OnItemRightClick(e)
        End Sub
        Protected Overridable Sub OnItemRightClick(ByVal e As ListViewController(Of TItem, TKey).ItemMouseEventArgs)
            RaiseEvent ItemRightClick(Me, e)
        End Sub

        Public Event SelectionChanged As EventHandler
        Private Sub _controller_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnSelectionChanged(e)
        End Sub
        Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        ' Not done via the designer as figure this is a base control
        Friend Class DoubleBufferedListView
            Inherits System.Windows.Forms.ListView

            Public Sub New()
                MyBase.New()
                ' DoubleBuffered is protected on Control, so it can only be switched on from a
                ' subclass like this one. It reduces flicker while the list repaints.
                Me.DoubleBuffered = True
            End Sub
        End Class

        ''' <summary>
        ''' Add and remove go straight to the controller's ViewBuilderActionSubjectsChanged, so the
        ''' controller raises this event. RaiseEvent is empty because this control never raises it
        ''' itself.
        ''' </summary>
        Private Custom Event ActionSubjectsChanged As EventHandler Implements IActionSubjectProvider.ActionSubjectsChanged
            AddHandler(ByVal value As EventHandler)
                AddHandler ListController.ViewBuilderActionSubjectsChanged, value
            End AddHandler
            RemoveHandler(ByVal value As EventHandler)
                RemoveHandler ListController.ViewBuilderActionSubjectsChanged, value
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' The action subjects are the current selection; the TItem array serves as the
        ''' ICollection.
        ''' </summary>
        Private ReadOnly Property ActionSubjectsCollection() As ICollection Implements IActionSubjectProvider.ActionSubjects
            Get
                Return ListController.SelectedItems
            End Get
        End Property
    End Class
End Namespace
