''' <summary>
''' Drives viewer_core directly and shows no form of its own; the only window is the camera profile
''' editor, which the core opens. It covers folder and list queues, loading with EXIF orientation,
''' metadata reading, the folder property cache and its read stream, the buffer manager, multi-frame
''' pictures, shell copy, move and delete with their undo, and bookmark history. Pictures come from
''' the pictures module, each in a fresh temporary folder, so a queue opened there sees only the
''' files the test wrote. Both tests that call f.load first push the file under a throwaway owner
''' object and remove that owner afterwards. The tests that change the recycle bin, sort or grouping
''' put the old value back in Finally.
''' </summary>
Public Class viewer_core_tests

    ''' <summary>
    ''' As the program opens one file: a folder queue around it, the file loaded at full size.
    ''' </summary>
    <Fact>
    Public Sub opened_file_is_loaded_and_its_folder_cache_is_read_back()
        ' The folder is new, so the queue opened in it holds only the three pictures written here.
        Dim folder = new_folder()
        write_picture(folder, "a.jpg", 40, 30, Color.Red)
        ' The program opens the name the file system spells, as open_files does.
        Dim png = core.IOF.common.file.get_fs_name(write_picture(folder, "b.png", 50, 20, Color.FromArgb(0, 255, 0)))
        write_picture(folder, "c.bmp", 10, 10, Color.Blue)

        Dim q As New viewer_core.queue_some_files.directory()
        q.open(png)
        ' One element for each of a.jpg, b.png and c.bmp.
        Assert.Equal(3, q.stores(0).elements.Count)
        Dim f = viewer_core.queue.get_file(png)
        ' Assert.Same shows that the queue and get_file share one file object.
        Assert.Same(f, q.current_item.top)
        Dim owner As New Object
        ' The same owner object is removed at the end of the test.
        viewer_core.buffer.manager.push(owner, {f}, 1920, 1080)

        Assert.True(f.load(viewer_core.file.load_options.default_options))
        Dim img = f.images.image
        Assert.Equal(New Size(50, 20), img.size)
        ' PNG is lossless, so exact ARGB values can be checked: green at (10, 10) and
        ' write_picture's black pixel at (0, 0).
        Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb, img.Bitmap.GetPixel(10, 10).ToArgb)
        Assert.Equal(Color.Black.ToArgb, img.Bitmap.GetPixel(0, 0).ToArgb)

        viewer_core.cache.common.save_properties({f})
        ' save_properties writes viewer.speed_cache into the picture's own folder.
        Assert.True(File.Exists(Path.Combine(folder, "viewer.speed_cache")))
        ' Clearing the holders makes load_properties read the cache file on disk rather than
        ' anything kept in memory.
        viewer_core.cache.holders.clear()
        ' Another run of the program finds the size in the cache before loading anything.
        Dim again = viewer_core.file.from_file(png)
        ' The width 50 comes back from the cache without load being called.
        Assert.True(viewer_core.cache.common.load_properties(again))
        Assert.Equal("50", again.properties("viewer_general.image_width").ToString)
        viewer_core.buffer.manager.remove(owner)
    End Sub

    <Fact>
    Public Sub exif_orientation_turns_the_loaded_jpeg()
        Dim folder = new_folder()
        Dim jpg = write_picture(folder, "turned.jpg", 40, 20, Color.White)
        add_exif(jpg, "NIKON CORPORATION", 6)
        Dim f = viewer_core.file.from_file(jpg)
        Dim owner As New Object
        viewer_core.buffer.manager.push(owner, {f}, 1920, 1080)
        Assert.True(f.load(viewer_core.file.load_options.default_options))
        ' 40x20 becomes 20x40 once the file is turned.
        Assert.Equal(New Size(20, 40), f.images.image.size)
        ' Orientation 6 turns clockwise, so the black top-left corner goes to the top right.
        Dim bmp = f.images.image.Bitmap
        ' JPEG is lossy, so the pixels are judged by brightness: the black corner must read below
        ' 0.3, the white body above 0.7.
        Assert.True(bmp.GetPixel(19, 0).GetBrightness < 0.3)
        Assert.True(bmp.GetPixel(0, 0).GetBrightness > 0.7)
        viewer_core.buffer.manager.remove(owner)
    End Sub

    <Fact>
    Public Sub read_metadata_reads_the_tags_of_a_jpeg()
        Dim folder = new_folder()
        Dim jpg = write_picture(folder, "tagged.jpg", 16, 16, Color.Gray)
        add_exif(jpg, "NIKON CORPORATION", 3)
        Dim f = viewer_core.file.from_file(jpg)
        ' Reading is tracked per file: the flag is False before read_metadata and True after it.
        Assert.False(viewer_core.properties.exif_internal.is_metadata_readed(f))
        Assert.True(viewer_core.properties.exif_internal.read_metadata(f))
        Assert.True(viewer_core.properties.exif_internal.is_metadata_readed(f))
        ' add_exif wrote orientation 3, and it appears both as the tag text and as f.orientation.
        Assert.Equal("3", f.properties("ExifIFD.Orientation").ToString)
        Assert.Equal(3, f.orientation)
        Assert.Equal("image/jpeg", f.properties("File.MIMEType").ToString)
    End Sub

    ''' <summary>
    ''' A comment segment (FF FE) between the start marker and the frame header, as scanners write.
    ''' </summary>
    <Fact>
    Public Sub read_metadata_reads_the_size_after_a_comment()
        ' The comment segment is inserted right after the two start bytes. Its length field counts
        ' its own two bytes: 2 + 7 for "scanned" gives 9, so the high byte is 0.
        Dim jpg = write_picture(new_folder(), "commented.jpg", 24, 12, Color.Gray)
        Dim data = File.ReadAllBytes(jpg)
        Dim comment = Text.Encoding.ASCII.GetBytes("scanned")
        Using output As New FileStream(jpg, FileMode.Create)
            output.Write(data, 0, 2)
            output.Write({&HFF, &HFE, 0, CByte(2 + comment.Length)}, 0, 4)
            output.Write(comment, 0, comment.Length)
            output.Write(data, 2, data.Length - 2)
        End Using
        Dim f = viewer_core.file.from_file(jpg)
        viewer_core.properties.exif_internal.read_metadata(f)
        ' Width and height must still come from the frame header when a comment comes before it.
        Assert.Equal("24", f.properties("ExifIFD.ImageWidth"))
        Assert.Equal("12", f.properties("ExifIFD.ImageHeight"))
    End Sub

    ''' <summary>
    ''' Properties go to the folder cache and back as bytes; an empty value is kept with the rest.
    ''' </summary>
    <Fact>
    Public Sub empty_values_survive_the_byte_round_trip_with_the_properties_after_them()
        Dim jpg = write_picture(new_folder(), "p.jpg", 4, 4, Color.Red)
        Dim f = viewer_core.file.from_file(jpg)
        ' Empty values sit between filled ones, so the value after each empty one is checked as
        ' well.
        Dim values As New Dictionary(Of String, String) From {
            {"ExifIFD.Model", "TC-100"}, {"ExifIFD.Artist", ""}, {"ExifIFD.ISO", "400"},
            {"ExifIFD.Copyright", ""}, {"ExifIFD.Make", "Canon"}, {"ExifIFD.UserComment", ""}}
        For Each kvp In values
            f.properties(kvp.Key) = kvp.Value
        Next
        Dim again = viewer_core.file.from_file(jpg)
        ' The bytes go into a second file object, starting at offset 0.
        again.properties.update_from_byte_array(f.properties.convert_data_to_bytes(), 0)
        For Each kvp In values
            Assert.Equal(kvp.Value, again.properties(kvp.Key))
        Next
    End Sub

    ''' <summary>
    ''' The editor as open_camera_profile_editor shows it for a camera with no profile yet (the
    ''' shipped table is empty): SAVE of a value stores it for the shown MIME type and camera and lists it.
    ''' </summary>
    <Fact>
    Public Sub camera_profile_editor_saves_a_first_value_for_a_new_camera()
        ' tagged.jpg from the test output folder has the model TC-100 used in the final assertion.
        Dim f = viewer_core.file.from_file(Path.Combine(AppContext.BaseDirectory, "tagged.jpg"))
        Assert.True(viewer_core.properties.exif_internal.read_metadata(f))
        Dim listed As String() = Nothing
        Dim failure As Exception = Nothing
        ' The asserts after open_camera_profile_editor need the call not to return until the
        ' editor closes. The timer ticks inside that message loop and stops itself, so it drives
        ' the editor once.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim editor = Application.OpenForms.OfType(Of viewer_core.camera_profile_editor).Single
                               Try
                                   editor.tag_val.Text = "Lens"
                                   editor.val_val.Text = "50mm"
                                   editor.save_val.PerformClick()
                                   listed = editor.values.Items.Cast(Of String).ToArray
                                   ' A second camera of the same MIME type has no profile yet.
                                   editor.cameras_box.Text = "TC-200"
                                   ' Deleting for a camera with no values must not throw; an
                                   ' exception would be caught into failure.
                                   editor.delete_val.PerformClick()
                               Catch ex As Exception
                                   ' An exception is stored rather than left to the message loop,
                                   ' so Assert.Null can report it.
                                   failure = ex
                               End Try
                               ' Close runs outside the Try, so the editor closes and the open
                               ' call returns even after a failure.
                               editor.Close()
                           End Sub
        t.Start()
        viewer_core.db.open_camera_profile_editor(f)
        Assert.Null(failure)
        Assert.Equal({"Lens [=] 50mm"}, listed)
        ' Values are stored by MIME type, then camera, then tag.
        Assert.Equal("50mm", viewer_core.db.camera.camera_profiles("image/jpeg")("TC-100")("Lens"))
    End Sub

    ''' <summary>
    ''' A view that never pushed holds the file it appends at the size it asks for.
    ''' </summary>
    <Fact>
    Public Sub a_view_that_never_pushed_may_append_a_file()
        Dim f = viewer_core.file.from_file(write_picture(new_folder(), "p.png", 4, 4, Color.Red))
        Dim owner As New Object
        ' append works even though this owner never called push.
        viewer_core.buffer.manager.append(owner, f, 640, 480)
        ' get_max_cached_dimensions reports the size that append asked for.
        Assert.Equal(New Size(640, 480), viewer_core.buffer.manager.get_max_cached_dimensions(f))
        viewer_core.buffer.manager.remove(owner)
    End Sub

    <Fact>
    Public Sub an_extracted_animation_keeps_its_first_frame_after_the_pic_is_disposed()
        ' An 8x8 picture with two frames, red first and then blue.
        Dim p As New viewer_core.pic_loader.pic.multi_pic(8, 8)
        For Each c In {Color.Red, Color.Blue}
            Dim frame As New Bitmap(8, 8)
            Using g = Graphics.FromImage(frame) : g.Clear(c) : End Using
            p.add(frame, New viewer_core.image.universal.frame_info_structure)
        Next
        Dim animation = p.extract.Single
        p.dispose()
        ' The extracted animation still reads red after p.dispose.
        Assert.Equal(Color.Red.ToArgb, animation.Bitmap.GetPixel(4, 4).ToArgb)
    End Sub

    <Fact>
    Public Sub a_cancelled_push_keeps_the_copy_it_would_replace()
        Dim f = viewer_core.file.from_file(write_picture(new_folder(), "p.png", 40, 30, Color.Red))
        Dim first As New viewer_core.image.universal(New Bitmap(40, 30))
        Assert.True(f.images.add(first))
        ' Every later update is cancelled, so add must return False and the first image stays
        ' current.
        AddHandler f.images.image_update, Sub(s, e) e.cancel = True
        Assert.False(f.images.add(New viewer_core.image.universal(New Bitmap(40, 20))))
        Assert.Same(first, f.images.image)
    End Sub

    ''' <summary>
    ''' The cache's read stream closes itself when idle and opens again on the next read; a rename
    ''' after that still tells its cache file to close.
    ''' </summary>
    <Fact>
    Public Sub a_cache_file_renamed_after_the_idle_close_is_reported()
        ' Any file can serve as the cache file; here it is a PNG under that name.
        Dim name = write_picture(new_folder(), "viewer.speed_cache", 4, 4, Color.Red)
        Dim s As New viewer_core.cache.shared_closed_read_stream(name)
        Dim closed As New Threading.ManualResetEventSlim
        AddHandler s.need_close, Sub() closed.Set()
        Dim bytes As Byte() = Nothing
        ' The first read opens the stream; setting status_open to False stands for the idle close,
        ' and the next read must open it again.
        Assert.True(s.try_read_bytes(0, bytes, 4))
        s.status_open = False
        Assert.True(s.try_read_bytes(0, bytes, 4))
        File.Move(name, name & ".old")
        ' The 2 s wait lets need_close arrive after File.Move has returned.
        Assert.True(closed.Wait(2000))
    End Sub

    <Fact>
    Public Sub folder_queue_sorts_by_name_and_groups_same_names()
        Dim folder = new_folder()
        ' img2 and img10 check number-aware name order; img1 in two formats checks grouping of
        ' same names.
        For Each name In {"img10.jpg", "img2.jpg", "img1.png", "img1.jpg"}
            write_picture(folder, name, 8, 8, Color.Red)
        Next
        Dim was = viewer_core.queue.grouping
        Try
            viewer_core.queue.set_sort("name", 1, False)
            viewer_core.queue.grouping = True
            Dim q As New viewer_core.queue_some_files.directory()
            q.open(core.IOF.common.file.get_fs_name(Path.Combine(folder, "img2.jpg")))
            Dim elements = q.stores(0).elements
            ' With grouping on there is one element per base name, in the order 1, 2, 10.
            Assert.Equal({"img1", "img2", "img10"}, elements.Select(Function(e) e.name).ToArray)
            ' jpg decodes before png, so it leads the group.
            Assert.Equal({"img1.jpg", "img1.png"}, elements(0).items.Select(Function(i) i.file_info.name).ToArray)
            ' The current item is the group of the opened file.
            Assert.Equal("img2", q.current_item.name)

            viewer_core.queue.grouping = False
            viewer_core.queue.set_sort("name", -1, False)
            ' refresh applies the new grouping and sort to the open queue, so each file becomes
            ' its own element again.
            q.refresh()
            ' Direction -1 gives exactly the reverse of img1.jpg, img1.png, img2.jpg, img10.jpg.
            Assert.Equal({"img10.jpg", "img2.jpg", "img1.png", "img1.jpg"}, q.stores(0).elements.Select(Function(e) e.top.file_info.name).ToArray)
        Finally
            viewer_core.queue.grouping = was
            ' The sort is set back to name with direction 1.
            viewer_core.queue.set_sort("name", 1, False)
        End Try
    End Sub

    <Fact>
    Public Sub folder_slider_walks_on_to_the_next_folder_of_a_path_given_with_slashes()
        Dim root = new_folder()
        Dim first = write_picture(Directory.CreateDirectory(Path.Combine(root, "f1")).FullName, "a.png", 4, 4, Color.Red)
        Dim second = write_picture(Directory.CreateDirectory(Path.Combine(root, "f2")).FullName, "b.png", 4, 4, Color.Blue)
        Dim q As New viewer_core.queue_directory_slider()
        q.open(first, True)
        ' Backslashes are turned into slashes before GetFileName, so the name is cut out whichever
        ' separator the path uses.
        Assert.Equal("b.png", Path.GetFileName(q.next_items(q.current_item, 1).Single.top.path.Replace("\"c, "/"c)))
    End Sub

    <Fact>
    Public Sub next_and_previous_stop_at_the_ends_of_a_list_unless_in_ring_mode()
        Dim folder = new_folder()
        Dim names = {"x1.png", "x2.png", "x3.png"}.Select(Function(n) write_picture(folder, n, 4, 4, Color.Red)).ToList
        Dim q As New viewer_core.queue_some_files(names)
        Dim first = q.current_item
        Dim last = q.last_item(Nothing)
        Assert.Equal(names(0), first.top.path)
        ' Without ring mode, nothing comes before the first item or after the last.
        Assert.Empty(q.previous_items(first, 1))
        Assert.Empty(q.next_items(last, 1))
        ' Asking for five after the first gives only the two that exist.
        Assert.Equal({names(1), names(2)}, q.next_items(first, 5).Select(Function(e) e.top.path).ToArray)
        ' In ring mode, after the last comes the first, and before the first comes the last.
        Assert.Same(first, q.next_items(last, 1, True).Single)
        Assert.Same(last, q.previous_items(first, 1, True).Single)
    End Sub

    <Fact>
    Public Sub history_keeps_the_newest_bookmarks_up_to_max()
        ' A random node name keeps bookmarks left by earlier runs out of this history.
        Dim history = viewer_core.bookmarks.common.root.get_or_create_child_node("test history " & Path.GetRandomFileName)
        history.add_bookmark_to_top("a", "/p/a", 2)
        history.add_bookmark_to_top("b", "/p/b", 2)
        history.add_bookmark_to_top("a", "/p/a", 2)
        history.add_bookmark_to_top("c", "/p/c", 2)
        ' With max 2: a, b gives b, a; adding a again moves it up to a, b; adding c gives c, a and
        ' drops b.
        Assert.Equal({"/p/c", "/p/a"}, history.items.Cast(Of viewer_core.bookmarks.bookmark).Select(Function(b) b.path).ToArray)
        ' Asking for the node by its name again returns the same node, not a second one.
        Assert.Same(history, viewer_core.bookmarks.common.root.get_or_create_child_node(history.name))
    End Sub

    <Fact>
    Public Sub shell_operations_are_undone()
        Dim folder = new_folder()
        Dim target = Directory.CreateDirectory(Path.Combine(folder, "target")).FullName
        Dim bin = Directory.CreateDirectory(Path.Combine(folder, "bin")).FullName
        Dim pic = write_picture(folder, "p.png", 4, 4, Color.Red)

        Assert.True(viewer_core.IOS.shell.copy({pic}, target))
        Dim copied = Path.Combine(target, "p.png")
        Assert.True(File.Exists(copied) AndAlso File.Exists(pic))
        Assert.Equal(viewer_core.IOS.shell.ab.operation_type.copy, viewer_core.IOS.shell.get_last_operation.operation)
        Assert.True(viewer_core.IOS.shell.get_last_operation.undo)
        ' Undoing the copy removes the copy and keeps the original.
        Assert.False(File.Exists(copied))

        Assert.True(viewer_core.IOS.shell.move({pic}, target))
        Assert.True(File.Exists(copied) AndAlso Not File.Exists(pic))
        Assert.True(viewer_core.IOS.shell.get_last_operation.undo)
        ' Undoing the move puts the file back in its first folder.
        Assert.True(File.Exists(pic) AndAlso Not File.Exists(copied))

        Dim was = viewer_core.globals.settings.recycle_bin
        Try
            Assert.True(viewer_core.IOS.shell.try_set_custom_recycle_bin(bin))
            Assert.True(viewer_core.IOS.shell.delete_to_recycle_bin({pic}))
            Assert.False(File.Exists(pic))
            ' The deleted file lands in the custom bin under its own name.
            Assert.True(File.Exists(Path.Combine(bin, "p.png")))
            Assert.Equal(viewer_core.IOS.shell.ab.operation_type.delete_to_recycle_bin, viewer_core.IOS.shell.get_last_operation.operation)
            Assert.True(viewer_core.IOS.shell.get_last_operation.undo)
            Assert.True(File.Exists(pic))
            ' Undoing the delete moves the file back out of the bin.
            Assert.False(File.Exists(Path.Combine(bin, "p.png")))
        Finally
            viewer_core.globals.settings.recycle_bin = was
        End Try
    End Sub

    <Fact>
    Public Sub same_names_from_two_folders_are_both_kept_in_the_custom_bin_and_restored()
        Dim folder = new_folder()
        Dim bin = Directory.CreateDirectory(Path.Combine(folder, "bin")).FullName
        Dim red = write_picture(Directory.CreateDirectory(Path.Combine(folder, "a")).FullName, "p.png", 4, 4, Color.Red)
        Dim blue = write_picture(Directory.CreateDirectory(Path.Combine(folder, "b")).FullName, "p.png", 4, 4, Color.Blue)
        Dim was = viewer_core.globals.settings.recycle_bin
        Try
            Assert.True(viewer_core.IOS.shell.try_set_custom_recycle_bin(bin))
            Assert.True(viewer_core.IOS.shell.delete_to_recycle_bin({red, blue}))
            Assert.False(File.Exists(red) OrElse File.Exists(blue))
            ' Two files with the same name both stay in the bin, so neither overwrote the other.
            Assert.Equal(2, Directory.GetFiles(bin, "*.png").Length)
            Assert.True(viewer_core.IOS.shell.get_last_operation.undo)
            For Each restored In {red, blue}
                ' Pixel (2, 2) avoids the black corner; each restored file must keep its own
                ' colour, and Using releases the file afterwards.
                Using bmp As New Bitmap(restored)
                    Assert.Equal(If(restored = red, Color.Red, Color.Blue).ToArgb, bmp.GetPixel(2, 2).ToArgb)
                End Using
            Next
        Finally
            viewer_core.globals.settings.recycle_bin = was
        End Try
    End Sub

    ''' <summary>
    ''' Without a custom bin the system bin is used; off Windows no bin is found, so the file is
    ''' gone and nothing is left to undo.
    ''' </summary>
    <Fact>
    Public Sub delete_without_custom_bin_leaves_nothing_to_undo()
        Dim pic = write_picture(new_folder(), "p.png", 4, 4, Color.Red)
        Dim was = viewer_core.globals.settings.recycle_bin
        Try
            viewer_core.globals.settings.recycle_bin = Nothing
            ' Delete still returns True with no custom bin set.
            Assert.True(viewer_core.IOS.shell.delete_to_recycle_bin({pic}))
            Assert.False(File.Exists(pic))
            Assert.Null(viewer_core.IOS.shell.get_last_operation)
            ' There is no last operation, so nothing can be undone.
            Assert.False(viewer_core.IOS.shell.can_undo_last_operation)
        Finally
            viewer_core.globals.settings.recycle_bin = was
        End Try
    End Sub
End Class
