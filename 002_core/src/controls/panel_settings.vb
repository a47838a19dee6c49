Namespace controls
''' <summary>
''' The container of one settings page; its controls flow from top to bottom.
''' </summary>
Public Class panel_settings
    Inherits FlowLayoutPanel
    Public Sub New()
        FlowDirection = FlowDirection.TopDown
        WrapContents = False
    End Sub
    ' Each control takes the page width less its margins (the designer sizes show it), so a path
    ' box on a page narrower than designed keeps its buttons in view.
    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        For Each c As Control In Controls
            c.Width = ClientSize.Width - c.Margin.Horizontal
        Next
        MyBase.OnLayout(levent)
    End Sub
End Class
End Namespace
