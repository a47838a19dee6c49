Imports core.IOF.common
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters

Namespace serialization
''' <summary>
''' Serializes objects with BinaryFormatter, either to files or to byte arrays. Simple assembly
''' format records assembly names without version details. Every call builds a fresh formatter, and
''' all failures are swallowed and reported as False or Nothing.
''' </summary>
Public Module helper
    Private Function simple_formatter() As BinaryFormatter
        Dim _formatter As New BinaryFormatter() With {
            .AssemblyFormat = FormatterAssemblyStyle.Simple,
            .TypeFormat = FormatterTypeStyle.TypesWhenNeeded}
        Return _formatter
    End Function

    ''' <summary>
    ''' Nothing is written when check_create_directory returns False. File.Create replaces any
    ''' existing file at path.
    ''' </summary>
    Public Function save(ByVal obj As Object, ByVal path As String) As Boolean
        Try
            If core.IOF.common.path.check_create_directory(core.IOF.common.path.get_directory_name(path)) Then
                Using fs As Stream = System.IO.File.Create(path)
                    simple_formatter.Serialize(fs, obj)
                    fs.Close()
                    fs.Dispose()
                    Return True
                End Using
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public Function load(ByVal path As String) As Object

        If core.IOF.common.file.exists(path) Then
            Try
                ' FileShare.ReadWrite lets the file be read while other handles have it open for
                ' writing. A missing file and a failed read both return Nothing.
                Using fs As Stream = System.IO.File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim result As Object = simple_formatter.Deserialize(fs)
                    fs.Close()
                    fs.Dispose()
                    Return result
                End Using
            Catch ex As Exception
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' ToArray copies the whole stream content regardless of the current position. Any
    ''' serialization error returns Nothing.
    ''' </summary>
    Public Function get_bytes(ByRef obj As Object) As Byte()
        Try
            Using ms As New MemoryStream
                ' ms позиция = 0 в начале...
                simple_formatter.Serialize(ms, obj)
                ' ms позиция = длина в конце...
                Return ms.ToArray
            End Using
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Function get_object(ByVal buff() As Byte) As Object

        Try
            ' A Nothing buff makes the MemoryStream constructor throw, and that exception is
            ' caught, so the result is Nothing.
            Using ms As MemoryStream = New MemoryStream(buff)
                Dim result As Object = simple_formatter.Deserialize(ms)
                ms.Close()
                ms.Dispose()
                Return result
            End Using
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
End Module
End Namespace
