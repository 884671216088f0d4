' Stand-in for the usage counts the program sent to its maker's service. Nothing is counted,
' stored or sent: every call does nothing.
Friend Module Telemetry

	Friend Sub NodeExpanded()
	End Sub

	Friend Sub NodeCollapsed()
	End Sub

	Friend Sub ViewShown()
	End Sub

	Friend Sub ImageShown()
	End Sub

	Friend Sub TextShown()
	End Sub

	Friend Sub PreviewFailed()
	End Sub

End Module
