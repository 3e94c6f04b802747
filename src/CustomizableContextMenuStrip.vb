''' <summary>
''' Ties the context menu's ToolStrip renderer to an AppearanceControl. The setter unhooks the
''' previous instance's events. OnAppearanceControlChanged then hooks AppearanceChanged and Disposed
''' on the new instance, applies its renderer and raises AppearanceControlChanged. Clearing the
''' appearance, whether directly or through its disposal, resets the menu to a new
''' ToolStripProfessionalRenderer.
''' </summary>
Public Class CustomizableContextMenuStrip
	Inherits ContextMenuStrip

	Private _Appearance As AppearanceControl

	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public Property Appearance() As AppearanceControl
		Get
			Return _Appearance
		End Get
		Set(ByVal value As AppearanceControl)
			' The handlers come off before the field is replaced, because
			' OnAppearanceControlChanged adds them again for whatever instance is current.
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
		' Unlike the navigator and the panel, this menu pushes no RoundedEdges value into the
		' renderer.
		Me.Renderer = Appearance.Renderer
		Me.Invalidate()
	End Sub
End Class
