' Provides a modal dialog for viewing and editing camera profiles held in camera.camera_profiles,
' grouped first by MIME type and then by camera name. open fills the two combo boxes and triggers
' mimes_box_TextChanged, which loads the chosen profile into camera_profile and splits its keys
' between the corrections list (tag<=>value keys) and the plain values list. Selecting a list
' entry copies it into the edit boxes. Save handlers write through camera.get_camera, delete
' handlers remove from camera_profile, and each edit handler ends by calling mimes_box_TextChanged
' to rebuild both lists. The whole profile set can also be cleared or serialized to a file.
Imports viewer_core.db
Imports core.extensions

Friend Class camera_profile_editor

#Region "opens form"

    ''' <summary>
    ''' Setting the texts may already raise TextChanged; the explicit call still loads the lists for
    ''' the given pair before the modal dialog shows, and the form is disposed once it closes.
    ''' </summary>
    Public Shared Sub open(camera As String, mime_type As String)
        Dim inst As New camera_profile_editor
        inst.mimes_box.Text = mime_type
        inst.cameras_box.Text = camera
        inst.mimes_box_TextChanged(Nothing, Nothing)
        inst.ShowDialog()
        inst.Dispose()
    End Sub

#End Region


#Region "form"

    ''' <summary>
    ''' Joins key and value in the values list; values_SelectedIndexChanged splits on it to recover
    ''' the key.
    ''' </summary>
    Private Const sepatrator As String = " [=] "

#End Region

    Private Sub close_button_Click(sender As Object, e As EventArgs) Handles close_button.Click
        Me.Close()
    End Sub

