' Provides transient overlay forms that run on background threads. The base class keeps its window
' topmost, click-through and unfocused, and paints centered text. Once shown, it pumps messages
' until the subclass's show_while returns False, then hides itself, which ends ShowDialog.
' mouse_follow centers a half-transparent image on the cursor while a mouse button is held and
' rescales it for per-monitor DPI. text_message shows one black caption box for a set time.
' mono_show_form updates a live caption on its own thread, or else starts a new one through
' show_form.
Imports core.extensions
Imports core.background
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading

Partial Friend MustInherit Class form_notify

#Region " functions - since these are base for all background threads "
	''' <summary>
	''' change to always visible - per work in this http://stackoverflow.com/questions/2391284/forcing-a-window-to-be-visible-without-stealing-focus-win-forms
	''' </summary>
	Protected Overrides ReadOnly Property CreateParams() As CreateParams
		Get
			Dim cp As CreateParams = MyBase.CreateParams
			'WS_EX_NOACTIVATE Or WS_EX_LAYERED Or WS_EX_TRANSPARENT Or WS_EX_TOPMOST Or WS_EX_NOPARENTNOTIFY
			cp.ExStyle = &H8000000 Or &H80000 Or &H20 Or &H8 Or &H4
			Return cp
		End Get
	End Property
	Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
		Get
			Return True
		End Get
	End Property

	'only on vista+
	Private dpi_per_monitor As Boolean
	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)
		' mouse_follow reads this on every timer tick to decide whether to rescale when the cursor
		' changes monitor.
		dpi_per_monitor = dpi_awareness() = PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware
	End Sub
	'manually handle the scales on each form show -
	Private current_scale As SizeF = New Size(1, 1)
	Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
		If (specified And BoundsSpecified.Size) <> BoundsSpecified.None Then
			' current_scale multiplies up every size factor applied, so the ratio of a monitor's
			' DPI to it gives the factor still needed. For example, at 1.5 it takes 1/1.5 to
			' return to a 1.0 monitor.
			current_scale.scale(factor)
		End If
		MyBase.ScaleControl(factor, specified)
	End Sub
#End Region
#Region " mouse follow image "
	''' <summary> creates a mouse follow image with the cursor in the place specified.  aka.  putting the cursor in the image point to the form at the current cursor position </summary>
	Public Shared Sub follow_mouse_image(image As Bitmap, in_image_mouse_point As Point, text As String)
		' Each image gets its own pool thread. ShowDialog blocks that thread until the Shown loop
		' ends and hides the form, and only then is the form disposed.
		ThreadPool.QueueUserWorkItem(Sub()
										 Dim ff As New mouse_follow With {
											 .in_image_point = in_image_mouse_point,
											 .paint_text = text,
											 .Size = image.Size,
											 .image = image
										 }
										 ff.ShowDialog()
										 ff.Dispose()
									 End Sub)
	End Sub
	Public Class mouse_follow
		Inherits form_notify
		Public image As Bitmap
		Public background_image As Bitmap
		Public in_image_point As Point = Point.Empty
		''' <summary>
		''' A Windows Forms timer, so its ticks run on the pool thread that owns the form and pumps
		''' its messages.
		''' </summary>
		Private WithEvents follow_timer As New System.Windows.Forms.Timer With {.Interval = 10}
		Private Const DX As Int32 = 5, DY As Int32 = 15
		Private last_cursor, current_cursor As Point

		Public Sub New()
			StartPosition = FormStartPosition.Manual
		End Sub

		Protected Overrides Sub Dispose(disposing As Boolean)
			If disposing Then follow_timer.Dispose()
			MyBase.Dispose(disposing)
		End Sub

		Private Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As Point) As Int32

		Private Sub follow_timer_Tick(sender As Object, e As EventArgs) Handles follow_timer.Tick
			GetCursorPos(current_cursor)
			' Nothing is done unless the cursor has moved since the last tick.
			If current_cursor <> last_cursor Then
				last_cursor = current_cursor
				If dpi_per_monitor Then
					Dim dpi = dpi_scale(Screen.FromPoint(current_cursor))
					Dim factor = New SizeF(dpi.Width / current_scale.Width, dpi.Height / current_scale.Height)
					' For example, a 100x40 form at scale 1 moved to a 1.5 monitor becomes 150x60
					' at the cursor minus (75,30), with the font refitted. Bounds already places
					' it, so the tick exits early.
					If factor.Width <> 1 OrElse factor.Height <> 1 Then
						current_scale.scale(factor)
						Dim new_size = Size.multiply(factor)
						Dim new_loc = current_cursor - new_size.divide(2)
						Font = make_font_for_size(paint_text, new_size)
						Bounds = New Rectangle(new_loc, new_size)
						Exit Sub
					End If
				End If
				' Keeps the form centered on the cursor.
				Location = current_cursor - Size.divide(2)
			End If
		End Sub
		Protected Overrides Sub OnHandleCreated(e As EventArgs)
			MyBase.OnHandleCreated(e)
			' The font is fitted once the handle exists, because Size has been set by then.
			Font = make_font_for_size(paint_text, Size)
		End Sub

		Protected Overrides Sub OnPaint(e As PaintEventArgs)
			'background should not exist for this
			Dim rec = ClientRectangle
			' The main image is preferred, and background_image is drawn only when the main image
			' can't be used.
			If image.can_use Then
				e.Graphics.DrawImage(image, rec)
			ElseIf background_image.can_use Then
				e.Graphics.DrawImage(background_image, rec)
			End If
			MyBase.OnPaint(e)
		End Sub
		Protected Overrides Function show_while() As Boolean
			' The form stays up while any mouse button is held, as during a drag.
			Return MouseButtons > System.Windows.Forms.MouseButtons.None
		End Function
		Private Sub mouse_follow_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
			If Visible Then
				' The timer starts only once the form is shown. Opacity rises from the
				' constructor's 0 only after the first paint.
				follow_timer.Enabled = True
				Refresh()
				Opacity = 0.5
			End If
		End Sub

		Protected Overrides Sub OnSizeChanged(e As EventArgs)
			GetCursorPos(current_cursor)
			' Any size change re-centers the form on the current cursor position.
			Location = current_cursor - Size.divide(2)
			MyBase.OnSizeChanged(e)
		End Sub
	End Class
