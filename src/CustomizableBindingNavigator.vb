''' <summary>
''' Extends the binding navigator so that its ToolStrip renderer follows a shared AppearanceControl.
''' Assigning Appearance unhooks the old instance's events and adopts the new renderer.
''' OnAppearanceControlChanged then hooks AppearanceChanged and Disposed on the new instance and
''' raises AppearanceControlChanged. With no appearance, a fresh ToolStripProfessionalRenderer is
''' used. When the appearance changes, its renderer is reapplied together with the RoundedEdges
''' flag. When it is disposed, the link is cleared and the navigator falls back to the default
''' renderer.
''' </summary>
Public Class CustomizableBindingNavigator
    Inherits BindingNavigator

    Private _Appearance As AppearanceControl
    Private _RoundedEdges As Boolean

    Public Sub New()
        RoundedEdges = True
    End Sub

    ''' <summary>
    ''' These attributes hide the property from the property grid and keep it out of
    ''' designer-generated code, so it has to be assigned in code at run time.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Appearance() As AppearanceControl
        Get
            Return _Appearance
        End Get
        Set(ByVal value As AppearanceControl)
            If _Appearance IsNot Nothing Then
                RemoveHandler _Appearance.AppearanceChanged, AddressOf AppearanceControl_AppearanceChanged
                RemoveHandler _Appearance.Disposed, AddressOf AppearanceControl_Disposed
            End If
            _Appearance = value
            If value IsNot Nothing Then Me.Renderer = value.Renderer
            Me.Invalidate()
            OnAppearanceControlChanged(EventArgs.Empty)
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
Public Property RoundedEdges() As Boolean
        Get
            Return _RoundedEdges
        End Get
        Set(ByVal value As Boolean)
            ' The value is only stored here. It reaches the renderer the next time the appearance
            ' raises AppearanceChanged.
            _RoundedEdges = value
        End Set
    End Property

    Public Event AppearanceControlChanged As EventHandler

    Protected Overridable Sub OnAppearanceControlChanged(ByVal e As System.EventArgs)
        If Appearance IsNot Nothing Then
            AddHandler Appearance.AppearanceChanged, AddressOf AppearanceControl_AppearanceChanged
            AddHandler Appearance.Disposed, AddressOf AppearanceControl_Disposed
            Renderer = Appearance.Renderer
        Else
            Renderer = New ToolStripProfessionalRenderer
        End If
        Invalidate()

        RaiseEvent AppearanceControlChanged(Me, e)
    End Sub

    Private Sub AppearanceControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
        Appearance = Nothing
        OnAppearanceControlChanged(EventArgs.Empty)
    End Sub

    Private Sub AppearanceControl_AppearanceChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Renderer = Appearance.Renderer
        ' The appearance's renderer must be a ToolStripProfessionalRenderer, or CType throws
        ' InvalidCastException.
        CType(Me.Renderer, ToolStripProfessionalRenderer).RoundedEdges = _RoundedEdges
        Me.Invalidate()
    End Sub
End Class
