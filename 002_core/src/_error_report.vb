''' <summary>
''' Modal error dialog that shows an exception's full text under a title and returns whether the
''' user chose to exit or continue the application. The constructor wires the exit and continue
''' buttons to set current_answer and close the form. The ShowDialog overload fills the text box,
''' title and stored report data, then blocks on the base modal dialog. The send button passes the
''' stored exception, the shown title and the extra info to globals.send_exception_report.
''' </summary>
Public Class _error_report

    Public Enum answer
        application_exit
        application_continue
    End Enum
    ''' <summary>
    ''' Starting at exit means closing the window by any other route, such as the title bar, still
    ''' returns application_exit.
    ''' </summary>
    Dim current_answer As answer = answer.application_exit

    Dim add_send_info As Specialized.NameValueCollection = Nothing
    Dim exception As Exception

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        AddHandler exit_btn.Click, Sub()
                                       current_answer = answer.application_exit
                                       Close()
                                   End Sub
        AddHandler continue_btn.Click, Sub()
                                           current_answer = answer.application_continue
                                           Close()
                                       End Sub

        title_label.Font = New Drawing.Font(Drawing.SystemFonts.MenuFont.FontFamily, 20.0F, FontStyle.Bold)

        'translate form
        globals.localize(Me)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Overloads Function ShowDialog(ex As Exception, title As String, Optional beta As Boolean = False, Optional info As Specialized.NameValueCollection = Nothing) As answer
        TextBox1.Text = ex.ToString
        title_label.Text = title
        ' Kept in fields so the send button handler can report the same exception and info after
        ' the dialog is open.
        add_send_info = info
        exception = ex

        If beta Then
            send_report_btn.Visible = False
            send_report_btn.PerformClick()
        End If


        ' Blocks until a button handler or a window close ends the dialog; current_answer holds
        ' the last choice made.
        MyBase.ShowDialog()
        Return current_answer
    End Function

    Private Sub send_report_btn_Click(sender As Object, e As EventArgs) Handles send_report_btn.Click
        globals.send_exception_report(exception, title_label.Text, add_send_info)
    End Sub

    Private Sub _error_report_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