#End Region
#Region " show text message "
	Public Shared Sub show_message(text As String, in_bounds As Rectangle, Optional pause_in_ms As Int32 = pause_time)
		text_message.mono_show_form(text, in_bounds, pause_in_ms)
	End Sub

	Public Class text_message
		Inherits form_notify
		Public time_off As Date
		Private Shared current As text_message

		Private Shared show_form As New mono_function(Of Object())(AddressOf _show_form, ThreadPriority.BelowNormal)
		Private Shared Sub _show_form(o() As Object, ct As Object)
			' o holds the text, the bounds and an optional pause. Without a third item the pause
			' is 1000 ms.
			Dim text As String = o(0), in_bounds As Rectangle = o(1)
			Dim pause_in_ms As Int32 = pause_time
			If o.GetUpperBound(0) > 1 Then pause_in_ms = o(2)
			' Blank text only disposes any existing caption and returns without showing anything.
			If String.IsNullOrWhiteSpace(text) Then
				If current IsNot Nothing Then
					current.Dispose()
					current = Nothing
				End If
				Exit Sub
			ElseIf current Is Nothing Then
				current = New text_message
			End If
			Dim m = current
			m.update_data_and_show(text, in_bounds, pause_in_ms)
			' Blocks until time_off passes and the form hides itself.
			m.ShowDialog()
			m.Dispose()
		End Sub


		''' <summary> static allowing for just show as message with out creating form </summary>
		Public Shared Sub mono_show_form(text As String, in_bounds As Rectangle, Optional pause_in_ms As Int32 = pause_time)
			Dim c = current
			' A live caption is updated on its own thread. Blank text ends it by setting time_off
			' to now, so show_while turns False.
			If c IsNot Nothing AndAlso c.IsHandleCreated AndAlso Not c.IsDisposed Then
				If String.IsNullOrWhiteSpace(text) Then
					c.BeginInvoke(Sub() c.time_off = Now)
				Else
					c.BeginInvoke(Sub() c.update_data_and_show(text, in_bounds, pause_in_ms))
				End If
			Else
				show_form.run({text, in_bounds, pause_in_ms})
			End If
		End Sub
		Private Sub update_data_and_show(text As String, in_bounds As Rectangle, Optional pause_in_ms As Int32 = pause_time)
			Dim dpi = dpi_scale(Screen.FromPoint(in_bounds.get_center))
			' Base size 24, scaled by dpiY_scale and by the target monitor's DPI.
			Font = inter_font(24 * dpiY_scale * dpi.Height)
			' Text wraps at the bounds width less 20 pixels of padding, and 20 is added back to
			' each dimension.
			Dim desired_size = calc_size(text, in_bounds.Size, New Padding(10), Font)
			BackColor = Color.Black
			ForeColor = Color.White
			Bounds = New Rectangle(in_bounds.GetCenter - desired_size.divide(2), desired_size)

			paint_text_edge = False
			time_off = Now.AddMilliseconds(pause_in_ms)
			If Visible Then
				' While visible, the form repaints only when the text differs. time_off is still
				' extended, so repeated calls keep it on screen.
				If paint_text <> text Then
					paint_text = text
					Refresh()
				End If
			Else
				paint_text = text
			End If
			time_off = Now.AddMilliseconds(pause_in_ms)
		End Sub

		Protected Overrides Function show_while() As Boolean
			Return Now < time_off
		End Function
		Private Sub text_message_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
			If Visible Then
				Refresh()
				Opacity = 0.7
			Else
				' Clearing the shared instance on hide makes the next call create a fresh form.
				current = Nothing
			End If

		End Sub
	End Class
#End Region

	Private paint_text As String = ""
	Private paint_text_edge As Boolean = True

	Protected MustOverride Function show_while() As Boolean
	''' <summary>
	''' Shared by forms on different threads, so every measurement locks it.
	''' </summary>
	Private Shared measure_graph As Object = create_measurement_graphics()
	Public Sub New()
		MyBase.New()
		InitializeComponent()
		SetStyle(ControlStyles.Selectable, False)
		SetStyle(ControlStyles.ContainerControl, False)
		SetStyle(ControlStyles.UserPaint, True)
		SetStyle(ControlStyles.AllPaintingInWmPaint, False)
		SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
		' Starts invisible. Painting is skipped until a subclass raises Opacity.
		Opacity = 0
		StartPosition = FormStartPosition.Manual
		Location = Point.Empty
	End Sub

	Private Sub off_loop()
		While show_while()
			' Polls every millisecond. DoEvents keeps timer ticks and BeginInvoke calls running on
			' this thread.
			Threading.Thread.Sleep(1)
			Application.DoEvents()
		End While
	End Sub
	Private Const pause_time As Int32 = 1000
	''' <summary>
	''' Steps up from size 8 until the text no longer fits, then backs off by one. If it fits at 12
	''' but not 13, it returns 12; if it still fits at 300, it returns 301. Empty text gives the
	''' default font.
	''' </summary>
	Private Shared Function make_font_for_size(text As String, size As Size) As Font
		If String.IsNullOrEmpty(text) Then Return Control.DefaultFont
		Dim fsize = 8
		SyncLock measure_graph
			While fsize <= 300
				Dim test = measure_graph.MeasureString(text, inter_font(fsize), Int32.MaxValue)
				If test.Width > size.Width OrElse test.Height > size.Height Then
					fsize -= 1
					Exit While
				End If
				fsize += 1
			End While
		End SyncLock
		Return inter_font(fsize)
	End Function
	Private Shared Function calc_size(ByVal text As String, in_size As Size, padding As Padding, font As Font) As Size
		If Not String.IsNullOrEmpty(text) Then
			SyncLock measure_graph
				' For empty text the function returns an empty Size.
				Return measure_graph.MeasureString(text, font, in_size.Width - padding.Horizontal).ToSize + padding.Size
			End SyncLock
		End If
	End Function
	Private Sub notify_screen_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		' Blank text or zero opacity draws nothing.
		If String.IsNullOrWhiteSpace(paint_text) OrElse Opacity <= 0 Then Exit Sub
		Dim rec = ClientRectangle
		e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
		' By default text is white with a black outline. text_message turns this off and uses its
		' ForeColor instead.
		If paint_text_edge Then
			e.Graphics.print_text_with_edge(rec, StringAlignment.Center, StringAlignment.Center, paint_text, Font, Brushes.White, Brushes.Black, 1)
		Else
			e.Graphics.print_text(rec, StringAlignment.Center, StringAlignment.Center, paint_text, Font, New SolidBrush(ForeColor))
		End If
	End Sub
	Private Sub form_notify_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
	End Sub

	Private Sub form_notify_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
		' Runs the wait loop, then hiding the form ends the ShowDialog call that is waiting.
		If Visible Then
			off_loop()
			Visible = False
		End If
	End Sub
End Class
