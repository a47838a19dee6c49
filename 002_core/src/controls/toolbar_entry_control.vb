Namespace controls
''' <summary>
''' A control that knows its place in a panel_toolbar: new_line starts a new row with it, and
''' right_align moves it to the right end of its row.
''' </summary>
Public Class toolbar_entry_control
    Inherits Control

    <ComponentModel.Category("Custom")>
    <ComponentModel.DefaultValue(False)>
    <ComponentModel.Description("Начинает новую строку в panel_toolbar")>
    Public Property new_line As Boolean
        Get
            Return _new_line
        End Get
        Set(value As Boolean)
            If _new_line = value Then Exit Property
            _new_line = value
            If Parent IsNot Nothing Then Parent.PerformLayout()
        End Set
    End Property
    Private _new_line As Boolean = False

    <ComponentModel.Category("Custom")>
    <ComponentModel.DefaultValue(False)>
    <ComponentModel.Description("Прижимается к правому краю строки в panel_toolbar")>
    Public Property right_align As Boolean
        Get
            Return _right_align
        End Get
        Set(value As Boolean)
            If _right_align = value Then Exit Property
            _right_align = value
            If Parent IsNot Nothing Then Parent.PerformLayout()
        End Set
    End Property
    Private _right_align As Boolean = False
End Class
End Namespace
