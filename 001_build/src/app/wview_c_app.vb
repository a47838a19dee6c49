' Runs the viewer as a single-instance Windows Forms application. The constructor fixes instance
' behaviour and loads the shared settings once. The startup and next-instance handlers scan the
' command line for setting switches before handing it to the main form, and an embedded switch
' starts a COM server and holds back the normal main loop. The unhandled-exception handler builds
' a small report and lets the user decide whether to exit. The title properties combine product
' name, version, bitness, culture and the build-define string.
Option Compare Text

Namespace app
    Public Class wview_c_app : Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        ''' <summary>
        ''' Set only by the first app object constructed, together with settings, so later
        ''' constructions reuse both.
        ''' </summary>
        Public Shared instance As wview_c_app
        Public Shared settings As wview_c_settings
        ''' <summary>
        ''' Becomes true in OnRun; the next-instance handler uses it to choose between starting the
        ''' run and reactivating the existing form.
        ''' </summary>
        Private is_run_main As Boolean = False
        Public ReadOnly Property is_app_did_runned As Boolean
            Get
                Return is_run_main
            End Get
        End Property

        Public Sub New()
            MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.ApplicationDefined)

            ' A second launch then ends and forwards its command line to OnStartupNextInstance of
            ' the first process.
            Me.IsSingleInstance = True

            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
            If instance Is Nothing Then
                instance = Me
                settings = New wview_c_settings()
                settings.load()
            End If
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            MainForm = New build_с.MainForm
        End Sub

        Protected Overrides Sub OnRun()
            is_run_main = True
            ' Unload registration must succeed before the base run starts; a failure throws and
            ' aborts startup.
            If Not viewer_core.com_extended.common.unload_register() Then Throw New Exception("Какая то ошибка при регистрации выгрузки ядра")

            MyBase.OnRun()
        End Sub

        Protected Overrides Function OnStartup(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
            ' The parser returns true only when an embedded switch was seen; returning False then
            ' skips the main loop.
            If Not parse_setting_data(e.CommandLine) Then
                build_с.MainForm.cmd_parse(e.CommandLine)

                Return MyBase.OnStartup(e)
            Else
                Return False ' вернуть, чтобы не запускался главный цикл
            End If
        End Function

        Protected Overrides Sub OnStartupNextInstance(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs)
            If Not parse_setting_data(e.CommandLine) Then
                ' If the first process started embedded and never ran, a normal second launch
                ' starts the run now; otherwise the form is parsed, shown and brought forward.
                If Not is_run_main Then
                    build_с.MainForm.cmd_parse(e.CommandLine)
                    OnRun()
                Else
                    build_с.MainForm.cmd_parse(e.CommandLine)
                    build_с.MainForm.form.try_show()
                    e.BringToForeground = True
                End If
            End If
        End Sub

        Private Function parse_setting_data(ByVal arguments As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            Dim is_embedded_start As Boolean = False
            For Each cmd_line As String In arguments
                ' Each argument is split by sep_command, and its first piece, with leading
                ' command_prefix characters trimmed and lowercased, is the command. Only
                ' single-piece arguments act; two-piece and unknown commands are ignored.
                Dim params = cmd_line.Split(entry_point.sep_command, StringSplitOptions.RemoveEmptyEntries)
                If Not params Is Nothing AndAlso params.Length > 0 Then
                    Dim cmd As String = LCase(params(0).TrimStart(entry_point.command_prefix))
                    Dim cmd_params_count As Integer = params.Count
                    Select Case cmd_params_count
                        Case 1
                            Select Case cmd
                                Case "reset"
                                    ' Replaces the loaded settings with a fresh object that is not
                                    ' loaded, discarding stored values.
                                    settings = New wview_c_settings
                                Case "embedded", "embedding"
                                    ' The flag tells the COM server whether the main run has not
                                    ' yet happened.
                                    viewer_core.COM.common.start_exe_com_server(Not is_run_main)
                                    is_embedded_start = True
                            End Select
                        Case 2
                    End Select
                End If
            Next
            Return is_embedded_start
        End Function

        Private Sub wview_c_app_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            If Not e.Exception Is Nothing Then
                Dim ar_key() = New String() {"file_extension"}
                Dim ar_value() = New String() {""}
                ' The lookup can fail when no file is open; the empty default is then kept.
                Try
                    ar_value(0) = build_с.MainForm.form.view.file.file_info.extension
                Catch ex As Exception
                End Try

                Dim report_info As New System.Collections.Specialized.NameValueCollection
                For i As Integer = 0 To ar_key.Length - 1
                    report_info.Add(ar_key(i), ar_value(i))
                Next
                report_info.Add("plugins", viewer_core.plug_in.common.ond.ToString())
                Using err As New core._error_report
                    ' ExitApplication is true only when the user picks the application_exit answer
                    ' in the dialog.
                    e.ExitApplication = err.ShowDialog(e.Exception, wview_c_app.full_title, True, report_info) = core._error_report.answer.application_exit
                End Using
            End If
        End Sub

        Public Shared ReadOnly Property full_title() As String
            Get
                Return Application.ProductName + " " + System.Text.RegularExpressions.Regex.Replace(My.Application.Info.Version.ToString, "(\.0)+$", "") + " x" + (IntPtr.Size * 8).ToString + " " + Threading.Thread.CurrentThread.CurrentCulture.Name + " " + preprocessor_define
            End Get
        End Property
        Public Shared ReadOnly Property title() As String
            Get
                Return Application.ProductName
            End Get
        End Property

        Public Shared ReadOnly Property product_version() As String
            Get
                Return Application.ProductName + String.Format(" {0}.{1}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor)
            End Get
        End Property
        Public Shared ReadOnly Property product_version_platform_local() As String
            Get
                Return build_с.app.wview_c_app.product_version + " x" + (IntPtr.Size * 8).ToString + " " + Threading.Thread.CurrentThread.CurrentCulture.Name
            End Get
        End Property

        Public Shared ReadOnly Property preprocessor_define() As String
            Get
                ' The Static local is computed once; joining the list with "+" gives "release" for
                ' its single entry.
                Static define As String = (Function()
                                               Dim ardefine As List(Of String) = New List(Of String) From {
                                                   "release"
                                               }
                                               Return Join(ardefine.ToArray(), "+")
                                           End Function)()
                Return define
            End Get
        End Property
    End Class
End Namespace
