' What a tabbed MDI view supplies: the client area within given window bounds, painting of the MDI
' area, and hit testing of a point.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ELBEFEN.Dravimex.Tools.UI.Mdi

    Public Interface ITabbedMdiView

        Function CalculateClientArea(ByVal windowBounds As Rectangle) As Rectangle
        Sub OnPaintMdiArea(ByVal e As PaintEventArgs)
        Function GetHitTest(ByVal pt As Point) As WindowHitTestRegions

    End Interface
End Namespace
