' Reflection-based settings store in which each public field of a subclass is one setting, read
' and written by name. Values are persisted as a name-to-value dictionary through the
' serialization helper, in a file under the parent folder of Application.UserAppDataPath. load
' reads that dictionary and routes each matching entry through set_property_value, which also
' guards the item setter. That method raises property_changed once for each value it accepts.
' Subclasses can override file_name to use their own file.
Namespace settings

    Public Class base

        Protected Const default_extension = ".settings"
        Protected Const default_file_name = "application.settings"

        Public Class propery_change_argument
            Inherits EventArgs
            Public ReadOnly name As String
            Public Sub New(name As String)
                Me.name = name
            End Sub
        End Class
        Public Event property_changed As EventHandler(Of propery_change_argument)

        ''' <summary>
        ''' Only public fields are found by GetField; an unknown name reads as Nothing and writing
        ''' to it does nothing.
        ''' </summary>
        Default Public Overridable Property item(name As String) As Object
            Get
                Dim f = Me.GetType.GetField(name)
                If f IsNot Nothing Then Return f.GetValue(Me)
                Return Nothing
            End Get
            Set(value As Object)
                Dim f = Me.GetType.GetField(name)
                If f IsNot Nothing Then set_property_value(f, value)
            End Set
        End Property

        Protected Overridable Sub set_property_value(field As System.Reflection.FieldInfo, value As Object)
            ' Nothing is never stored this way, so a setting can't be cleared through item or
            ' load.
            If value Is Nothing Then Exit Sub
            ' The match must be exact or a subclass: a boxed Integer offered for a Long field is
            ' dropped silently and no event is raised.
            If value.GetType Is field.FieldType OrElse value.GetType.IsSubclassOf(field.FieldType) Then
                field.SetValue(Me, value)
                RaiseEvent property_changed(Me, New propery_change_argument(field.Name))
            End If
        End Sub

        Protected Overridable Function file_name() As String
            Return default_file_name
        End Function

        Protected Overridable Function settings_file_path() As String
            Return extensions._string.with_slash(IOF.common.path.get_parent(Application.UserAppDataPath)) & file_name()
        End Function

        Public Overridable Sub load()
            Dim r = read(settings_file_path())
            ' A missing file, or content that isn't a Dictionary(Of String, Object), leaves every
            ' field at its current value.
            If r Is Nothing Then Exit Sub
            For Each i In Me.GetType().GetFields
                Dim value As Object = Nothing
                ' Fields absent from the file keep their values, and keys in the file that match
                ' no field are ignored.
                If r.TryGetValue(i.Name, value) Then
                    set_property_value(i, value)
                End If
            Next
        End Sub

        Public Overridable Sub save()
            Dim d As New Dictionary(Of String, Object)
            For Each i In Me.GetType().GetFields
                If i.Name <> "item" Then
                    ' Values go in as they are, Nothing included, so a later load skips those
                    ' entries.
                    d.Add(i.Name, i.GetValue(Me))
                End If
            Next
            save(settings_file_path, d)
        End Sub

        Protected Shared Function read(file_name As String) As Dictionary(Of String, Object)
            Dim t = core.serialization.helper.load(file_name)
            If TypeOf t Is Dictionary(Of String, Object) Then Return CType(t, Dictionary(Of String, Object))
            Return Nothing
        End Function

        Protected Shared Function save(file_name As String, data As Dictionary(Of String, Object)) As Boolean
            Return serialization.helper.save(data, file_name)
        End Function

    End Class

End Namespace
