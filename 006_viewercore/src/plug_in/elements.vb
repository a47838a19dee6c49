' Holds the image loaders, filters and metadata loaders gathered from plug-ins in three read-only
' lists, each with its own change event. List(Of T) raises nothing when edited, so code in the
' same assembly that changes a list has to call the matching on_change_ method to notify
' subscribers. ToString writes every entry as assembly file name, type name and display name.
Imports core.IOF.common

Namespace plug_in
    ''' <summary> Элементы загрузке из плугина </summary>
    Public NotInheritable Class elements
        Public Sub New()

        End Sub

        ''' <summary>
        ''' ReadOnly fixes only the list reference; entries can still be added and removed.
        ''' </summary>
        Public ReadOnly load_image As New List(Of plug_in.load_image)
        Public ReadOnly filter As New List(Of plug_in.filter)
        Public ReadOnly load_metadata As New List(Of plug_in.load_metadata)


        Public Event change_load_image As EventHandler
        Public Event change_filter As EventHandler
        Public Event change_load_metadata As EventHandler


        ''' <summary>
        ''' The class cannot be inherited, so these are reachable only from within the same
        ''' assembly.
        ''' </summary>
        Protected Friend Sub on_change_load_image()
            Dim a As New EventArgs
            RaiseEvent change_load_image(Me, a)
        End Sub
        Protected Friend Sub on_change_filter()
            Dim a As New EventArgs
            RaiseEvent change_filter(Me, a)
        End Sub
        Protected Friend Sub on_change_load_metadata()
            Dim a As New EventArgs
            RaiseEvent change_load_metadata(Me, a)
        End Sub

        Public Overrides Function ToString() As String
            Dim str As New System.Text.StringBuilder()

            str.AppendLine("load_image:")
            For Each ix In load_image
                ' Each entry has its own Try, so one failing entry does not stop the listing; if
                ' name throws, the file and type text already appended is followed by the
                ' exception message on the same line.
                Try
                    str.Append(core.IOF.common.path.get_file_name(ix.GetType.Assembly.Location) & "/")
                    str.Append(ix.GetType.FullName)
                    str.AppendLine(" -->> " & ix.name)
                Catch ex As Exception
                    str.AppendLine(ex.Message)
                End Try

            Next

            str.AppendLine("filter:")
            For Each ix In filter
                Try
                    str.Append(core.IOF.common.path.get_file_name(ix.GetType.Assembly.Location) & "/")
                    str.Append(ix.GetType.FullName)
                    str.AppendLine(" -->> " & ix.name)
                Catch ex As Exception
                    str.AppendLine(ex.Message)
                End Try
            Next

            str.AppendLine("load_metadata:")
            For Each ix In load_metadata
                Try
                    str.Append(core.IOF.common.path.get_file_name(ix.GetType.Assembly.Location) & "/")
                    str.Append(ix.GetType.FullName)
                    str.AppendLine(" -->> " & ix.name)
                Catch ex As Exception
                    str.AppendLine(ex.Message)
                End Try
            Next

            Return str.ToString
        End Function
    End Class
End Namespace
