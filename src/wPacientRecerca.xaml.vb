' Lets the user look up patients by name, CIP or NSS and pick one. The radio-button handlers keep
' only the chosen criterion's text boxes enabled and clear the others. The search button binds the
' matching result table to the grid. A double-click on a row stores that row's first field as the
' active patient id in Generic and closes the window.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input

Public Class wPacientRecerca

    ''' <summary>
    ''' Each checked radio button replaces the grid's DataContext with its own query. If none is
    ''' checked, the previous results stay, but the column formatting below still runs.
    ''' </summary>
    Private Sub ButtonCercar_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCercar.Click

        Dim Pacient As Pacient = New Pacient()

        With RadGridViewRecerca()

            If RadioButtonCercaNom.IsChecked Then

                .DataContext = Pacient.GetListSegonsNom(TextBoxNom.Text, TextBoxCognom1.Text, TextBoxCognom2.Text).DefaultView

            End If

            If RadioButtonCercaCIP.IsChecked Then

                .DataContext = Pacient.GetListSegonsCIP(TextBoxCIP.Text).DefaultView

            End If

            If RadioButtonCercaNSS.IsChecked Then

                .DataContext = Pacient.GetListSegonsNSS(TextBoxNSS.Text).DefaultView

            End If

            .IsReadOnly = True
            ' Hides the first column, which the double-click handler reads as the patient id, and
            ' gives the next three a fixed width of 135, so the result view must have at least
            ' four columns.
            .Columns(0).IsVisible = False
            .Columns(1).Width = 135
            .Columns(2).Width = 135
            .Columns(3).Width = 135

        End With

    End Sub


   
    Private Sub RadGridViewRecerca_MouseDoubleClick(sender As System.Object, e As MouseButtonEventArgs) Handles RadGridViewRecerca.MouseDoubleClick

        Dim DV As DataRowView = CType(Me.RadGridViewRecerca.SelectedItem, DataRowView)
        ' A double-click with no selected row does nothing and leaves the window open.
        If DV Is Nothing Then Exit Sub
        Generic.IdPacientActiu = DV.Row(0).ToString()

        Me.Close()

    End Sub

  
    Private Sub RadioButtonCercaNom_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonCercaNom.Checked

        TextBoxCIP.Text = ""
        TextBoxNSS.Text = ""
        TextBoxCIP.IsEnabled = False
        TextBoxNSS.IsEnabled = False
        TextBoxNom.IsEnabled = True
        TextBoxCognom1.IsEnabled = True
        TextBoxCognom2.IsEnabled = True

    End Sub

    
    Private Sub RadioButtonCercaCIP_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonCercaCIP.Checked

        TextBoxNom.Text = ""
        TextBoxCognom1.Text = ""
        TextBoxCognom2.Text = ""
        TextBoxNSS.Text = ""
        TextBoxCIP.IsEnabled = True
        TextBoxNSS.IsEnabled = False
        TextBoxNom.IsEnabled = False
        TextBoxCognom1.IsEnabled = False
        TextBoxCognom2.IsEnabled = False

    End Sub

 
    Private Sub RadioButtonCercaNSS_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonCercaNSS.Checked

        TextBoxNom.Text = ""
        TextBoxCognom1.Text = ""
        TextBoxCognom2.Text = ""
        TextBoxCIP.Text = ""
        TextBoxCIP.IsEnabled = False
        TextBoxNSS.IsEnabled = True
        TextBoxNom.IsEnabled = False
        TextBoxCognom1.IsEnabled = False
        TextBoxCognom2.IsEnabled = False

    End Sub

End Class
