' Builds and caches the set of file extensions the viewer treats as images. The sources are the
' built-in decoder list, decoders registered with WIC in the registry, the tested raw formats and
' the extensions declared by image-loading plug-ins. Two lazily filled sets are kept: one without
' plug-ins and one with them. Only the plug-in set is cleared when the plug-in loader list
' changes, so the next read rebuilds it. The module also holds fixed extension lists, a
' resource-backed map from extension to display name, and paired WIC metadata query paths for GPS
' tags.
Imports System.IO
Imports core.extensions._Drawing
Imports core.extensions._string
Imports core.image
Imports core.IOF
Imports core.serialization
Imports Microsoft.Win32
Imports viewer_core.plug_in

Namespace formats
Public Module common
    ''' <summary>
    ''' The module constructor runs before the first member access, so the handler is attached
    ''' before any cache is filled. The handler only drops the plug-in set, because the set without
    ''' plug-ins does not depend on loaders.
    ''' </summary>
    Sub New()
        AddHandler viewer_core.plug_in.common.ond.change_load_image, Sub() with_plugin = Nothing
    End Sub

    Public ReadOnly Property images_extensions As HashSet(Of String)
        Get
            ' After the change event clears the cache, the next read rebuilds it with the loaders
            ' that are current at that moment.
            If with_plugin Is Nothing Then with_plugin = make_all_images_extensions()
            Return with_plugin
        End Get
    End Property
    Private with_plugin As HashSet(Of String)
    Public ReadOnly Property images_extensions_without_plugin As HashSet(Of String)
        Get
            ' Nothing in the shown code resets this cache, so registry changes made after the
            ' first read are not picked up.
            If without_plugin Is Nothing Then without_plugin = without_plugin_gen()
            Return without_plugin
        End Get
    End Property
    Private without_plugin As HashSet(Of String)
    ''' <summary>
    ''' Using a HashSet removes duplicates, so "jpg" from the built-in list and "jpg" from a WIC
    ''' decoder end up as one entry.
    ''' </summary>
    Private Function without_plugin_gen() As HashSet(Of String)
        Dim ret As New HashSet(Of String)
        For Each i In embeded_decoders
            ret.Add(i)
        Next
        For Each i In WIC_codecs()
            ret.Add(i)
        Next
        Return ret
    End Function
    Private Function make_all_images_extensions() As HashSet(Of String)
        ' Starts from a freshly built set rather than the cached one, so raw and plug-in
        ' extensions never leak into images_extensions_without_plugin.
        Dim ret = without_plugin_gen()
        For Each i In tested_raws
            ret.Add(i)
        Next

        For Each i In viewer_core.plug_in.common.ond.load_image
            For Each ii In i.file_extensions
                ' The extension is normalised in place before it is added. Entries that fail the
                ' path-symbol check are skipped.
                If try_prepare_extension(ii) Then ret.Add(ii)
            Next
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Entries are stored without a leading dot, in the same form that try_prepare_extension
    ''' produces.
    ''' </summary>
    Public do_not_load() As String = {"ini", "db", "sys", "log", "xml", core.extensions._string.without_dot(".speed_cache")}
    Public raw() As String = {
            "dng", "3fr", "arw", "srf", "sr2", "bay", "crw", "cr2", "dcr",
            "kdc", "erf", "mef", "mrw", "nef", "nrw", "orf", "raf", "raw",
            "rwl", "rw2", "r3d", "ptx", "pef", "srw", "x3f"
        }
    ''' <summary>
    ''' This is the subset of raw that is actually added to images_extensions.
    ''' </summary>
    Public tested_raws As String() =
        {"crw", "cr2", "nef", "nrw"}
    Public embeded_decoders As String() =
        {"jpeg", "jpe", "jpg", "jfif", "png", "gif", "ico", "icon",
         "tiff", "tif", "bmp", "dib", "rle"}
    Public video As String() =
        {"avi", "mov", "mpg", "mpeg", "mkv", "divx",
         "flv", "mp4", "m1v", "3gp", "wmv"}

    ''' <summary>Получить список специальных расширений для файлов форматированных поддерживаемых форматов</summary>
    Public Function extension_format_name() As Dictionary(Of String, String)
        ' The static local keeps the deserialised resource map, so the resource is parsed only on
        ' the first call.
        Static cg As Dictionary(Of String, String)
        If cg Is Nothing Then cg = core.serialization.helper.get_object(My.Resources.exts_names)
        Return cg
    End Function
    ''' <summary>Получить специальных расширений для файла форматированного поддерживаемого формата</summary>
    ''' <param name="extension">Расширение файла</param>
    ''' <returns>Специальное расширение файла</returns>
    Public Function extension_format_name(ByVal [extension] As String) As String
        Dim name As String = Nothing
        ' When the lookup misses, the extension itself is returned, so an unknown "xyz" comes back
        ' as "xyz".
        If extension_format_name().TryGetValue(extension, name) Then Return name
        Return extension
    End Function


    ''' <summary>
    ''' Strips spaces, dots and CR/LF characters from both ends, which turns registry values like
    ''' ".jpg" into "jpg".
    ''' </summary>
    Private trim_exts() As Char = {" "c, "."c, vbCrLf(0), vbCrLf(1)}
    Public Function WIC_codecs() As IEnumerable(Of String)
        Dim be As New List(Of String)

        ' The Instance subkey lists class IDs, and each one is then opened under CLSID to read its
        ' declared extensions.
        Dim k As RegistryKey = _
            Registry.ClassesRoot.OpenSubKey("CLSID\" & _
            "{7ED96837-96F0-4812-B211-F13C24117ED3}\Instance")
        If k IsNot Nothing Then
            ' Перечислим все доступные декодеры
            For Each i In k.GetSubKeyNames
                Dim c As RegistryKey = _
                    Registry.ClassesRoot.OpenSubKey("CLSID\" & i)
                If c IsNot Nothing Then
                    Dim extensions As String = _
                        c.GetValue("FileExtensions", Nothing)
                    If Not String.IsNullOrWhiteSpace(extensions) Then
                        ' The value is comma-separated, for example ".jpg,.jpeg" becomes ".jpg"
                        ' and ".jpeg", which are then normalised to "jpg" and "jpeg". Empty
                        ' entries between commas are dropped.
                        For Each ext In extensions.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                            If try_prepare_extension(ext) Then be.Add(ext)
                        Next
                    End If
                    ' Each key is closed after use so that registry handles are not held while the
                    ' loop continues.
                    c.Close()
                End If
            Next
            k.Close()
        End If
        Return be
    End Function
    ''' <summary>
    ''' Because ext is passed ByRef, the caller's variable receives the trimmed lowercase form even
    ''' when the check fails. For example, " .PNG " becomes "png".
    ''' </summary>
    Public Function try_prepare_extension(ByRef ext As String) As Boolean
        ext = LCase(ext.Trim(trim_exts))
        Return core.IOF.common.path.check_path_symbols(ext)
    End Function


    Public GPS_TAGS() As String = {"GPS.GPSAltitude", "GPS.GPSAltitudeRef", "GPS.AreaInformation", "GPS.GPSDateStamp", "GPS.DestBearing", _
        "GPS.DestBearingRef", "GPS.DestDistance", "GPS.DestDistanceRef", "GPS.DestLatitude", "GPS.DestLatitudeRef", "GPS.DestLongitude", "GPS.DestLongitudeRef", _
        "GPS.Differential", "GPS.DOP", "GPS.GPSImgDirection", "GPS.GPSImgDirectionRef", "GPS.GPSLatitude", "GPS.GPSLatitudeRef", "GPS.GPSLongitude", "GPS.GPSLongitudeRef", _
        "GPS.GPSMapDatum", "GPS.MeasureMode", "GPS.ProcessingMethod", "GPS.GPSSatellites", "GPS.Speed", "GPS.SpeedRef", "GPS.Status", "GPS.Track", "GPS.TrackRef", "GPS.GPSVersionID"}
    ''' <summary>
    ''' Each row pairs two query paths for the same GPS tag, one in the EXIF GPS directory by
    ''' numeric tag id and one in XMP. The rows do not all put the EXIF path first; GPSLatitudeRef,
    ''' for example, lists the XMP path in the first column.
    ''' </summary>
    Public GPS_System_Extract_Code(,) As String = { _
 {"/app1/ifd/gps/{ushort=6}", "/xmp/exif:GPSAltitude"}, _
 {"/app1/ifd/gps/{ushort=5}", "/xmp/exif:GPSAltitudeRef"}, _
 {"/app1/ifd/gps/{ushort=28}", "/xmp/exif:GPSAreaInformation"}, _
 {"/app1/ifd/gps/{ushort=29}", "/xmp/exif:GPSTimeStamp"}, _
 {"/app1/ifd/gps/{ushort=24}", "/xmp/exif:GPSDestBearing"}, _
 {"/app1/ifd/gps/{ushort=23}", "/xmp/exif:GPSDestBearingRef"}, _
 {"/app1/ifd/gps/{ushort=26}", "/xmp/exif:GPSDestDistance"}, _
 {"/app1/ifd/gps/{ushort=25}", "/xmp/exif:GPSDestDistanceRef"}, _
 {"/app1/ifd/gps/{ushort=20}", "/xmp/exif:GPSDestLatitude"}, _
 {"/xmp/exif:GPSDestLatitudeRef", "/app1/ifd/gps/{ushort=19}"}, _
 {"/app1/ifd/gps/{ushort=22}", "/xmp/exif:GPSDestLongitude"}, _
 {"/xmp/exif:GPSDestLongitudeRef", "/app1/ifd/gps/{ushort=21}"}, _
 {"/app1/ifd/gps/{ushort=30}", "/xmp/exif:GPSDifferential"}, _
 {"/xmp/exif:GPSDOP", "/app1/ifd/gps/{ushort=11}"}, _
 {"/app1/ifd/gps/{ushort=17}", "/xmp/exif:GPSImgDirection"}, _
 {"/app1/ifd/gps/{ushort=16}", "/xmp/exif:GPSImgDirectionRef"}, _
 {"/app1/ifd/gps/{ushort=2}", "/xmp/exif:GPSLatitude"}, _
 {"/xmp/exif:GPSLatitudeRef", "/app1/ifd/gps/{ushort=1}"}, _
 {"/app1/ifd/gps/{ushort=4}", "/xmp/exif:GPSLongitude"}, _
 {"/xmp/exif:GPSLongitudeRef", "/app1/ifd/gps/{ushort=3}"}, _
 {"/xmp/exif:GPSMapDatum", "/app1/ifd/gps/{ushort=18}"}, _
 {"/app1/ifd/gps/{ushort=10}", "/xmp/exif:GPSMeasureMode"}, _
 {"/app1/ifd/gps/{ushort=27}", "/xmp/exif:GPSProcessingMethod"}, _
 {"/app1/ifd/gps/{ushort=8}", "/xmp/exif:GPSSatellites"}, _
 {"/app1/ifd/gps/{ushort=13}", "/xmp/exif:GPSSpeed"}, _
 {"/app1/ifd/gps/{ushort=12}", "/xmp/exif:GPSSpeedRef"}, _
 {"/app1/ifd/gps/{ushort=9}", "/xmp/exif:GPSStatus"}, _
 {"/app1/ifd/gps/{ushort=15}", "/xmp/exif:GPSTrack"}, _
 {"/app1/ifd/gps/{ushort=14}", "/xmp/exif:GPSTrackRef"}, _
 {"/app1/ifd/gps/{ushort=0}", "/xmp/exif:GPSVersionID"}}

End Module
End Namespace
