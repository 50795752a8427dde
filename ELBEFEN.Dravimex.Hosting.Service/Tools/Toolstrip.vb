Imports System.ComponentModel

Namespace Global.ELBEFEN.Dravimex.Tools.UI.Controls
    ''' <summary>
    ''' A tool strip that can draw a line along its bottom edge, to sit flush on the control below.
    ''' It stands in this assembly, not with the tools library, whose ToolStrip uses it would bind
    ''' to it (names are case-blind).
    ''' </summary>
    Public Class Toolstrip
        Inherits System.Windows.Forms.ToolStrip

        Private _bottomBorder As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        <DefaultValue(False)> _
        <Category("Appearance")> _
        Public Property BottomBorder() As Boolean
            Get
                Return _bottomBorder
            End Get
            Set(ByVal value As Boolean)
                If _bottomBorder <> value Then
                    _bottomBorder = value
                    Me.Invalidate()
                End If
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            If _bottomBorder Then
                Using pen As New System.Drawing.Pen(System.Drawing.SystemColors.ControlDark)
                    e.Graphics.DrawLine(pen, 0, Me.Height - 1, Me.Width, Me.Height - 1)
                End Using
            End If
        End Sub

    End Class
End Namespace
