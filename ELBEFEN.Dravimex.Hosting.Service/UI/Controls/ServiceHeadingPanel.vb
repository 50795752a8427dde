Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace UI.Controls
    ''' <summary>
    ''' A title strip over a gradient from Color1 to Color2 with a bottom border, naming the
    ''' application and the state of its service.
    ''' </summary>
    Public Class ServiceHeadingPanel
        Inherits Panel

        ''' <summary>
        ''' Set only through the ServiceStateComponent property, which moves the StateChanged
        ''' handler with it; while it is Nothing the title reads "Service Not Installed".
        ''' </summary>
        Private _serviceStateComp As ServiceStateComponent
        Private _borderColor As Color = Color.Gray
        Private _color1 As Color = Color.White
        Private _color2 As Color = Color.LightGray

        Public Sub New()
            ' UserPaint with AllPaintingInWmPaint routes all drawing through OnPaintBackground and
            ' OnPaint below, and ResizeRedraw repaints the whole panel on resize because the
            ' gradient is stretched over the full client area.
            Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            Me.Font = New Font("Tahoma", 9.75!, FontStyle.Bold)
            ' No component is set yet, so the panel starts with the text "Service Not Installed".
            UpdateUIState()
        End Sub

        ''' <summary>
        ''' The color setters repaint without comparing values, so assigning the same color still
        ''' invalidates.
        ''' </summary>
        Public Property BorderColor() As Color
            Get
                Return _borderColor
            End Get
            Set(ByVal value As Color)
                _borderColor = value
                Invalidate()
            End Set
        End Property

        Public Property Color1() As Color
            Get
                Return _color1
            End Get
            Set(ByVal value As Color)
                _color1 = value
                Invalidate()
            End Set
        End Property

        Public Property Color2() As Color
            Get
                Return _color2
            End Get
            Set(ByVal value As Color)
                _color2 = value
                Invalidate()
            End Set
        End Property

        <Category("Design")> _
        <Browsable(True)> _
        Public Property ServiceStateComponent() As ServiceStateComponent
            Get
                Return _serviceStateComp
            End Get
            Set(ByVal value As ServiceStateComponent)
                ' The reference check keeps a repeated assignment of the same component from
                ' subscribing a second handler.
                If value IsNot _serviceStateComp Then
                    If _serviceStateComp IsNot Nothing Then RemoveHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    _serviceStateComp = value
                    If _serviceStateComp IsNot Nothing Then AddHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    UpdateUIState()
                End If
            End Set
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Assigning Nothing removes the handler the component holds, so a component that
            ' outlives the panel no longer calls into it.
            If disposing Then Me.ServiceStateComponent = Nothing
            MyBase.Dispose(disposing)
        End Sub

        Private Sub ServiceStateComponent_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
            UpdateUIState()
        End Sub

        Private Sub UpdateUIState()
            Dim title As String = String.Empty
            If _serviceStateComp IsNot Nothing AndAlso _serviceStateComp.ApplicationDescription IsNot Nothing Then
                title = RadixApplicationDescription.GetApplicationDescriptionText(_serviceStateComp.ApplicationDescription) & " - "
            End If
            ' With description text "Scanner" and a running service this gives "Scanner - Service
            ' Running"; with no description it is just "Service Running".
            Me.Text = title & "Service " & ServiceStatusToolstripLabel.GetStatusText(_serviceStateComp)
            Invalidate()
        End Sub

        ' The title's height plus the padding; AutoSize uses it.
        Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
            ' An empty title is measured as "X", so the panel keeps one text row of height.
            Dim textSize As Size = TextRenderer.MeasureText(If(String.IsNullOrEmpty(Me.Text), "X", Me.Text), Me.Font)
            ' The width never drops below the proposed width, and the extra pixel in the height is
            ' the row the bottom border takes; for example, text 16 high with padding 3 top and
            ' bottom gives 23.
            Return New Size(Math.Max(proposedSize.Width, textSize.Width + Me.Padding.Horizontal), textSize.Height + Me.Padding.Vertical + 1)
        End Function

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            ' The gradient brush cannot be built from an empty rectangle, so a collapsed panel
            ' paints nothing.
            If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
            Using brush As New LinearGradientBrush(Me.ClientRectangle, _color1, _color2, LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brush, Me.ClientRectangle)
            End Using
            Using pen As New Pen(_borderColor)
                ' The border is drawn on the last pixel row, the row GetPreferredSize reserves
                ' with its extra pixel.
                e.Graphics.DrawLine(pen, 0, Me.Height - 1, Me.Width, Me.Height - 1)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The background has already been painted, so the text goes straight onto the gradient
            ' at the padding offset.
            TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Point(Me.Padding.Left, Me.Padding.Top), Me.ForeColor)
        End Sub

    End Class
End Namespace
