' Builds action views into a context menu. It reuses the tool strip builder's tree walk but makes
' every definition, group and default group a ToolStripMenuItem. Groups therefore become submenus,
' and their children are added to that menu item's DropDownItems.
Imports System.Windows.Forms

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions
    Public Class ContextMenuStripActionViewBuilder
        Inherits ToolStripActionViewBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal menuStrip As ContextMenuStrip)
            MyBase.New(menuStrip)
        End Sub

        ''' <summary>
        ''' Plain actions become menu items rather than tool strip buttons, so they line up with the
        ''' other entries in the menu.
        ''' </summary>
        Protected Overrides Function CreateToolStripItemForActionViewDefinition(ByVal parentViewItem As ToolStripActionViewBuilder.ToolStripViewItem, ByVal actionViewDefn As ELBEFEN.Dravimex.Tools.UI.Controls.Actions.IActionViewDefinition) As System.Windows.Forms.ToolStripItem
            Return New ToolStripMenuItem
        End Function

        Protected Overrides Function CreateToolStripItemForActionViewGroup(ByVal parentViewItem As ToolStripActionViewBuilder.ToolStripViewItem, ByVal actionViewDefn As ELBEFEN.Dravimex.Tools.UI.Controls.Actions.IActionViewDefinition) As System.Windows.Forms.ToolStripItem
            Return New ToolStripMenuItem
        End Function

        ''' <summary>
        ''' Default groups become ordinary submenu items here, not split buttons.
        ''' </summary>
        Protected Overrides Function CreateToolStripItemForDefaultActionViewGroup(ByVal parentViewItem As ToolStripActionViewBuilder.ToolStripViewItem, ByVal actionViewDefn As ELBEFEN.Dravimex.Tools.UI.Controls.Actions.IActionViewDefinition) As System.Windows.Forms.ToolStripItem
            Return New ToolStripMenuItem
        End Function

    End Class
End Namespace
