' A WPF window that creates or edits an emergency record for the active patient, held in the
' shared Urgencia field. On load it fills the three lookup combo boxes first. If IdUrgenciaActiva
' is empty, it gives the record a new id from GetNumerador and the active patient's id; otherwise
' it calls GetUrgencia with that id. It then copies the record into the controls. Saving copies
' the controls back into the same instance and calls AddUrgencia.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Windows
Imports Telerik.Windows

Public Class wUrgencia
    ''' <summary>
    ''' Built with empty strings, Date.Now and SqlDateTime.Null; Loaded sets its id, or calls
    ''' GetUrgencia, before anything is shown.
    ''' </summary>
    Dim Urgencia As New Urgencia("", "", Date.Now, "", "", SqlDateTime.Null, "", "")

    'Events del formulari
    Private Sub MenuItemGuardar_Click(sender As Object, e As RadRoutedEventArgs) Handles MenuItemGuardar.Click
        GuardarUrgencia()
    End Sub

    'Funcions privades
    'Omple els comboboxos
    Private Sub OmpleComboBoxDestiAlta()
        Dim TaulaDestiAlta As New TbDestiAlta("", "")
        With (ComboBoxDestiAlta)
            ' The combo lists the table's "descripcio" column, while SelectedValue reads and
            ' writes the "id" column that MostrarUrgencia and GuardarUrgencia exchange with the
            ' record.
            .ItemsSource = TaulaDestiAlta.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        TaulaDestiAlta = Nothing
    End Sub
    Private Sub OmpleComboBoxEntitatPagadora()
        Dim TaulaEntitatPagadora As New TbEntitatPagadora("", "")
        With (ComboBoxEntitatPagadora)
            .ItemsSource = TaulaEntitatPagadora.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        TaulaEntitatPagadora = Nothing
    End Sub
    Private Sub OmpleComboBoxProcedencia()
        Dim TaulaProcedencia As New TbProcedencia("", "")
        With (ComboBoxProcedencia)
            .ItemsSource = TaulaProcedencia.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        TaulaProcedencia = Nothing
    End Sub

    'EVents del formulari
    Private Sub wUrgencia_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Urgencia = Nothing
    End Sub

    Private Sub wUrgencia_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The combos are filled before MostrarUrgencia so the ids it assigns to SelectedValue have
        ' items to match.
        OmpleComboBoxProcedencia()
        OmpleComboBoxDestiAlta()
        OmpleComboBoxEntitatPagadora()
        If IdUrgenciaActiva = "" Then
            'Nova urgència
            Urgencia.Id = Urgencia.GetNumerador("URG", "Urgencia")
            Urgencia.IdPacient = IdPacientActiu
        Else
            'Mostrem la urgència
            Urgencia.GetUrgencia(IdUrgenciaActiva)
        End If
        MostrarUrgencia()
    End Sub

    'Funcions privades
    Private Sub MostrarUrgencia()
        With Urgencia
            If Not CType(SqlDateTime.Null, Date).Equals(.DataHoraInici) Then DatePickerDataInici.SelectedValue = .DataHoraInici
            If Not CType(SqlDateTime.Null, Date).Equals(.DataHoraFi) Then DatePickerDataFi.SelectedValue = .DataHoraFi
            TextBoxOrientacioDiagnostica.Text = .OrientacioDiagnostica
            ComboBoxDestiAlta.SelectedValue = .IdDestiAlta
            ComboBoxEntitatPagadora.SelectedValue = .IdEntitatPagadora
            ComboBoxProcedencia.SelectedValue = .IdProcedencia
        End With
    End Sub
    Private Sub GuardarUrgencia()
        With Urgencia
            .OrientacioDiagnostica = TextBoxOrientacioDiagnostica.Text
            ' Only a non-empty selection overwrites the record, so a cleared combo keeps the
            ' previous id rather than erasing it.
            If Not (IsNothing(ComboBoxDestiAlta.SelectedValue)) Then .IdDestiAlta = ComboBoxDestiAlta.SelectedValue
            If Not (IsNothing(ComboBoxProcedencia.SelectedValue)) Then .IdProcedencia = ComboBoxProcedencia.SelectedValue
            If Not (IsNothing(ComboBoxEntitatPagadora.SelectedValue)) Then .IdEntitatPagadora = ComboBoxEntitatPagadora.SelectedValue
            ' An empty date picker leaves the stored date unchanged.
            If Not (IsNothing(DatePickerDataInici.SelectedDate)) Then .DataHoraInici = DatePickerDataInici.SelectedValue
            If Not (IsNothing(DatePickerDataFi.SelectedDate)) Then .DataHoraFi = DatePickerDataFi.SelectedValue
            ' The window closes only when AddUrgencia returns True; otherwise it stays open with
            ' the user's input kept.
            If .AddUrgencia Then
                MsgBox("Urgència registrada correctament al sistema", MsgBoxStyle.Information)
                Close()
            End If
        End With
    End Sub
End Class
