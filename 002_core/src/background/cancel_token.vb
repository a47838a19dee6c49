Namespace background
''' <summary>
''' Handed to a background action; cancel_request turns True when the owner wants the run to end
''' early.
''' </summary>
Public Class cancel_token
    Private _cancel_request As Boolean = False

    Public ReadOnly Property cancel_request As Boolean
        Get
            Return _cancel_request
        End Get
    End Property

    Friend Sub cancel()
        _cancel_request = True
    End Sub
End Class

''' <summary>
''' Thrown to a caller whose queued request was cancelled before it ran.
''' </summary>
Public Class cancel_exception
    Inherits Exception
End Class
End Namespace
