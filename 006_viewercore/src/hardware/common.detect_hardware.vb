' Derives a fixed thread count from the machine's processor count once, when the module is first
' initialized.
Namespace hardware
    Public Module managment

        ''' <summary>
        ''' The lambda runs immediately: 4 or more processors give 3, exactly 2 or 3 give 2, and a
        ''' single processor gives 1.
        ''' </summary>
        Public ReadOnly load_image_threads As Integer = (Function() As Integer
                                                             Dim proc_num As Integer = Environment.ProcessorCount
                                                             If (proc_num >= 4) Then
                                                                 Return 3
                                                             ElseIf (proc_num = 3 OrElse proc_num = 2) Then
                                                                 Return 2
                                                             Else
                                                                 Return 1
                                                             End If
                                                         End Function)()

    End Module


End Namespace
