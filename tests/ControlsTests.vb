Imports System.Drawing
Imports System.Windows.Forms

Public Class ControlsTests
    <Fact>
    Public Sub ToolStripsDrawWithTheSharedAppearance()
        ' Each strip is checked once. The panel and the navigator have RoundedEdges turned off and
        ' are expected to copy that onto every renderer they receive. The context menu strip is
        ' given no such setting, and its renderer is expected to keep RoundedEdges True.
        CheckAppearance(New CustomizableContextMenuStrip, False)
        CheckAppearance(New CustomizableToolStripPanel With {.RoundedEdges = False}, True)
        CheckAppearance(New CustomizableBindingNavigator With {.RoundedEdges = False}, True)
    End Sub

    ''' <summary>
    ''' control is typed Object so the same steps run on three unrelated strip types; Appearance and
    ''' Renderer are resolved by late binding at run time, which Option Strict Off allows.
    ''' </summary>
    Private Sub CheckAppearance(ByVal control As Object, ByVal hasRoundedEdges As Boolean)
        Dim changed As Integer = 0
        ' The event is attached through reflection because late binding cannot use AddHandler;
        ' changed counts how often it is raised.
        control.GetType().GetEvent("AppearanceControlChanged").AddEventHandler(control, New EventHandler(Sub() changed += 1))
        Dim appearance As New AppearanceControl
        control.Appearance = appearance
        Assert.Same(appearance.Renderer, control.Renderer)
        ' Assigning an appearance raises the event once and gives the control the component's
        ' current renderer.
        Assert.Equal(1, changed)

        Dim renderer As New ToolStripProfessionalRenderer
        appearance.Renderer = renderer
        Assert.Same(renderer, control.Renderer)
        ' With hasRoundedEdges True, the control's RoundedEdges False is expected on the new
        ' renderer; with False, the renderer keeps True.
        Assert.Equal(Not hasRoundedEdges, renderer.RoundedEdges)

        ' Disposing the component clears the control's Appearance, and the control falls back to a
        ' new renderer of its own rather than keeping the one the component held.
        appearance.Dispose()
        Assert.Null(control.Appearance)
        Assert.IsType(Of ToolStripProfessionalRenderer)(control.Renderer)
        Assert.NotSame(renderer, control.Renderer)

        ' a component that is no longer the control's appearance no longer reaches it
        Dim other As New AppearanceControl
        control.Appearance = other
        ' After Appearance is cleared, a later renderer change on the old component must not be
        ' applied to the control.
        control.Appearance = Nothing
        other.Renderer = New ToolStripProfessionalRenderer
        Assert.NotSame(other.Renderer, control.Renderer)
    End Sub

    ''' <summary>
    ''' The subclass exposes MyTreeView's protected handlers, so the tests can drive hover, click
    ''' and painting without real input.
    ''' </summary>
    Private Class TestTreeView
        Inherits MyTreeView
        Public Sub MoveMouse(ByVal location As Point)
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, location.X, location.Y, 0))
        End Sub
        Public Sub ClickNode(ByVal node As TreeNode)
            OnNodeMouseClick(New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0))
        End Sub
        Public Function DrawnColor(ByVal node As TreeNode) As Color
            ' The node is painted into a 20 by 20 bitmap and the centre pixel is sampled; that
            ' pixel lies inside the background that the handler fills.
            Using picture As New Bitmap(20, 20), graphics As Graphics = graphics.FromImage(picture)
                OnDrawNode(New DrawTreeNodeEventArgs(graphics, node, New Rectangle(0, 0, 20, 20), TreeNodeStates.Default))
                Return picture.GetPixel(10, 10)
            End Using
        End Function
    End Class

    <Fact>
    Public Sub MyTreeViewHighlightsTheHotAndTheSelectedNode()
        Using form As New Form, tree As New TestTreeView With {.Dock = DockStyle.Fill, .DrawMode = TreeViewDrawMode.OwnerDrawAll}
            Dim first As TreeNode = tree.Nodes.Add("first"), second As TreeNode = tree.Nodes.Add("second")
            form.Controls.Add(tree)
            form.Show()
            ' DoEvents lets the form create the handle and lay out the nodes, so Bounds holds real
            ' positions before the mouse is moved.
            Application.DoEvents()

            tree.MoveMouse(New Point(second.Bounds.X + 2, second.Bounds.Y + 2))
            Assert.Same(second, tree.Hot_Tracking_Node)
            tree.ClickNode(first)
            Assert.Same(first, tree.SelectedNode)
            Assert.Same(first, tree.CurrentSelectedNode)

            ' The selected node is expected to draw in one colour and the hot node in another.
            ' Once DrawSelectedItem is off, the selected node draws in the hot colour when it is
            ' also the hot node.
            Assert.Equal(ColorTranslator.FromHtml("#c0dcea").ToArgb(), tree.DrawnColor(first).ToArgb())
            Assert.Equal(ColorTranslator.FromHtml("#e9eef1").ToArgb(), tree.DrawnColor(second).ToArgb())
            tree.DrawSelectedItem = False
            tree.Hot_Tracking_Node = first
            Assert.Equal(ColorTranslator.FromHtml("#e9eef1").ToArgb(), tree.DrawnColor(first).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub MainTreeViewShowsEachNodeAsItsTagAndACount()
        Using form As New Form, folders As New MainTreeView With {.Dock = DockStyle.Fill}
            folders.Nodes.Add(New TreeNode With {.Tag = New MainTreeView.NodeTag With {.Text = "Inbox"}})
            folders.Nodes.Add(New TreeNode With {.Tag = New MainTreeView.NodeTag With {.Text = "Sent"}})
            form.Controls.Add(folders)
            form.Show()
            folders.Refresh()
            Application.DoEvents()
            ' After a refresh, each node's Text is expected to be its tag's text followed by a
            ' count of 123 in brackets, even though nothing set Text directly.
            Assert.Equal({"Inbox (123)", "Sent (123)"}, folders.Nodes.Cast(Of TreeNode).Select(Function(node) node.Text))
        End Using
    End Sub
End Class
