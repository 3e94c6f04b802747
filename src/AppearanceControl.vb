''' <summary>
''' The appearance that the customizable tool strips share. Setting a new Renderer raises
''' AppearanceChanged, and each strip then draws with it.
''' </summary>
Public Class AppearanceControl
    Inherits System.ComponentModel.Component

    Private _Renderer As New ToolStripProfessionalRenderer

    Public Event AppearanceChanged As EventHandler

    Public Property Renderer() As ToolStripProfessionalRenderer
        Get
            Return _Renderer
        End Get
        Set(ByVal value As ToolStripProfessionalRenderer)
            _Renderer = value
            RaiseEvent AppearanceChanged(Me, EventArgs.Empty)
        End Set
    End Property
End Class
