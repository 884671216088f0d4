' Stand-in for the program's hidden string table. The real texts live in a resource that is not
' part of this source; this stand-in decodes nothing and holds no texts. Each id gives a token made
' from the id alone ("s" and the id's eight hex digits): the same id always gives the same token,
' different ids give different tokens, and a token is a valid XML name and a valid format string.
Friend NotInheritable Class StringTable

	Private Sub New()
	End Sub

	Friend Shared Function GetString(ByVal id As Integer) As String
		Return "s" & id.ToString("x8")
	End Function

	Friend Shared Function Lookup(ByVal id As Integer) As String
		Return GetString(id)
	End Function

End Class
