' Wraps a HashSet so that each read or change runs under a lock on the set itself, letting several
' threads add, remove and drain values.
Namespace background
Public Class concurrent_hashset(Of t)
    Private ReadOnly bag As New HashSet(Of t)
    Public Function add(ByVal x As t) As Boolean
        SyncLock bag
            Return (bag.Add(x))
        End SyncLock
    End Function
    Public Sub add(list As IEnumerable(Of t))
        SyncLock bag
            For Each ch In list
                bag.Add(ch)
            Next
        End SyncLock
    End Sub
    Public Function count() As Integer
        SyncLock bag
            Return bag.Count
        End SyncLock
    End Function

    Public Function try_remove(x As t) As Boolean
        SyncLock bag
            Return bag.Remove(x)
        End SyncLock
    End Function
    Public Sub clear()
        SyncLock bag
            bag.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copying and clearing happen under one lock, so a value added by another thread ends up
    ''' either in this result or in the set.
    ''' </summary>
    Public Function export() As List(Of t)
        SyncLock bag
            Dim result = bag.ToList()
            bag.Clear()
            Return (result)
        End SyncLock
    End Function

End Class
End Namespace
