' Keeps the viewer controls' global settings, loaded once on first use of the module, and provides
' helpers for notifications, the overlay font and printing. print sets up a dialog and a document
' whose handlers scale the image to the printable area and orient each page by the image's shape.
Imports System.Drawing.Printing
Imports viewer_core
Imports core.extensions

Public Module viewer_controls_globals
    Public settings As New viewer_controls_settings
    ''' <summary>
    ''' As a module constructor this runs once, before any member of the module is first used, so
    ''' settings is loaded before anything reads it.
    ''' </summary>
    Sub New()
        settings.load()
    End Sub

    ''' <summary>
    ''' Calling this empty method triggers the module constructor, and with it the settings load.
    ''' </summary>
    Friend Sub ensure_loaded()

    End Sub


    Public Sub show_notify_topmost_message(ByVal text As String, ByVal in_bounds As Rectangle, _
                                           Optional ByVal pause_time As Integer = 1000)
        form_notify.show_message(text, in_bounds, pause_time)
    End Sub

    ''' <summary>
    ''' Prefers bold from the first resource family that supports it, then regular from the first
    ''' that supports regular. If there are no families, or none offers either style, it uses the
    ''' system default font's family.
    ''' </summary>
    Public Function inter_font(ByVal size_in_points As Single) As Font
        If core.globals.resources.fonts.Families.Count > 0 Then
            For Each ff In core.globals.resources.fonts.Families
                If ff.IsStyleAvailable(FontStyle.Bold) Then
                    Return New Font(ff, size_in_points, FontStyle.Bold, GraphicsUnit.Point)
                End If
            Next
            For Each ff In core.globals.resources.fonts.Families
                If ff.IsStyleAvailable(FontStyle.Regular) Then
                    Return New Font(ff, size_in_points, FontStyle.Regular, GraphicsUnit.Point)
                End If
            Next
        End If
        Return New Font(SystemFonts.DefaultFont.FontFamily, size_in_points, GraphicsUnit.Point)
    End Function


    Public Sub print(ByVal img As image.universal, ByVal over As System.Windows.Forms.IWin32Window)
        Dim pd As New PrintDialog()
        Dim doc As PrintDocument = New PrintDocument()
        pd.Document = doc
        pd.AllowSomePages = False
        pd.UseEXDialog = True
        pd.AllowSelection = False
        pd.PrinterSettings.Collate = False

        ' A 1200x800 image prints landscape. A square image prints portrait because its width is
        ' not greater than its height.
        pd.PrinterSettings.DefaultPageSettings.Landscape = img.width > img.height
        AddHandler doc.PrintPage, Sub(sender As Object, _
                                      e As Drawing.Printing.PrintPageEventArgs)

                                      Dim pa = e.PageSettings.PrintableArea.to_integer
                                      ' The image is drawn at the page origin, sized by
                                      ' get_size_to_resample for the printable area's integer
                                      ' width and height.
                                      Dim rects As New Rectangle(Point.Empty, img.size.get_size_to_resample(pa.Width, pa.Height))
                                      Dim g = e.Graphics
                                      g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                                      g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                                      g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                                      g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                      g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                                      e.Graphics.DrawImage(img.bitmap, rects)
                                  End Sub

        AddHandler doc.QueryPageSettings, Sub(ByVal sender As Object, ByVal e As Drawing.Printing.QueryPageSettingsEventArgs)
                                              e.PageSettings.Landscape = img.width > img.height
                                          End Sub

        With doc.PrinterSettings
            .Collate = False
            .Copies = 1
        End With
        ' The dialog is queued on the owner's message loop (Mono pumps no WPF dispatcher), so this method returns before the dialog
        ' appears. Printing starts only on OK.
        CType(over, Control).BeginInvoke(Sub()
                                                                              If pd.ShowDialog(over) = DialogResult.OK Then
                                                                                  pd.Document.Print()
                                                                              End If
                                                                          End Sub)

    End Sub
End Module
