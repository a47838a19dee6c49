''' <summary>
''' File associations against Mono's registry emulation, kept in a folder of its own
''' (MONO_REGISTRY_PATH, set before the first registry access). Mono has no RegistrationServices, so
''' the program's helper stops at the provider's COM registration; the other tests use a helper
''' of the same class without the thumbnail provider's append step.
''' </summary>
Public Class file_assoc_tests

    ''' <summary>
    ''' The Guid in the folder name gives each run an empty registry of its own, so keys from
    ''' earlier runs cannot change the before and after dumps.
    ''' </summary>
    Private Shared ReadOnly registry_dir As String = (Function()
                                                          Dim d = IO.Path.Combine(IO.Path.GetTempPath(), "file_assoc_tests_" & Guid.NewGuid.ToString("N"))
                                                          Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", d)
                                                          Return d
                                                      End Function)()

    ''' <summary>
    ''' This is declared after registry_dir, and shared fields initialize in order, so the variable
    ''' is already set when this helper is built. The only handler given removes the thumbnail
    ''' provider for "." plus the extension, and no handler adds one.
    ''' </summary>
    Private Shared ReadOnly helper As New viewer_core.formats.file_associations(Nothing, Sub(s, e) viewer_core.explorer.thumbnail_provider.remove_thumbnail_provider("." & e.extension), Nothing, Nothing)

    ''' <summary>
    ''' The name, values and subkeys are built recursively into one string, which is compared whole
    ''' to show the registry is unchanged. This assumes GetValueNames and GetSubKeyNames list in the
    ''' same order on each call.
    ''' </summary>
    Private Shared Function dump(key As RegistryKey) As String
        Dim sb As New Text.StringBuilder(key.Name & vbLf)
        For Each v In key.GetValueNames
            sb.Append(v & "=" & CStr(key.GetValue(v)) & vbLf)
        Next
        For Each sk In key.GetSubKeyNames
            sb.Append(dump(key.OpenSubKey(sk)))
        Next
        Return sb.ToString
    End Function

    Private Shared Function parse(ParamArray args As String()) As Boolean
        ' parse_action_commands is private and shared, so reflection calls it. The args array is
        ' wrapped in another array because Invoke takes the list of parameters.
        Return GetType(build_с.app.entry_point).GetMethod("parse_action_commands", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {args})
    End Function

    <Fact>
    Public Sub associations_switch_appends_and_removes()
        ' gif is appended first, so that the -gif part of the switch has something to remove.
        helper.append("gif")
        Dim program_helper = viewer_controls._file_assoc.file_assoc_helper
        ' The switch goes through the program's helper, so this helper is swapped in to keep
        ' append clear of COM registration. Finally puts the program's helper back for the other
        ' tests.
        viewer_controls._file_assoc.file_assoc_helper = helper
        Try
            ' As the checks below show, this one switch appends jpg, png and bmp and removes gif.
            Assert.True(parse("/associations=jpg+png-gif,bmp"))
        Finally
            viewer_controls._file_assoc.file_assoc_helper = program_helper
        End Try
        For Each ext In {"jpg", "png", "bmp"}
            Assert.Equal(helper.class_type_name_for_ext(ext), Registry.ClassesRoot.OpenSubKey("." & ext).GetValue(Nothing))
            Assert.Equal(helper.command_string, Registry.ClassesRoot.OpenSubKey(helper.class_type_name_for_ext(ext) & "\shell\open\command").GetValue(Nothing))
        Next
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".gif"))
        ' Removal deletes both the extension key and the class key it pointed to.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(helper.class_type_name_for_ext("gif")))
    End Sub

    <Fact>
    Public Sub append_then_remove_leaves_the_registry_as_it_was()
        Dim before = dump(Registry.ClassesRoot)
        helper.append("tif")
        ' This shows that append wrote something, so the final Equal cannot pass merely because
        ' nothing changed.
        Assert.NotEqual(before, dump(Registry.ClassesRoot))
        helper.remove("tif")
        Assert.Equal(before, dump(Registry.ClassesRoot))
    End Sub

    <Fact>
    Public Sub program_append_stops_at_com_registration_and_keeps_its_keys()
        Dim h = viewer_controls._file_assoc.file_assoc_helper
        Assert.Throws(Of NotImplementedException)(Function() h.append("dib"))
        ' The extension key and its open command were written before the throw, and they stay in
        ' place.
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(".dib"))
        Assert.Equal(h.command_string, Registry.ClassesRoot.OpenSubKey(h.class_type_name_for_ext("dib") & "\shell\open\command").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub program_append_of_an_excluded_type_claims_neither_entry_for_the_provider()
        Dim h = viewer_controls._file_assoc.file_assoc_helper
        ' Unlike dib, this call is expected not to throw, and it writes no ShellEx key under the
        ' extension or under its class.
        h.append("png")
        Assert.Equal(h.class_type_name_for_ext("png"), Registry.ClassesRoot.OpenSubKey(".png").GetValue(Nothing))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".png\ShellEx"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(h.class_type_name_for_ext("png") & "\ShellEx"))
    End Sub

    ''' <summary>
    ''' Here os_type is unknown, so the provider was written under the IExtractImage key: removal
    ''' deletes that key, and a kept key without it gets none.
    ''' </summary>
    <Fact>
    Public Sub removal_on_the_older_system_branch_deletes_its_own_key_and_creates_none()
        Const extract_image = "ShellEx\{BB2E617C-0920-11D1-9A0B-00C04FC2D6C1}"
        helper.append("jpe")
        helper.append("jpeg")
        ' The provider's entry under .jpe is written by hand. .jpeg gets only an extra value, so
        ' its key must survive removal with that value kept.
        Registry.ClassesRoot.CreateSubKey(".jpe\" & extract_image).SetValue(Nothing, GetType(viewer_core.explorer.viewer_thumbnail_provider).GUID.ToString("B"))
        Registry.ClassesRoot.CreateSubKey(".jpeg").SetValue("Content Type", "image/jpeg")
        helper.remove("jpe")
        helper.remove("jpeg")
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".jpe"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(helper.class_type_name_for_ext("jpe")))
        Assert.Equal("image/jpeg", Registry.ClassesRoot.OpenSubKey(".jpeg").GetValue("Content Type"))
        ' Even though the .jpeg key is kept, removal adds no ShellEx key to it.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".jpeg\ShellEx"))
    End Sub

    ''' <summary>
    ''' Another user has no admin rights: the switch writes nothing, the message box names it and
    ''' the program exits with 5 once the box is answered.
    ''' </summary>
    <Fact>
    Public Sub switch_without_admin_rights_exits_with_5()
        ' This test process has admin rights itself, so exit code 5 must come from the child,
        ' which runs as another user.
        Assert.True(core.globals.has_admin_rights)
        Dim home = IO.Directory.CreateDirectory(registry_dir & "_home").FullName
        ' The folder is made world-writable, so the other user can write under the HOME it is
        ' given.
        Process.Start("chmod", "777 " & home).WaitForExit()
        Dim before = dump(Registry.ClassesRoot)
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "build.exe")
        ' setpriv runs the program as uid and gid 65534 with no groups, in the background. The
        ' shell then waits up to 60 seconds for a window titled exactly build, presses Return in
        ' it to answer the box, and waits for the program to end.
        Dim ps As New ProcessStartInfo("sh", "-c ""setpriv --reuid=65534 --regid=65534 --clear-groups mono '" & exe & "' /associations_add=jpg & p=$!; " &
                                       "w=$(timeout 60 xdotool search --sync --name '^build$' | head -1); xdotool key --window $w Return; wait $p""") With {.UseShellExecute = False}
        ps.EnvironmentVariables("HOME") = home
        Using p = Process.Start(ps)
            ' The 90-second limit leaves room for the 60-second wait for the window.
            Assert.True(p.WaitForExit(90000))
            Assert.Equal(5, p.ExitCode)
        End Using
        ' The dump taken before the run must match, so the refused switch wrote nothing at all.
        Assert.Equal(before, dump(Registry.ClassesRoot))
    End Sub
End Class
