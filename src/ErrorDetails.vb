''' <summary>
''' What ErrorDialog shows about the last unhandled exception. Its feedback members (IsSilent to
''' SendFeedback) are a plain stand-in for the maker's feedback service, which cannot be had here:
''' the dialog offers no feedback, and feedback text only goes to the debug log.
''' </summary>
Friend Module ErrorDetails

	Private _error As Exception

	Friend Sub SetError(ByVal ex As Exception)
		_error = ex
		DebugLog.WriteException(ex)
	End Sub

	Friend Function GetMessage() As String
		If _error Is Nothing Then Return String.Empty
		Return _error.Message
	End Function

	Friend Function GetTitle() As String
		Return My.Application.Info.Title
	End Function

	''' <summary>Whether the dialog offers the feedback check box.</summary>
	Friend Function IsSilent() As Boolean
		Return False
	End Function

	Friend Function AlwaysFeedback() As Boolean
		Return False
	End Function

	Friend Function GetAlwaysFeedback() As String
		Return String.Empty
	End Function

	Friend Function GetFeedBackMessage() As String
		Return String.Empty
	End Function

	Friend Sub SendFeedback(ByVal text As String)
		DebugLog.WriteLine(text)
	End Sub

End Module
