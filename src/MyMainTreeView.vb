Imports System
Imports System.Drawing
Imports System.Windows.Forms

Friend Class MyMainTreeView
    Inherits System.Windows.Forms.TreeView

    Public Sub New()
        ' Only the text is owner drawn. Lines, glyphs and check boxes are still drawn by the
        ' control.
        drawMode = TreeViewDrawMode.OwnerDrawText
    End Sub

    ''' <summary>
    ''' MyBase.OnDrawNode is not called, so DrawNode event handlers on this control are never
    ''' raised.
    ''' </summary>
    Protected Overrides Sub OnDrawNode(ByVal e As DrawTreeNodeEventArgs)
        Dim state As TreeNodeStates = e.State
        Dim nodeFont As Font = If(e.Node.NodeFont, e.Node.TreeView.Font)
        Dim foreColor As Color = e.Node.ForeColor
        If foreColor = Color.Empty Then foreColor = e.Node.TreeView.ForeColor

        ' Every node's Tag must be a MainTreeView.NodeTag, or this throws during painting. The
        ' text is rebuilt from the tag on every draw, and set only when it differs, since setting
        ' it repaints the node.
        Dim text As String = DirectCast(e.Node.Tag, MainTreeView.NodeTag).Text + " (" & CStr(123) & ")"
        If e.Node.Text <> text Then e.Node.Text = text

        ' The selection highlight shows only while the control has focus. Unfocused, the selected
        ' node paints like any other.
        If e.Node Is e.Node.TreeView.SelectedNode And Focused Then
            foreColor = SystemColors.HighlightText
            e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
            ControlPaint.DrawFocusRectangle(e.Graphics, e.Bounds, foreColor, SystemColors.Highlight)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, nodeFont, e.Bounds, foreColor, TextFormatFlags.[Default])
        Else
            e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, nodeFont, e.Bounds, foreColor, TextFormatFlags.[Default])
        End If
    End Sub
End Class
