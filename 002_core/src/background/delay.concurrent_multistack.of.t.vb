' Keeps an ordered list of distinct elements in doubly linked nodes, paired with a dictionary from
' each element to its node, so an element can be found and unlinked by value without a walk.
' Adding an element that is already present moves its node instead of making a second one. push
' and add_start put it at the front, and queue and add_end put it at the back. try_pop takes from
' the front, so pushes come back last-in-first-out and queues first-in-first-out. Public methods
' that walk or change the list lock _dict, and the nested add_element class uses the same lock and
' linking helpers.
Namespace background
Public Class concurrent_multistack(Of t)

#Region "classes"

    Private Class list_entry
        Public next_entry As list_entry
        Public prev_entry As list_entry

        Public ReadOnly element As t
        Public Sub New(element As t)
            Me.element = element
        End Sub
    End Class
    ''' <summary>
    ''' Pairs each element with a second value of type w, stored in a derived node; nodes are still
    ''' keyed in _dict by the first element only, so uniqueness depends on that element alone.
    ''' </summary>
    Public Class add_element(Of w)
        Inherits concurrent_multistack(Of t)

        Private Class list_entry
            Inherits concurrent_multistack(Of t).list_entry

            Public second As w
            Public Sub New(element1 As t, element2 As w)
                MyBase.New(element1)
                Me.second = element2
            End Sub
        End Class

#Region "imp"
        Public Overloads Sub push(element As t, second As w)
            Me.add_start(element, second)
        End Sub
        Public Overloads Sub queue(element As t, second As w)
            Me.add_end(element, second)
        End Sub
        Public Overloads Sub add_start(element As t, second As w)
            SyncLock _dict
                MyBase.insert_at_start(get_double_list_entry(element, second))
            End SyncLock
        End Sub
        Public Overloads Sub add_end(element As t, second As w)
            SyncLock _dict
                MyBase.insert_at_end(get_double_list_entry(element, second))
            End SyncLock
        End Sub
        ''' <summary>
        ''' Returns the front pair and unlinks it; on an empty list the result is False, and
        ''' otherwise it is what the dictionary removal reports.
        ''' </summary>
        Public Overloads Function try_pop(ByRef element1 As t, ByRef element2 As w) As Boolean
            SyncLock _dict
                If Not (Me.first_entry Is Nothing) Then
                    element1 = DirectCast(Me.first_entry, list_entry).element
                    element2 = DirectCast(Me.first_entry, list_entry).second
                    MyBase.remove(first_entry)
                    Return (_dict.Remove(element1))
                End If
                Return (False)
            End SyncLock
        End Function
        Public Overloads Function remove(element1 As t, ByRef element2 As w) As Boolean
            SyncLock _dict
                Dim _entry As list_entry = Nothing
                If (_dict.TryGetValue(element1, _entry)) Then
                    element2 = _entry.second
                    MyBase.remove(_entry)
                    _dict.Remove(element1)
                    Return (True)
                Else
                    Return (False)
                End If
            End SyncLock
        End Function
        ''' <summary>
        ''' Runs with _dict already locked. A new element gets a fresh node recorded in _dict; an
        ''' existing one has its node unlinked so the caller can relink it at the chosen end.
        ''' </summary>
        Private Function get_double_list_entry(element As t, second As w) As list_entry
            Dim _entry As list_entry = Nothing
            If Not (_dict.TryGetValue(element, _entry)) Then
                _entry = New list_entry(element, second)
                _dict(element) = _entry
            Else
                MyBase.remove(_entry)
            End If
            Return (_entry)
        End Function
#End Region

    End Class


#End Region

#Region "declarations"
    ''' <summary>
    ''' Maps each element to its node, and also serves as the lock object for the public methods
    ''' that walk or change the list.
    ''' </summary>
    Private _dict As New Dictionary(Of t, list_entry)
    ''' <summary>
    ''' Number of linked nodes: insert_before and insert_after raise it, remove lowers it, and it is
    ''' set to 1 when a node goes into an empty list.
    ''' </summary>
    Private _count As Integer
    Private last_entry As list_entry
    Private first_entry As list_entry

#End Region

