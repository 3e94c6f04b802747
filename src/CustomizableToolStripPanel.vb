''' <summary>
''' Extends the ToolStripPanel so that its renderer follows a shared AppearanceControl and applies
''' its own RoundedEdges flag on top of it. The Appearance setter and OnAppearanceControlChanged
''' handle unhooking, rehooking, renderer swapping and raising AppearanceControlChanged. Disposal of
''' the appearance resets the panel to a plain ToolStripProfessionalRenderer.
''' </summary>
Public Class CustomizableToolStripPanel
	Inherits ToolStripPanel

	Private _Appearance As AppearanceControl
	Private _RoundedEdges As Boolean

	Public Sub New()
		' The field starts as False, so this assignment passes the change check and writes True
		' into the current renderer during construction.
		RoundedEdges = True
	End Sub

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
			If value IsNot Nothing Then Renderer = value.Renderer
			Me.Invalidate()
			OnAppearanceControlChanged(EventArgs.Empty)
		End Set
	End Property

	<System.ComponentModel.Browsable(True)>
	Public Property RoundedEdges() As Boolean
		Get
			Return _RoundedEdges
		End Get
		Set(ByVal value As Boolean)
			' Setting an equal value does nothing. A change is written straight into the current
			' renderer, which must be a ToolStripProfessionalRenderer for the cast to succeed.
			If _RoundedEdges <> value Then
				_RoundedEdges = value
				CType(Renderer, ToolStripProfessionalRenderer).RoundedEdges = _RoundedEdges
				Me.Invalidate()
			End If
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
		Renderer = Appearance.Renderer
		' This reapplies the panel's flag to the renderer that was just taken from the appearance.
		CType(Renderer, ToolStripProfessionalRenderer).RoundedEdges = _RoundedEdges
		Me.Invalidate()
	End Sub
End Class
