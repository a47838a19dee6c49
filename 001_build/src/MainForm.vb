''' <summary>
''' load rasp poezd in calculator
''' </summary>
Public Class MainForm
    
End Class
