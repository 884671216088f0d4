''' <summary>
''' Form class whose Load handler runs no code when loading.
''' </summary>
Public NotInheritable Class SplashForm

  Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
  End Sub

End Class
