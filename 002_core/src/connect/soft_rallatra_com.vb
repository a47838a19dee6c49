Namespace connect
Public Module soft_rallatra_com
    ''' <summary>
    ''' Get latest version of product
    ''' </summary>
    ''' <param name="product_code">Name of product (p.e. cshp_imageconverter)</param>
    ''' <returns>Version of product</returns>
    Public Function get_last_version(ByVal product_code As String) As Version
        ' Blocks until the download ends. Network failures surface as exceptions.
        Dim raw_data As Byte() = New System.Net.WebClient().DownloadData("http://soft.vendor.example/connect/version.php?p=" + product_code)
        ' Throws unless the response text parses as a version.
        Return New Version(Text.Encoding.UTF8.GetString(raw_data))
    End Function
End Module
End Namespace
