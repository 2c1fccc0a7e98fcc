''' <summary>
''' Holds the report for the active emergency (IdUrgenciaActiva) in one Informe field, and moves it
''' between that object and the window's controls. On load, the ComboBoxDestiAlta list is filled
''' first, then the stored report is fetched and copied into the controls. The Guardar menu item
''' copies the controls back into the same object and persists it with AddInforme. A date built from
''' SqlDateTime.Null acts as the marker for "no end date", both in the initial field and when the
''' date is shown.
''' </summary>
Public Class wInforme
    Dim Informe As Informe = New Informe(IdUrgenciaActiva, "", "", "", "", "", "", "", "", "", "", UsuariActiu.Id, CDate(SqlTypes.SqlDateTime.Null), "")

#Region "Informe general"


    Private Sub wInforme_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The combo must have its items before MostrarInforme sets SelectedValue, or the stored
        ' IdDestiAlta would have no item to match.
        OmpleComboBoxDestiAlta()
        Informe.GetInforme(IdUrgenciaActiva)
        MostrarInforme()
    End Sub

    Private Sub MostrarInforme()
        With Informe
            ' When DataHoraFi still equals the null-date marker, the picker is left untouched and
            ' so stays empty.
            If Not CDate(SqlTypes.SqlDateTime.Null).Equals(.DataHoraFi) Then
                DatePickerDataFi.SelectedValue = .DataHoraFi
            End If
            ComboBoxDestiAlta.SelectedValue = .IdDestiAlta
            TextBoxAlergies.Text = .Alergies
            TextBoxAnalitica.Text = .Analitica
            TextBoxAntecedents.Text = .Antecedents
            TextBoxEvolucio.Text = .Evolucio
            TextBoxExploracio.Text = .Exploracio
            TextBoxMalaltiaActual.Text = .MalaltiaActual
            TextBoxMedicacioActual.Text = .MedicacioActual
            TextBoxTractaments.Text = .Tractaments
            TextBoxRadiologia.Text = .Radiologia
            TextBoxRecomanacions.Text = .Recomanacions
        End With
    End Sub

    Private Sub GuardarInforme()
        With Informe
            ' An empty selection keeps whatever IdDestiAlta the object already held, rather than
            ' overwriting it.
            If Not IsNothing(ComboBoxDestiAlta.SelectedValue) Then .IdDestiAlta = ComboBoxDestiAlta.SelectedValue
            If Not IsNothing(DatePickerDataFi.SelectedDate) Then .DataHoraFi = DatePickerDataFi.SelectedValue
            .Alergies = TextBoxAlergies.Text
            .Analitica = TextBoxAnalitica.Text
            .Antecedents = TextBoxAntecedents.Text
            .Evolucio = TextBoxEvolucio.Text
            .Exploracio = TextBoxExploracio.Text
            .MalaltiaActual = TextBoxMalaltiaActual.Text
            .MedicacioActual = TextBoxMedicacioActual.Text
            .Tractaments = TextBoxTractaments.Text
            .Radiologia = TextBoxRadiologia.Text
            .Recomanacions = TextBoxRecomanacions.Text

            ' The window closes only when AddInforme returns True; otherwise it stays open with
            ' the edits intact.
            If .AddInforme Then
                MsgBox("Informe registrat correctament al sistema", vbInformation)
                Me.Close()
            End If
        End With
    End Sub

#End Region


    Private Sub OmpleComboBoxDestiAlta()
        Dim tb As New TbDestiAlta("", "")
        With ComboBoxDestiAlta
            ' The value path "id" is what IdDestiAlta is matched against in MostrarInforme, and
            ' "descripcio" is the text shown.
            .ItemsSource = tb.GetList().DefaultView()
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
    End Sub

    Private Sub wInforme_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Drops the report object once the window is unloaded.
        Informe = Nothing
    End Sub

    Private Sub MenuItemGuardar_Click(sender As Object, e As Telerik.Windows.RadRoutedEventArgs) Handles MenuItemGuardar.Click
        GuardarInforme()
    End Sub

End Class