#Region "imp"

    ''' <summary>
    ''' Unlinks a node, patching the ends first: removing B from A-B-C sets A.next to C and C.prev
    ''' to A, and removing the only node leaves both ends Nothing. It does not touch _dict, so
    ''' callers must drop or relink the entry themselves.
    ''' </summary>
    Private Sub remove(le As list_entry)
        Dim _entry = le
        If (last_entry Is le) Then last_entry = _entry.prev_entry
        If (first_entry Is le) Then first_entry = _entry.next_entry

        If Not (_entry.next_entry Is Nothing) Then _entry.next_entry.prev_entry = _entry.prev_entry
        If Not (_entry.prev_entry Is Nothing) Then _entry.prev_entry.next_entry = _entry.next_entry

        _entry.next_entry = Nothing
        _entry.prev_entry = Nothing
        _entry = Nothing
        _count -= 1

    End Sub
    ''' <summary>
    ''' The new node copies its links from item_before before item_before.prev_entry is overwritten;
    ''' in the other order the old predecessor would be lost.
    ''' </summary>
    Private Sub insert_before(item_to_insert As list_entry, item_before As list_entry)
        item_to_insert.next_entry = item_before
        item_to_insert.prev_entry = item_before.prev_entry

        If Not (item_before.prev_entry Is Nothing) Then
            item_before.prev_entry.next_entry = item_to_insert
        End If
        item_before.prev_entry = item_to_insert

        If (item_before Is first_entry) Then
            first_entry = item_to_insert
        End If

        _count += 1
    End Sub
    Private Sub insert_after(item_to_insert As list_entry, item_after As list_entry)
        item_to_insert.prev_entry = item_after
        item_to_insert.next_entry = item_after.next_entry

        If Not (item_after.next_entry Is Nothing) Then
            item_after.next_entry.prev_entry = item_to_insert
        End If
        item_after.next_entry = item_to_insert

        If (item_after Is last_entry) Then
            last_entry = item_to_insert
        End If

        _count += 1
    End Sub

    Private Sub insert_at_start(item_to_insert As list_entry)
        If Not (first_entry Is Nothing) Then
            insert_before(item_to_insert, first_entry)
            Exit Sub
        End If

        first_entry = item_to_insert
        last_entry = item_to_insert
        _count = 1
    End Sub
    Private Sub insert_at_end(item_to_insert As list_entry)
        If Not (last_entry Is Nothing) Then
            insert_after(item_to_insert, last_entry)
            Exit Sub
        End If

        first_entry = item_to_insert
        last_entry = item_to_insert
        _count = 1
    End Sub


    ''' <summary>
    ''' Walks index steps from the front. For A, B, C, item(1) is B and item(5) is Nothing, the
    ''' default of t. A zero or negative index gives A, because the loop does not run. An empty list
    ''' also yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property item(index As Integer) As t
        Get
            SyncLock _dict
                Dim _entry = first_entry
                If (_entry Is Nothing) Then Return (Nothing)
                For i = 1 To index
                    If (_entry.next_entry Is Nothing) = False Then
                        _entry = _entry.next_entry
                    Else
                        Return (Nothing)
                    End If
                Next
                Return (_entry.element)
            End SyncLock
        End Get
    End Property
    Public Function to_list() As List(Of t)
        SyncLock _dict
            Dim result As New List(Of t)
            Dim x = first_entry
            While Not (x Is Nothing)
                result.Add(x.element)
                x = x.next_entry
            End While
            Return (result)
        End SyncLock
    End Function
    Public Sub push(element As t)
        Me.add_start(element)
    End Sub
    Public Sub queue(element As t)
        Me.add_end(element)
    End Sub
    Public Sub add_start(element As t)
        SyncLock _dict
            insert_at_start(get_list_entry(element))
        End SyncLock
    End Sub
    Public Sub add_end(element As t)
        SyncLock _dict
            insert_at_end(get_list_entry(element))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Looks the element up once and unlinks its node before dropping the key; an element that is
    ''' not present returns False and changes nothing.
    ''' </summary>
    Public Function remove(element As t) As Boolean
        SyncLock _dict
            Dim _entry As list_entry = Nothing
            If (_dict.TryGetValue(element, _entry)) Then
                remove(_entry)
                _dict.Remove(element)
                Return (True)
            Else
                Return (False)
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' With an empty list, element is left unchanged and the result is False.
    ''' </summary>
    Public Function try_pop(ByRef element As t) As Boolean
        SyncLock _dict
            If Not (first_entry Is Nothing) Then
                element = first_entry.element
                remove(first_entry)
                Return (_dict.Remove(element))
            End If
            Return (False)
        End SyncLock
    End Function

    ''' <summary>
    ''' The caller must hold the lock on _dict. Reusing the node of an element that is already
    ''' present keeps the dictionary in step and turns add_start or add_end into a move.
    ''' </summary>
    Private Function get_list_entry(element As t) As list_entry
        Dim _entry As list_entry = Nothing
        If Not (_dict.TryGetValue(element, _entry)) Then
            _entry = New list_entry(element)
            _dict(element) = _entry
        Else
            remove(_entry)
        End If
        Return (_entry)
    End Function
    Public ReadOnly Property count As Integer
        Get
            Return (_count)
        End Get
    End Property
#End Region


End Class
End Namespace