#Region "cameras box"

    'collection to get new cameras if available
    Private Sub cameras_box_DropDown(sender As Object, e As EventArgs) Handles cameras_box.DropDown
        cameras_box.Items.Clear()
        ' Keeps MIME keys containing the typed text, e.g. "jpeg" gives the pattern "*jpeg*", which
        ' matches "image/jpeg"; a blank box matches every key.
        Dim s = "*" & like_literal(mimes_box.Text) & "*"
        If String.IsNullOrWhiteSpace(mimes_box.Text) Then s = "*"

        For Each File In camera.camera_profiles
            If File.Key Like s Then
                For Each camera In File.Value
                    ' Several MIME types can list the same camera, so each name is added once.
                    If Not cameras_box.Items.Contains(camera.Key) Then
                        cameras_box.Items.Add(camera.Key)
                    End If
                Next
            End If
        Next 'mime type
    End Sub

    ''' <summary>
    ''' Escapes Like wildcards by wrapping each of [ ? * # in brackets so typed text matches
    ''' literally, e.g. "a*b" becomes "a[*]b".
    ''' </summary>
    Private Shared Function like_literal(t As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each ch In t
            If "[?*#".IndexOf(ch) >= 0 Then sb.Append("[" & ch & "]") Else sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

#End Region

#Region "mimes box"

    'collection to get new mimes if available
    Private Sub mimes_box_DropDown(sender As Object, e As EventArgs) Handles mimes_box.DropDown
        mimes_box.Items.Clear()
        Dim s = "*" & like_literal(cameras_box.Text) & "*"
        If String.IsNullOrWhiteSpace(cameras_box.Text) Then s = "*"
        ' Keeps MIME types with at least one camera whose name contains the camera box text; Exit
        ' For stops after the first match so each type is added once.
        For Each File In camera.camera_profiles
            If Not mimes_box.Items.Contains(File.Key) Then
                For Each camera In File.Value
                    If camera.Key Like s Then
                        mimes_box.Items.Add(File.Key)
                        Exit For
                    End If
                Next 'camera
            End If 'add mime type once
        Next 'mime type
    End Sub

    ''' <summary>
    ''' Profile of the selected mime and camera, filled by try_get_camera. The delete handlers
    ''' change it by key; the save handlers store through camera.get_camera.
    ''' </summary>
    Dim camera_profile As Dictionary(Of String, String)

    'mime file gets updated if any cheks are fine
    Private Sub mimes_box_TextChanged(sender As Object, e As EventArgs) Handles mimes_box.TextChanged, cameras_box.TextChanged
        corrections.Items.Clear()
        values.Items.Clear()
        'clean all values
        tag_cor.Text = ""
        val_cor.Text = ""
        newtag_cor.Text = ""
        newval_cor.Text = ""
        tag_val.Text = ""
        val_val.Text = ""
        ' A fresh empty profile is set before the early exits, so when either box is blank the
        ' selection and delete handlers work on an empty dictionary.
        camera_profile = New Dictionary(Of String, String)
        'camera changed
        Dim cam = cameras_box.Text
        If String.IsNullOrWhiteSpace(cam) Then Exit Sub
        'mime type changed
        Dim mime = mimes_box.Text
        If String.IsNullOrWhiteSpace(mimes_box.Text) Then Exit Sub
        'all fine - add rows
        corrections.BeginUpdate()
        values.BeginUpdate()
        If camera.try_get_camera(mime, cam, camera_profile) Then
            ' A key is a correction only if it splits into two non-empty parts on "<=>", e.g.
            ' "Make<=>Canon"; "Make" or "<=>Canon" (one part once empty entries are removed) is
            ' listed in values as key [=] value.
            For Each profile_node In camera_profile
                'таги для коррекции заполняются только при наличии и одного и второго
                'если значение при наличии только одного - ничего не коректируется а выдается как обычный параметр
                If profile_node.Key.Split({"<=>"}, 2, StringSplitOptions.RemoveEmptyEntries).Count = 2 Then
                    corrections.Items.Add(profile_node.Key)
                Else
                    values.Items.Add(profile_node.Key & sepatrator & profile_node.Value)
                End If
            Next
        Else
            ' A failed lookup of a known MIME type sets the profile to Nothing; the delete buttons
            ' need an empty one.
            camera_profile = New Dictionary(Of String, String)
        End If
        corrections.EndUpdate()
        values.EndUpdate()
    End Sub

    'corrections
    Private Sub corrections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles corrections.SelectedIndexChanged
        If corrections.SelectedIndex < 0 Then Exit Sub
        Dim key_event = corrections.Items(corrections.SelectedIndex)
        'clear items and complicated
        tag_cor.Text = ""
        val_cor.Text = ""
        newtag_cor.Text = ""
        newval_cor.Text = ""
        'parse key-value event
        Dim c As String
        ' The stored value holds CRLF-separated replacement lines of the form tag<=>value; lines
        ' that lack either part are skipped below.
        If Not camera_profile.TryGetValue(key_event, c) Then Exit Sub
        Dim k = CStr(key_event).Split({"<=>"}, 2, StringSplitOptions.RemoveEmptyEntries)
        If k.Count = 2 Then
            tag_cor.Text = k(0)
            val_cor.Text = k(1)
        End If
        ' Splits into at most 100 pieces and drops blank lines.
        Dim repl = c.Split({vbCrLf}, 100, StringSplitOptions.RemoveEmptyEntries)
        For Each r In repl
            Dim v = r.Split({"<=>"}, 2, StringSplitOptions.RemoveEmptyEntries)
            If v.Count = 2 Then
                newtag_cor.Text.add_line(v(0))
                newval_cor.Text.add_line(v(1))
            End If
        Next
    End Sub

    'сохранение выбранного события корррекции
    Private Sub save_cor_Click(sender As Object, e As EventArgs) Handles save_cor.Click
        Dim ke = tag_cor.Text & "<=>" & val_cor.Text
        ' Blank lines are dropped from both boxes, so tags and values pair by position: tags
        ' "A","B" with values "1","2" store "A<=>1" CRLF "B<=>2".
        Dim repl = newtag_cor.Text.Split({vbCrLf}, 100, StringSplitOptions.RemoveEmptyEntries)
        Dim repv = newval_cor.Text.Split({vbCrLf}, 100, StringSplitOptions.RemoveEmptyEntries)
        If repl.Count <> repv.Count Then
            MsgBox("has no correct tags and values count", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' With both boxes empty, the upper bound is -1, the array is empty and the stored value
        ' becomes an empty string.
        Dim value(0 To repl.GetUpperBound(0)) As String
        For i = 0 To repl.GetUpperBound(0)
            value(i) = repl(i) & "<=>" & repv(i)
        Next
        ' The key is rebuilt from the tag and value boxes, so editing them saves under a new key
        ' and leaves the old entry in place.
        camera.get_camera(mimes_box.Text, cameras_box.Text)(ke) = Join(value, vbCrLf)
        'refresh form
        mimes_box_TextChanged(Nothing, Nothing)
    End Sub

    Private Sub delete_cor_Click(sender As Object, e As EventArgs) Handles delete_cor.Click
        Dim ke = tag_cor.Text & "<=>" & val_cor.Text
        ' Removes the key from the dictionary filled by try_get_camera; the refresh then reloads
        ' the lists from camera.
        camera_profile.Remove(ke)
        'clear elements
        tag_cor.Text = ""
        val_cor.Text = ""
        newtag_cor.Text = ""
        newval_cor.Text = ""
        'refresh form
        mimes_box_TextChanged(Nothing, Nothing)
    End Sub

    'values
    Private Sub save_val_Click(sender As Object, e As EventArgs) Handles save_val.Click
        ' Adds the key or overwrites its value; a camera without a profile gets one.
        camera.get_camera(mimes_box.Text, cameras_box.Text)(tag_val.Text) = val_val.Text
        'refresh form
        mimes_box_TextChanged(Nothing, Nothing)
    End Sub

    Private Sub delete_val_Click(sender As Object, e As EventArgs) Handles delete_val.Click
        ' Works on the dictionary filled by try_get_camera, like delete_cor_Click.
        camera_profile.Remove(tag_val.Text)
        're initialaze boxes
        tag_val.Text = ""
        val_val.Text = ""
        'refresh form
        mimes_box_TextChanged(Nothing, Nothing)
    End Sub

#End Region


    'DELETE ALL
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Only Yes proceeds; No and Cancel leave every profile untouched.
        If MsgBox("DELETE ALL DATA OF ALL CAMERAS?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub
        camera.camera_profiles.Clear()
        'refresh form
        mimes_box_TextChanged(Nothing, Nothing)
    End Sub


    Private Sub camera_profile_editor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    Private Sub values_SelectedIndexChanged(sender As Object, e As EventArgs) Handles values.SelectedIndexChanged
        If values.SelectedIndex < 0 Then Exit Sub
        Dim curitem = values.Items(values.SelectedIndex)
        tag_val.Text = ""
        val_val.Text = ""
        ' Only the key is taken from the display text; the value is read from camera_profile, so a
        ' value that contains the separator stays whole.
        Dim p = Split(curitem, sepatrator, 2)
        Dim v As String
        If camera_profile.TryGetValue(p(0), v) Then
            tag_val.Text = p(0)
            val_val.Text = v
        End If
    End Sub

    Private Sub save_file_Click(sender As Object, e As EventArgs) Handles save_file.Click
        Dim SaveFileDialog1 As New SaveFileDialog
        With SaveFileDialog1
            ' The dialog suggests camera.db in the application's startup folder.
            .AddExtension = True
            .Filter = "(не сопоставленный формат) (*.db)|*.db| Все файлы (*.*)|*.*"
            .DefaultExt = "db"

            .FileName = "camera"

            .FilterIndex = 1
            .InitialDirectory = Application.StartupPath

            ' Writes the whole MIME-to-camera profile set through core.serialization.helper.save;
            ' a cancelled dialog writes nothing.
            If .ShowDialog = DialogResult.OK Then core.serialization.helper.save(camera.camera_profiles, .FileName)
        End With
    End Sub

    Private Sub GroupBox4_Enter(sender As Object, e As EventArgs) Handles GroupBox4.Enter

    End Sub
End Class
