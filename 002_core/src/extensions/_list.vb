' Extension helpers that create collections on demand and trim lists, plus fixed_list, a
' fixed-capacity ring buffer exposed as an IList. The breathe and live functions take the variable
' ByRef and store a new instance into it when it is Nothing, so a caller can write
' x.breathe().Add(v) on a field that may not exist yet, and later calls return that same instance.
' In fixed_list the backing array, the live count and the next write slot are shared by all
' members, and indexes go through get_inner_index so index 0 is the oldest item kept.
Namespace extensions
Public Module _list
    <System.Runtime.CompilerServices.Extension()> Public Sub add(ByVal lst As List(Of KeyValuePair(Of String, String)), ByVal key As String, ByVal value As String)
        lst.Add(New KeyValuePair(Of String, String)(key, value))
    End Sub

    ''' <summary>
    ''' A count above Count removes the whole list and an empty list is left alone; count 0 removes
    ''' nothing, and a negative count makes RemoveRange throw.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub remove_last(Of t As Class)(ByVal lst As List(Of t), Optional ByVal count As Integer = 1)
        If lst.Count > 0 Then
            If count > lst.Count Then count = lst.Count
            lst.RemoveRange(lst.Count - count, count)
        End If
    End Sub

#Region " breathe "
    ''' <summary>
    ''' ByRef is what lets the new empty collection replace Nothing in the caller's own variable
    ''' rather than only being returned.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function breathe(Of t)(ByRef dict As List(Of t)) As List(Of t)
        If dict Is Nothing Then dict = New List(Of t)
        Return dict
    End Function
    <System.Runtime.CompilerServices.Extension()> Public Function breathe(Of t)(ByRef dict As HashSet(Of t)) As HashSet(Of t)
        If dict Is Nothing Then dict = New HashSet(Of t)
        Return dict
    End Function
    <System.Runtime.CompilerServices.Extension()> Public Function breathe(Of e, t)(ByRef dict As Dictionary(Of e, t)) As Dictionary(Of e, t)
        If dict Is Nothing Then dict = New Dictionary(Of e, t)
        Return dict
    End Function

    ''' <summary>
    ''' Ensures both levels exist: the dictionary is created if Nothing, then the list for key is
    ''' created and stored on first use, so items added to the returned list stay in the dictionary.
    ''' The HashSet overload below works the same way.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function breathe(Of e, t)(ByRef dict As Dictionary(Of e, List(Of t)), ByVal key As e) As List(Of t)
        Dim ret As List(Of t) = Nothing
        If Not breathe(Of e, List(Of t))(dict).TryGetValue(key, ret) Then
            ret = New List(Of t)
            dict(key) = ret
        End If
        Return ret
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function breathe(Of e, t)(ByRef dict As Dictionary(Of e, HashSet(Of t)), ByVal key As e) As HashSet(Of t)
        Dim ret As HashSet(Of t) = Nothing
        If Not breathe(Of e, HashSet(Of t))(dict).TryGetValue(key, ret) Then
            ret = New HashSet(Of t)
            dict(key) = ret
        End If
        Return ret
    End Function
