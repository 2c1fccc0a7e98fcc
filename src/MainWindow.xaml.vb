' Runs the main window, which keeps two shared selection IDs, IdPacientActiu and IdUrgenciaActiva,
' where an empty string means nothing is selected. Each ribbon button checks the relevant ID and
' opens a modal dialog. After the dialog closes, it redraws either the patient panel through
' MostrarDadesPacientActiu or the census grid through MostrarCens. A double click on the census
' grid sets both IDs from the chosen row and redraws the patient panel. On load, ribbon tabs are
' enabled by the user's professional group and the census columns are laid out again.
Imports Telerik.Windows.Controls

Partial Public Class MainWindow

    ''' <summary>
    ''' Needs an active urgency. After the modal dialog closes, the census is reloaded so the grid
    ''' reflects the current data.
    ''' </summary>
    Private Sub BotoTriatge_Click(sender As Object, e As RoutedEventArgs) Handles BotoTriatge.Click
        If IdUrgenciaActiva = "" Then
            MsgBox("No hi ha cap urgència activa", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim wTriatge As New wTriatge
            wTriatge.ShowDialog()
            MostrarCens()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the triage, report and urgency handlers, this one does not reload the census after
    ''' the dialog closes.
    ''' </summary>
    Private Sub BotoConstants_Click(sender As Object, e As RoutedEventArgs) Handles BotoConstants.Click
        If IdUrgenciaActiva = "" Then
            MsgBox("No hi ha cap urgència activa", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim wConstants As New wConstants
            wConstants.ShowDialog()
        End If
    End Sub

    Private Sub BotoInforme_Click(sender As Object, e As RoutedEventArgs) Handles BotoInforme.Click
        If IdUrgenciaActiva = "" Then
            MsgBox("No hi ha cap urgència activa", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim wInforme As New wInforme
            wInforme.ShowDialog()
            MostrarCens()
        End If
    End Sub

    Private Sub BotoNouPacient_Click(sender As Object, e As RoutedEventArgs) Handles BotoNouPacient.Click
        ' The same wPacient dialog serves both creating and editing. Clearing the ID here is what
        ' separates this path from BotoEditarPacient_Click, which opens it with the current ID.
        IdPacientActiu = "" 'es possa de manera automàtica a 0 en crear un nou pacient
        Dim wPacient As New wPacient
        wPacient.ShowDialog()
        ' If the ID is still empty when the dialog closes, this call blanks and hides the patient
        ' panel.
        MostrarDadesPacientActiu()
    End Sub

    Private Sub BotoCercarPacient_Click(sender As Object, e As RoutedEventArgs) Handles BotoCercarPacient.Click
        Dim wPacientRecerca As New wPacientRecerca
        wPacientRecerca.ShowDialog()
        ' The panel shows whatever IdPacientActiu holds once the search dialog closes, or clears
        ' if it is empty.
        MostrarDadesPacientActiu()
    End Sub

    Private Sub BotoEditarPacient_Click(sender As Object, e As RoutedEventArgs) Handles BotoEditarPacient.Click
        If IdPacientActiu = "" Then 'si abans no has seleccionat pacient no hi ha idpacientactiu
            MsgBox("No hi ha cap pacient actiu", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim wPacient As New wPacient
            wPacient.ShowDialog()
            MostrarDadesPacientActiu()
        End If
    End Sub

    ''' <summary>
    ''' An urgency can only be created for a selected patient. IdUrgenciaActiva is then cleared,
    ''' following the same create pattern as BotoNouPacient_Click.
    ''' </summary>
    Private Sub BotoNovaUrgencia_Click(sender As Object, e As RoutedEventArgs) Handles BotoNovaUrgencia.Click
        If IdPacientActiu = "" Then 'si abans no has seleccionat pacient no hi ha idpacientactiu
            MsgBox("No es pot crear una urgència si no hi ha cap pacient actiu", MsgBoxStyle.Information)
            Exit Sub
        Else
            IdUrgenciaActiva = "" 'es possa de manera automàtica a 0 en crear una nova urgència
            Dim wUrgencia As New wUrgencia
            wUrgencia.ShowDialog()
            MostrarCens()
        End If
    End Sub

    Private Sub BotoEditarUrgencia_Click(sender As Object, e As RoutedEventArgs) Handles BotoEditarUrgencia.Click
        If IdUrgenciaActiva = "" Then
            MsgBox("No hi ha cap urgència activa", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim wUrgencia As New wUrgencia
            wUrgencia.ShowDialog()
            MostrarCens()
        End If
    End Sub

    ''' <summary>
    ''' Has two branches. With no patient, it empties the value labels and hides the titles and the
    ''' activity grid, also dropping the grid's data binding. Otherwise it loads the patient and
    ''' fills the labels and the grid of that patient's urgencies.
    ''' </summary>
    Private Sub MostrarDadesPacientActiu()
        If IdPacientActiu = "" Then 'si abans no has seleccionat pacient no hi ha idpacientactiu
            LabelAdreça.Content = ""
            LabelCIP.Content = ""
            LabelNSS.Content = ""
            LabelNom.Content = ""
            LabelSexe.Content = ""
            LabelDataNaixement.Content = ""
            LabelTitolAdreça.Visibility = Windows.Visibility.Hidden
            LabelTitolCIP.Visibility = Windows.Visibility.Hidden
            LabelTitolDataNaixement.Visibility = Windows.Visibility.Hidden
            LabelTitolNom.Visibility = Windows.Visibility.Hidden
            LabelTitolNSS.Visibility = Windows.Visibility.Hidden
            LabelTitolSexe.Visibility = Windows.Visibility.Hidden
            With RadGridViewActivitat
                .Visibility = Windows.Visibility.Hidden
                .DataContext = Nothing
            End With
            Exit Sub
        Else
            Dim Pacient As New Pacient
            Dim Poblacio As New TbPoblacio("", "", "")
            Dim Sexe As New TbSexe("", "")
            LabelTitolAdreça.Visibility = Windows.Visibility.Visible
            LabelTitolCIP.Visibility = Windows.Visibility.Visible
            LabelTitolDataNaixement.Visibility = Windows.Visibility.Visible
            LabelTitolNom.Visibility = Windows.Visibility.Visible
            LabelTitolNSS.Visibility = Windows.Visibility.Visible
            LabelTitolSexe.Visibility = Windows.Visibility.Visible
            ' The patient must be loaded first, because the town and sex lookups use its
            ' IdPoblacio and IdSexe.
            Pacient.GetPacient(IdPacientActiu)
            Poblacio.GetPoblacio(Pacient.IdPoblacio)
            Sexe.GetSexe(Pacient.IdSexe)
            ' For example, Adreça "Carrer Major 5", CodiPostal "25001" and a town description D
            ' give "Carrer Major 5 C.P. 25001 - D".
            LabelAdreça.Content = Pacient.Adreça & " C.P. " & Pacient.CodiPostal & " - " & Poblacio.Descripcio
            LabelCIP.Content = Pacient.CIP
            LabelNSS.Content = Pacient.NSS
            LabelNom.Content = Pacient.Nom & " " & Pacient.Cognom1 & " " & Pacient.Cognom2
            LabelSexe.Content = Sexe.Descripcio
            LabelDataNaixement.Content = Pacient.DataNaixement.ToShortDateString
            With RadGridViewActivitat
                .Visibility = Windows.Visibility.Visible

                'carrega la taula a un dataview mitjançant la funció que porta al ser classe (el de visualització de dades)
                .DataContext = Pacient.ListUrgencies.DefaultView
                .IsReadOnly = True
                ' Columns are only indexed when the grid already has some. When it does, these
                ' settings assume at least four columns.
                If .Columns.Count > 0 Then
                    .Columns(0).IsVisible = False
                    .Columns(1).Width = 90
                    .Columns(2).Width = 150
                    .Columns(3).Width = 90
                End If
            End With
            Pacient = Nothing
            Poblacio = Nothing
            Sexe = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the census grid from Urgencia.GetCens on every call, so each refresh reloads the
    ''' whole list, and then reapplies the column layout.
    ''' </summary>
    Private Sub MostrarCens()
        Dim Urgencia As New Urgencia
        With RadGridViewCens
            .Visibility = Windows.Visibility.Visible

            'carrega la taula a un dataview mitjançant la funció que porta al ser classe (el de visualització de dades)
            .DataContext = Urgencia.GetCens.DefaultView
            .IsReadOnly = True
            MontaGridCens()
        End With
        Urgencia = Nothing
    End Sub

    ''' <summary>
    ''' Hides the first two columns, which the double-click handler reads as the urgency and patient
    ''' IDs. Once any columns exist, the widths assume at least nine. It is also called from
    ''' MainWindow_Loaded so widths are restored when the window is shown again.
    ''' </summary>
    Private Sub MontaGridCens()
        With RadGridViewCens
            If .Columns.Count > 0 Then
                .Columns(0).IsVisible = False
                .Columns(1).IsVisible = False
                .Columns(2).Width = 55
                .Columns(3).Width = 120
                .Columns(4).Width = 55
                .Columns(5).Width = 55
                .Columns(6).Width = 55
                .Columns(7).Width = 115
                .Columns(8).Width = 100
            End If
        End With
    End Sub

    ''' <summary>
    ''' Initialized runs before Loaded, so the census is already bound when Loaded reapplies the
    ''' column layout.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        MostrarCens()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With TextBlockUsuari
            .Text = UsuariActiu.ToString 'carrega a la barra d'status l'usuari i el perfil
        End With

        Dim RibbonTab As RadRibbonTab

        ' The checks run from tab 2 down to tab 0, so the last tab enabled becomes the selected
        ' one. Group 3 enables all three tabs and ends on tab 0; group 2 enables only tab 2. Any
        ' other group value enables no tab.
        If UsuariActiu.GrupProfessional = 2 Or UsuariActiu.GrupProfessional = 3 Then
            RibbonTab = CType(RadRibbonBar1.Items(2), RadRibbonTab)
            RibbonTab.IsEnabled = True
            RadRibbonBar1.SelectedTab = RibbonTab
        End If

        If UsuariActiu.GrupProfessional = 1 Or UsuariActiu.GrupProfessional = 3 Then
            RibbonTab = CType(RadRibbonBar1.Items(1), RadRibbonTab)
            RibbonTab.IsEnabled = True
            RadRibbonBar1.SelectedTab = RibbonTab
        End If

        If UsuariActiu.GrupProfessional = 0 Or UsuariActiu.GrupProfessional = 3 Then
            RibbonTab = CType(RadRibbonBar1.Items(0), RadRibbonTab)
            RibbonTab.IsEnabled = True
            RadRibbonBar1.SelectedTab = RibbonTab
        End If

        MontaGridCens() 'per controlar que quan es torna a la finestra principal les columnes tornin a estar de l'amplada corresponent
        RadGridViewCens.SelectedItem = Nothing 'perquè en tornar a la finestra principal desseleccioni l'element del grid (si estès)
    End Sub

    ''' <summary>
    ''' Copies the selected census row into both shared IDs and shows that patient. The census
    ''' itself is not reloaded.
    ''' </summary>
    Private Sub RadGridViewCens_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles RadGridViewCens.MouseDoubleClick
        Dim SelectedUrgencia As System.Data.DataRowView = RadGridViewCens.SelectedItem
        ' A double click on the header or an empty area leaves no row selected.
        If IsNothing(SelectedUrgencia) Then Exit Sub
        ' Column 0 supplies the urgency ID and column 1 the patient ID. These are the two columns
        ' MontaGridCens hides.
        IdUrgenciaActiva = SelectedUrgencia.Row(0).ToString
        IdPacientActiu = SelectedUrgencia.Row(1).ToString
        MostrarDadesPacientActiu()
    End Sub

End Class
