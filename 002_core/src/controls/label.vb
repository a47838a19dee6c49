Namespace controls
''' <summary>
''' A Label drawn with a chosen TextRenderingHint.
''' </summary>
Public Class label
    Inherits System.Windows.Forms.Label

    ''' <summary>
    ''' SystemDefault is the default, which leaves the Graphics hint as the system sets it.
    ''' </summary>
    <ComponentModel.Category("Appearance")>
    <ComponentModel.DefaultValue(Drawing.Text.TextRenderingHint.SystemDefault)>
    Public Property TextRenderingHint As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The hint is set before the base paint runs, so the drawing done in MyBase.OnPaint uses
        ' it.
        e.Graphics.TextRenderingHint = TextRenderingHint
        MyBase.OnPaint(e)
    End Sub
End Class
End Namespace
