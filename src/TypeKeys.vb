''' <summary>
''' Pairs a text key with a value key, both settable later.
''' </summary>
Public Class TypeKeys

	Public Sub New(ByVal text As String, ByVal value As String)
		TextKey = text
		ValueKey = value
	End Sub

	Public Property TextKey As String
	Public Property ValueKey As String

End Class
