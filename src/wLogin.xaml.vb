''' <summary>
''' A login window that checks the typed code and password with Usuari.ComprovaUsuari and stores the
''' result in the shared UsuariActiu. Either the Accept button or Enter in the password box runs the
''' check, and Enter in the code box just moves focus to the password. On success it opens
''' MainWindow and closes itself; Cancel ends the whole application.
''' </summary>
Public Class wLogin
    Private Sub ButtonAceptar_Click(sender As Object, e As RoutedEventArgs) Handles ButtonAceptar.Click
        ValidarUsuari()
    End Sub

    Private Sub ButtonCancelar_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancelar.Click
        End
    End Sub

    Private Sub TextBoxCodiUsuari_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TextBoxCodiUsuari.PreviewKeyUp
        If e.Key = Input.Key.Return Then
            PasswordBox.Focus()
            e.Handled = True 'Prevent the form from acting on the Enter key
        End If
    End Sub

    Private Sub ValidarUsuari()
        Dim usuari As New Usuari()
        ' UsuariActiu is assigned even on failure, so a rejected attempt leaves it Nothing.
        UsuariActiu = usuari.ComprovaUsuari(TextBoxCodiUsuari.Text, PasswordBox.Password)
        If IsNothing(UsuariActiu) Then
            MsgBox("Login incorrecte", vbInformation)
            usuari = Nothing
        Else
            Dim main As New MainWindow()
            main.Show()
            Me.Close()
            usuari = Nothing
        End If
    End Sub

    Private Sub PasswordBox_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles PasswordBox.PreviewKeyUp
        If e.Key = Input.Key.Return Then
            ValidarUsuari()
            e.Handled = True 'Prevent the form from acting on the Enter key
        End If
    End Sub
End Class
