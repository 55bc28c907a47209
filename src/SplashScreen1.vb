' Declares a form whose Load event handler is empty, so loading it runs no extra code.
Partial Public NotInheritable Class SplashScreen1
    Inherits Form

    Private Sub SplashScreen1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

End Class
