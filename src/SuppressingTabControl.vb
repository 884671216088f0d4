''' <summary>
''' A tab control that, outside design mode, answers window message 4904 with a result of 1 without
''' passing it to the base control.
''' </summary>
Friend NotInheritable Class SuppressingTabControl
    Inherits TabControl


    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If Not Me.DesignMode Then
            If m.Msg = 4904 Then
                m.Result = New IntPtr(1)
                Exit Sub
            End If
        End If

        MyBase.WndProc(m)
    End Sub

End Class
