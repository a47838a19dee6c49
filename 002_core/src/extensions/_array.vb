' Extension helpers that convert integers to and from bytes in the machine's native byte order
' through BitConverter. The bytes go into byte arrays at a given offset or onto the end of a
' MemoryStream. The write_ and read_ forms take position ByRef and advance it by the value's
' width, so successive calls lay fields end to end and must read them back in the same order; the
' insert_ and get_ forms leave position alone. Strings are framed as a four-byte byte count
' followed by UTF-16 bytes, which write_string produces and read_string consumes.
Namespace extensions
Public Module _array
    <System.Runtime.CompilerServices.Extension()> Public Function get_bytes(ByVal int As UInt16) As Byte()
        Return BitConverter.GetBytes(int)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function get_bytes(ByVal int As UInt32) As Byte()
        Return BitConverter.GetBytes(int)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function get_bytes(ByVal int As UInt64) As Byte()
        Return BitConverter.GetBytes(int)
    End Function

    ''' <summary>
    ''' Writes through insert_bytes and then moves position past the two bytes, e.g. from 6 to 8,
    ''' ready for the next field; Array.Copy throws if fewer than two bytes remain at position.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub write_bytes(ByVal int As UInt16, ByVal data As Byte(), ByRef position As Integer)
        insert_bytes(int, data, position)
        position += 2
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_bytes(ByVal int As Int16, ByVal data As Byte(), ByRef position As Integer)
        insert_bytes(int, data, position)
        position += 2
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_bytes(ByVal int As UInt32, ByVal data As Byte(), ByRef position As Integer)
        insert_bytes(int, data, position)
        position += 4
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_bytes(ByVal int As UInt64, ByVal data As Byte(), ByRef position As Integer)
        insert_bytes(int, data, position)
        position += 8
    End Sub

    ''' <summary>
    ''' Copies only the value's own width, so neighbouring bytes in data are untouched; byte order
    ''' follows BitConverter.IsLittleEndian, so the bytes read back correctly only on a machine with
    ''' the same order.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub insert_bytes(ByVal int As UInt16, ByVal data As Byte(), ByVal position As Integer)
        Array.Copy(BitConverter.GetBytes(int), 0, data, position, 2)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub insert_bytes(ByVal int As Int16, ByVal data As Byte(), ByVal position As Integer)
        Array.Copy(BitConverter.GetBytes(int), 0, data, position, 2)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub insert_bytes(ByVal int As UInt32, ByVal data As Byte(), ByVal position As Integer)
        Array.Copy(BitConverter.GetBytes(int), 0, data, position, 4)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub insert_bytes(ByVal int As UInt64, ByVal data As Byte(), ByVal position As Integer)
        Array.Copy(BitConverter.GetBytes(int), 0, data, position, 8)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub insert_bytes(ByVal int As Long, ByVal data As Byte(), ByVal position As Integer)
        Array.Copy(BitConverter.GetBytes(int), 0, data, position, 8)
    End Sub

    ''' <summary>
    ''' Reads at position without moving it; BitConverter throws when fewer bytes than the value's
    ''' width remain from position.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function get_uint16(ByVal data As Byte(), ByVal position As Integer) As UInt16
        Return BitConverter.ToUInt16(data, position)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function get_uint32(ByVal data As Byte(), ByVal position As Integer) As UInt32
        Return BitConverter.ToUInt32(data, position)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function get_uint64(ByVal data As Byte(), ByVal position As Integer) As UInt64
        Return BitConverter.ToUInt64(data, position)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function get_int64(ByVal data As Byte(), ByVal position As Integer) As Int64
        Return BitConverter.ToInt64(data, position)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function read_uint16(ByVal data As Byte(), ByRef position As Integer) As UInt16
        Dim ret As UInt16 = BitConverter.ToUInt16(data, position)
        position += 2
        Return ret
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function read_uint32(ByVal data As Byte(), ByRef position As Integer) As UInt32
        Dim ret As UInt32 = BitConverter.ToUInt32(data, position)
        position += 4
        Return ret
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function read_uint64(ByVal data As Byte(), ByRef position As Integer) As UInt64
        Dim ret As UInt64 = BitConverter.ToUInt64(data, position)
        position += 8
        Return ret
    End Function

    ''' <summary>
    ''' The prefix counts bytes, not characters: a prefix of 10 decodes five UTF-16 characters and
    ''' leaves position 14 bytes past where the prefix began. A prefix above Integer.MaxValue makes
    ''' CInt throw.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function read_string(ByVal data As Byte(), ByRef position As Integer) As String
        Dim length As UInt32 = data.read_uint32(position)
        Dim ret As String = System.Text.Encoding.Unicode.GetString(data, position, CInt(length))
        position += length
        Return ret
    End Function

    ''' <summary>
    ''' Writes the UTF-16 byte count, not the character count, so "ab" becomes the prefix 4 followed
    ''' by four bytes, the layout read_string expects; a Nothing value makes GetBytes throw.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub write_string(ByVal stream As System.IO.MemoryStream, ByVal value As String)
        Dim data As Byte() = System.Text.Encoding.Unicode.GetBytes(value)
        stream.write_uinteger32(CUInt(data.Length))
        stream.Write(data, 0, data.Length)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_uinteger16(ByVal stream As System.IO.MemoryStream, ByVal value As UInt16)
        stream.Write(BitConverter.GetBytes(value), 0, 2)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_uinteger32(ByVal stream As System.IO.MemoryStream, ByVal value As UInt32)
        stream.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    <System.Runtime.CompilerServices.Extension()> Public Sub write_uinteger64(ByVal stream As System.IO.MemoryStream, ByVal value As UInt64)
        stream.Write(BitConverter.GetBytes(value), 0, 8)
    End Sub

    ''' <summary>
    ''' True at the first pair, one element from each array, that are equal by Equals, and False if
    ''' either array is empty; elements of arr1 must not be Nothing, since Equals is called on them.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function contains_someone_of(ByVal arr1 As Array, ByVal arr2 As Array) As Boolean
        For Each value1 In arr1
            For Each value2 In arr2
                If value1.Equals(value2) Then Return True
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' True when each element of arr2 is found in arr1 by Array.IndexOf, so an empty arr2 gives
    ''' True and duplicates in arr2 need only one match in arr1.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function contains_all_of(ByVal arr1 As Array, ByVal arr2 As Array) As Boolean
        For Each value2 In arr2
            If Array.IndexOf(arr1, value2) < 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' For each of the first max_index + 1 elements of arr2, looks up its index in arr1 and returns
    ''' False as soon as _integer.is_in rejects it against 0 and max_index; by default max_index is
    ''' the last index of the shorter array.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function mix_compare(ByVal arr1 As Array, ByVal arr2 As Array, Optional ByVal max_index As Integer = -1) As Boolean
        If max_index < 0 Then max_index = Math.Min(arr1.Length, arr2.Length) - 1
        For i As Integer = 0 To max_index
            If Not _integer.is_in(Array.IndexOf(arr1, arr2(i)), 0, max_index) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' A negative end_index counts back from the length and is exclusive, so the default -1 on a
    ''' five-element array gives end 4 and returns elements start_index to 3. The result's element
    ''' type is the runtime type of arr1(start_index), which must not be Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function get_range(ByVal arr1 As Array, ByVal start_index As Integer, Optional ByVal end_index As Integer = -1) As Array
        If end_index < 0 Then end_index = arr1.Length + end_index
        Dim ret As Array = Array.CreateInstance(arr1(start_index).GetType, end_index - start_index)
        Array.Copy(arr1, start_index, ret, 0, ret.Length)
        Return ret
    End Function
    <Runtime.CompilerServices.Extension()> Public Function join_range(ByVal arr1 As IEnumerable(Of String), ByVal glue As String, ByVal start_index As Integer, Optional ByVal lenght As Integer = -1) As String
        If lenght = 0 Then Return ""
        ' From here lenght is the last index joined, inclusive: for {"a","b","c","d"}, start 1 and
        ' lenght 2 it becomes Min(3, 2) = 2, giving "b,c" with glue ","; a negative lenght joins
        ' through the end.
        If lenght < 0 Then lenght = arr1.Count - 1 Else lenght = Math.Min(arr1.Count - 1, start_index + lenght - 1)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = start_index To lenght
            sb.Append(arr1(i))
            If i < lenght Then sb.Append(glue)
        Next
        Return sb.ToString
    End Function
End Module
End Namespace