#End Region

    ''' <summary>
    ''' Creates t through its public parameterless constructor found by reflection; if t has none,
    ''' GetConstructor returns Nothing and the Invoke call throws NullReferenceException.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function live(Of t As Class)(ByRef modx As t) As t
        If modx Is Nothing Then modx = CType(GetType(t).GetConstructor(New Type() {}).Invoke(Nothing), t)
        Return modx
    End Function

    ''' <summary>
    ''' Items live in a circular array: last_position is the slot the next Add writes, and the
    ''' current_count slots before it, wrapping around, hold the list from oldest to newest.
    ''' </summary>
    Public Class fixed_list(Of t)
        Implements IList(Of t), Collections.ICollection
        Private items As t()
        Private current_count As Integer = 0
        Private last_position As Integer = 0

        Public Sub New(ByVal max_count As Integer)
            items = New t(max_count - 1) {}
        End Sub

        ''' <summary>
        ''' Moves the count by value, clamped to 0..capacity, and last_position by value with
        ''' wraparound. With capacity 3, three Adds leave count 3 and last_position 0; a fourth Add
        ''' writes slot 0, the oldest item, keeping count 3 and moving last_position to 1.
        ''' </summary>
        Private Sub current_count_add(ByVal value As Integer)
            current_count += value
            If current_count > items.Length Then
                current_count = items.Length
            ElseIf current_count < 0 Then
                current_count = 0
            End If
            last_position += value
            While last_position >= items.Length
                last_position -= items.Length
            End While
            While last_position < 0
                last_position += items.Length
            End While
        End Sub

        Public Sub Add(ByVal item As t) Implements ICollection(Of t).Add
            items(last_position) = item
            current_count_add(1)
        End Sub

        ''' <summary>
        ''' Remove deletes every equal copy before the Add, so the item ends up exactly once and as
        ''' the newest entry.
        ''' </summary>
        Public Sub RemoveAdd(ByVal item As t)
            Remove(item)
            Add(item)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of t).Count, System.Collections.ICollection.Count
            Get
                Return current_count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of t).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return items
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The oldest item sits at last_position - current_count; adding items.Length keeps the sum
        ''' non-negative before wrapping. With capacity 3, last_position 1 and count 3, index 0 maps
        ''' to slot 1 and index 2 to 1 - 3 + 2 + 3 = 3, wrapped to 0.
        ''' </summary>
        Private Function get_inner_index(ByVal index As Integer) As Integer
            Dim inner_index As Integer = last_position - current_count + index + items.Length
            While inner_index >= items.Length
                inner_index -= items.Length
            End While
            Return inner_index
        End Function

        Private Sub throw_if_index_out(ByVal index As Integer)
            If index >= current_count OrElse index < 0 Then Throw New IndexOutOfRangeException("Параметр index не попадает в диапазон чота")
        End Sub


        Default Public Property Item(ByVal index As Integer) As t Implements IList(Of t).Item
            Get
                throw_if_index_out(index)
                Return items(get_inner_index(index))
            End Get
            Set(ByVal value As t)
                throw_if_index_out(index)
                items(get_inner_index(index)) = value
            End Set
        End Property


        ''' <summary>
        ''' index must name an existing item, so this cannot append at Count. When not full, count
        ''' and last_position grow together, so the oldest slot stays put while items from index
        ''' onward shift toward the newest; when full the count stays and the shift overwrites the
        ''' newest item, which is lost.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal item As t) Implements IList(Of t).Insert
            throw_if_index_out(index)
            If current_count < items.Length Then current_count_add(1)
            For i As Integer = current_count - 1 To index + 1 Step -1
                items(get_inner_index(i)) = items(get_inner_index(i - 1))
            Next
            items(get_inner_index(index)) = item
        End Sub

        ''' <summary>
        ''' Shifts later items toward the oldest, clears the freed last slot, then steps count and
        ''' last_position back together, so that slot is where the next Add writes.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of t).RemoveAt
            throw_if_index_out(index)
            For i As Integer = index + 1 To current_count - 1
                items(get_inner_index(i - 1)) = items(get_inner_index(i))
            Next
            items(get_inner_index(current_count - 1)) = Nothing
            current_count_add(-1)
        End Sub

        ''' <summary>
        ''' Only the count resets; last_position stays, and since indexes are relative to it the
        ''' list reads as empty and refills from that slot.
        ''' </summary>
        Public Sub Clear() Implements ICollection(Of t).Clear
            Array.Clear(items, 0, items.Length)
            current_count = 0
        End Sub

        Public Sub CopyTo(ByVal array As t(), ByVal arrayIndex As Integer) Implements ICollection(Of t).CopyTo
            Me.CopyTo(DirectCast(array, Array), arrayIndex)
        End Sub

        ''' <summary>
        ''' Copies oldest first and stops at the end of the destination instead of throwing when it
        ''' is too short.
        ''' </summary>
        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements Collections.ICollection.CopyTo
            Dim j As Integer = 0
            For i As Integer = index To Math.Min(array.Length, index + current_count) - 1
                array(i) = items(get_inner_index(j))
                j += 1
            Next
        End Sub

        Public Function IndexOf(ByVal item As t) As Integer Implements IList(Of t).IndexOf
            For i As Integer = 0 To current_count - 1
                If Object.Equals(items(get_inner_index(i)), item) Then Return i
            Next
            Return -1
        End Function

        Public Function Contains(ByVal item As t) As Boolean Implements ICollection(Of t).Contains
            Return IndexOf(item) >= 0
        End Function

        ''' <summary>
        ''' Removes every equal item, not only the first, by repeating IndexOf and RemoveAt until
        ''' none is found, rescanning from the start each time; True if at least one was removed.
        ''' </summary>
        Public Function Remove(ByVal item As t) As Boolean Implements ICollection(Of t).Remove
            Dim i As Integer = 0
            Dim ret As Boolean = False
            Do
                i = IndexOf(item)
                If i >= 0 Then
                    RemoveAt(i)
                    ret = True
                Else
                    Exit Do
                End If
            Loop
            Return ret
        End Function

        ''' <summary>
        ''' Enumerates a snapshot copied oldest first, so changing the list inside a For Each
        ''' neither throws nor shows up in the loop; an empty list yields a zero-length array.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of t) Implements IEnumerable(Of t).GetEnumerator
            Dim lst(current_count - 1) As t
            For i As Integer = 0 To current_count - 1
                lst(i) = items(get_inner_index(i))
            Next
            Return DirectCast(lst, System.Collections.Generic.IEnumerable(Of t)).GetEnumerator()
        End Function
        Private Function GetEnumeration() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator
        End Function
    End Class
End Module
End Namespace
