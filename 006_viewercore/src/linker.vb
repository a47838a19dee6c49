' Attaches an extra object to any key object through a weak table, so an entry goes away once its
' key is collected.
Imports System.Runtime.CompilerServices

Public Class linker
	Private linked As New ConditionalWeakTable(Of Object, Object)

	Public Default Property item(over As Object) As Object
		Get
			Dim result As Object = Nothing

			linked.TryGetValue(over, result)

			Return result
		End Get
		Set(value As Object)
			' Add throws if the key is already linked.
			linked.Add(over, value)
		End Set
	End Property

	Public Function try_get(over As Object, ByRef result As Object) As Boolean
		Return linked.TryGetValue(over, result)
	End Function
End Class
