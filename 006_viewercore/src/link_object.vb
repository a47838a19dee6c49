''' <summary>
''' Gives each instance its own linker, created on first read of link.
''' </summary>
Public MustInherit Class link_object
	Public ReadOnly Property link As linker
		Get
			Static instance_link As New linker

			Return instance_link
		End Get
	End Property
End Class
