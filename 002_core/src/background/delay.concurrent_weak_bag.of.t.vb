' Holds weak references to distinct objects under a lock on the list, so members can still be
' garbage-collected; identity, not equality, decides what counts as a duplicate. count and
' to_array first prune references whose target is gone, and to_array returns strong references to
' the objects that remain.
Namespace background
Public Class concurrent_weak_bag(Of t As Class)
    Private ReadOnly bag As New List(Of WeakReference)
    Public Function add(x As t) As Boolean
        SyncLock bag
            Return (Me.inner_add(x))
        End SyncLock
    End Function
    ''' <summary>
    ''' Scans the whole list by reference identity; an object that is already held returns False and
    ''' is not added again.
    ''' </summary>
    Private Function inner_add(x As t) As Boolean
        For Each v In bag
            If (v.Target Is x) Then
                Return (False)
            End If
        Next

        bag.Add(New WeakReference(x))
        Return (True)

    End Function
    Public Sub add(list As IEnumerable(Of t))
        SyncLock bag
            For Each x In list
                inner_add(x)
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' i advances only when nothing is removed, because RemoveAt shifts the next entry into slot i.
    ''' </summary>
    Private Sub remove_died()
        Dim i As Integer = 0
        While (i >= 0 AndAlso i < bag.Count)
            If bag(i).Target Is Nothing OrElse bag(i).IsAlive = False Then
                bag.RemoveAt(i)
            Else
                i += 1
            End If
        End While
    End Sub
    Public Function count() As Integer
        SyncLock bag
            Me.remove_died()
            Return (Me.bag.Count)
        End SyncLock
    End Function

    Public Function try_remove(x As t) As Boolean
        SyncLock bag
            ' Changing the list ends the enumeration, which does no harm here because the method
            ' returns right after the removal.
            For Each v In bag
                If (v.Target Is x) Then
                    bag.Remove(v)
                    Return (True)
                End If
            Next
            Return (False)
        End SyncLock
    End Function
    Public Sub clear()
        SyncLock bag
            bag.Clear()
        End SyncLock
    End Sub

    Public Function to_array() As t()
        SyncLock bag
            remove_died()
            Dim list = New List(Of t)()
            For Each v In bag
                If (v.IsAlive) Then
                    ' Target is read once into c and then checked, since the object can be
                    ' collected after IsAlive has returned True.
                    Dim c = CType(v.Target, t)
                    If (c Is Nothing = False) Then
                        list.Add(c)
                    End If
                End If
            Next
            Return (list.ToArray)
        End SyncLock

    End Function
End Class
End Namespace
