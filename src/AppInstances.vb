''' <summary>The program's forms (My.Forms) and the application itself (My.Application).</summary>
Friend Module AppInstances

	Friend Function GetForms() As My.MyProject.MyForms
		Return My.Forms
	End Function

	''' <summary>
	''' Returns My.Application, the running application object, under another name.
	''' </summary>
	Friend Function GetProjectStore() As My.MyApplication
		Return My.Application
	End Function

End Module

Namespace My
	Partial Friend Module MyProject
		Partial Friend NotInheritable Class MyForms

			''' <summary>
			''' Gives the MainForm2 default instance under a second name, so MainForm and
			''' GetMainWindow both return the same form object.
			''' </summary>
			Friend ReadOnly Property MainForm() As MainForm2
				Get
					Return Me.MainForm2
				End Get
			End Property

			Friend Function GetMainWindow() As MainForm2
				Return MainForm
			End Function

			Friend Function GetIssueForm() As IssueForm
				Return Me.IssueForm
			End Function

		End Class
	End Module
End Namespace
