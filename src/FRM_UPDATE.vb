''' <summary>
''' Form that runs Module1.Check once on first load and stays off the taskbar until
''' EnableUpdateButton, callable from any thread, shows it and enables the button that starts
''' Module1's background install.
''' </summary>
Public Class FRM_UPDATE
    Private Sub FRM_UPDATE_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Static loaded As Boolean ' Mono raises Load again whenever the window is recreated; check once.
        If loaded Then Return
        loaded = True
        Me.ShowInTaskbar = False
        Module1.Check()
    End Sub

    Private Sub B_UPDATE_Click(sender As Object, e As EventArgs) Handles B_UPDATE.Click
        Module1.StartInstallInBackground()


    End Sub

    Public Sub EnableUpdateButton()
        If Me.B_UPDATE.InvokeRequired Then
            ' Re-enters itself on the button's UI thread, so the Else branch only runs there.
            Me.B_UPDATE.Invoke(New Action(AddressOf EnableUpdateButton))
        Else
            Me.Opacity = 100
            Me.ShowInTaskbar = True
            B_UPDATE.Enabled = True
        End If

    End Sub

End Class
