' A TreeView that highlights the node under the mouse and the selected node with background fills.
' Mouse moves, clicks and a one-shot timer update the hot node in Hot_Tracking_Node and the last
' node touched in the Shared currentNode, which every instance writes. Each change calls Refresh,
' so the DrawNode handler repaints against the new state, and native double buffering, switched on
' when the handle is created, keeps these full repaints from flickering.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Web

Public Class MyTreeView
    Inherits System.Windows.Forms.TreeView

    Private Declare Function SendMessageA Lib "User32" (hWnd As IntPtr, m As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Const TVM_SETEXTENDEDSTYLE As Integer = &H1100 + 44
    Private Const TVS_EX_DOUBLEBUFFER As Integer = &H4

    Public Shared currentNode As TreeNode

    Public Hot_Tracking_Node As TreeNode
    Public WithEvents Timer1 As Windows.Forms.Timer

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        ' The message takes the style mask in wParam and the value in lParam; passing the flag in
        ' both turns on double buffering and leaves the other extended styles as they are.
        SendMessageA(Handle, TVM_SETEXTENDEDSTYLE, CType(TVS_EX_DOUBLEBUFFER, IntPtr), CType(TVS_EX_DOUBLEBUFFER, IntPtr))
        MyBase.OnHandleCreated(e)
    End Sub

    Private Sub MyTreeView_MouseDown(sender As Object, e As Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me.Refresh()
        End If

    End Sub

    Private Sub MyTreeView_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' GetNodeAt returns Nothing over empty space, so moving off every node also counts as a
        ' change and clears the highlight.
        currentNode = Me.GetNodeAt(e.X, e.Y)

        If currentNode IsNot Hot_Tracking_Node Then
            Hot_Tracking_Node = currentNode
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' DrawNode is raised only in an owner-draw DrawMode. A node that is both selected and hot gets
    ''' the selected color, since that branch is tested first.
    ''' </summary>
    Private Sub MyTreeView_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles Me.DrawNode

        Dim aBrush As SolidBrush
        aBrush = New SolidBrush(ColorTranslator.FromHtml("#e9eef1"))
       
        If Me.DrawSelectedItem = False Then
            If e.Node.Equals(Me.Hot_Tracking_Node) Then
                e.Graphics.FillRectangle(aBrush, e.Bounds)
                aBrush.Dispose()
                Exit Sub
            End If
        Else
            If e.Node.Equals(Me.SelectedNode) Then
                aBrush.Color = System.Drawing.ColorTranslator.FromHtml("#c0dcea")
                e.Graphics.FillRectangle(aBrush, e.Bounds)
            Else
                If e.Node.Equals(Me.Hot_Tracking_Node) Then
                    e.Graphics.FillRectangle(aBrush, e.Bounds)
                End If
            End If
        End If
        aBrush.Dispose()

       
    End Sub
    Private Sub MyTreeView_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        ' Cursor.Position is in screen coordinates, hence the conversion to client space before
        ' the hit test.
        currentNode = Me.GetNodeAt(Me.PointToClient(System.Windows.Forms.Cursor.Position))

        If currentNode IsNot Hot_Tracking_Node Then
            Hot_Tracking_Node = currentNode
            Me.Refresh()
        End If
        ' Disabling after the check makes each enabling of the timer give one tick.
        Me.Timer1.Enabled = False
    End Sub

    Private Sub MyTreeView_NodeMouseClick(sender As Object, e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles Me.NodeMouseClick

        currentNode = e.Node
        Me.SelectedNode = currentNode
        CurrentSelectedNode = currentNode
        Me.Refresh()

    End Sub

    Public CurrentSelectedNode As TreeNode
    ''' <summary>
    ''' True by default; when False only the hot-node fill is drawn and the selection is not
    ''' highlighted.
    ''' </summary>
    Public DrawSelectedItem As Boolean


    Public Sub New()

        Timer1 = New System.Windows.Forms.Timer()

        DrawSelectedItem = True

    End Sub

End Class
