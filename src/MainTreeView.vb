''' <summary>
''' The folder tree: one MyMainTreeView filling the control, which draws each node as its
''' NodeTag's text followed by a count.
''' </summary>
Public Class MainTreeView
    Inherits UserControl

    Private tree As New MyMainTreeView

    ''' <summary>
    ''' Every node added through Nodes carries one of these as its Tag.
    ''' </summary>
    Public Class NodeTag
        Public Text As String
    End Class

    Public Sub New()
        tree.Dock = DockStyle.Fill
        Controls.Add(tree)
    End Sub

    Public ReadOnly Property Nodes() As TreeNodeCollection
        Get
            Return tree.Nodes
        End Get
    End Property
End Class
