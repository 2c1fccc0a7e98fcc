' Code-behind for a WPF window that creates a new patient or shows and edits an existing one,
' using a single Pacient object as shared state. On load, it fills the lookup combo boxes and then
' either assigns a fresh id or loads the patient named by IdPacientActiu. It then copies the
' patient's fields into the controls. On save, it copies the controls back into the object and
' stores it. The town list is always filtered by the selected province.
Imports System.Windows
Imports System.Windows.Controls

Class wPacient
    ''' <summary>
    ''' One Pacient instance is shared by loading, display and saving. It starts with empty strings
    ''' and the same null-date expression that MostrarPacient compares against to detect a missing
    ''' birth date.
    ''' </summary>
    Dim Pacient As New Pacient("", "", "", "", CDate(SqlTypes.SqlDateTime.Null), "", "", "", "", "", "", Nothing, "", Nothing)

    Private Sub wPacient_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Pacient = Nothing
    End Sub

    Private Sub wPacient_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The lookup lists are filled before MostrarPacient runs, so that the SelectedValue
        ' assignments there can match existing items.
        OmpleComboBoxSexe()
        OmpleComboBoxTipusDocId()
        OmpleComboBoxProvincia()

        'IdPacientActiu="" significa que s'ha cridat la finestra de donar d'alta un nou Pacient.
        'Si no, s'ha cridat la finestra per veure o modificar les dades del Pacient
        If IdPacientActiu = "" Then
            ' A new patient only gets an id here; nothing is stored until GuardarPacient succeeds.
            Pacient.Id = Pacient.GetNumerador("PAC", "Pacient")
        Else
            Pacient.GetPacient(IdPacientActiu)
        End If

        MostrarPacient()
    End Sub

    Private Sub MostrarPacient()
        Dim tbPoblacio As New TbPoblacio("", "", "")
        With Pacient
            TextBoxNom.Text = .Nom
            TextBoxCognom1.Text = .Cognom1
            TextBoxCognom2.Text = .Cognom2
            TextBoxAdreça.Text = .Adreça
            TextBoxCIP.Text = .CIP
            TextBoxCodiPostal.Text = .CodiPostal
            TextBoxNSS.Text = .NSS
            TextBoxNumeroDocId.Text = .NumeroDocumentIdentificador
            ComboBoxSexe.SelectedValue = .IdSexe

            ' The patient's town is looked up only to find its province, because the town list is
            ' filtered per province.
            tbPoblacio.GetPoblacio(.IdPoblacio)
            OmpleComboBoxPoblacio(tbPoblacio.IdProvincia)
            ' Setting the province raises SelectionChanged, which rebuilds the town list. The town
            ' must therefore be selected afterwards, or the rebuilt ItemsSource would lose that
            ' selection.
            ComboBoxProvincia.SelectedValue = tbPoblacio.IdProvincia

            ComboBoxPoblacio.SelectedValue = .IdPoblacio
            ComboBoxTipusDocId.SelectedValue = .TipusDocumentIdentificador
            Dim DataNula As Date = CDate(SqlTypes.SqlDateTime.Null)
            ' The picker is set only when the date differs from the null sentinel, so a patient
            ' without a birth date shows an empty picker.
            If Not DataNula.Equals(.DataNaixement) Then DatePickerDataNaixement.SelectedDate = .DataNaixement

        End With
        tbPoblacio = Nothing

    End Sub

    Private Sub GuardarPacient()
        With Pacient
            .Nom = TextBoxNom.Text
            .Cognom1 = TextBoxCognom1.Text
            .Cognom2 = TextBoxCognom2.Text
            .Adreça = TextBoxAdreça.Text
            .CIP = TextBoxCIP.Text
            .CodiPostal = TextBoxCodiPostal.Text
            .NSS = TextBoxNSS.Text
            .NumeroDocumentIdentificador = TextBoxNumeroDocId.Text
            ' Each lookup field is overwritten only when something is selected. An empty combo or
            ' picker keeps the value that was loaded or set at construction.
            If Not IsNothing(ComboBoxPoblacio.SelectedValue) Then .IdPoblacio = ComboBoxPoblacio.SelectedValue
            If Not IsNothing(ComboBoxSexe.SelectedValue) Then .IdSexe = ComboBoxSexe.SelectedValue
            If Not IsNothing(ComboBoxTipusDocId.SelectedValue) Then .TipusDocumentIdentificador = ComboBoxTipusDocId.SelectedValue
            If Not IsNothing(DatePickerDataNaixement.SelectedDate) Then .DataNaixement = DatePickerDataNaixement.SelectedDate

            ' The window closes only on success, and IdPacientActiu is updated so the caller can
            ' see the saved patient. If saving fails, the window stays open with the user's
            ' entries intact.
            If .AddPacient Then
                MsgBox("Pacient registrat correctament al sistema", MsgBoxStyle.Information)
                IdPacientActiu = Pacient.Id
                Me.Close()
            End If
        End With

    End Sub

    Private Sub MenuItemGuardar_Click(sender As Object, e As Telerik.Windows.RadRoutedEventArgs) Handles MenuItemGuardar.Click
        GuardarPacient()
    End Sub

    ''' <summary>
    ''' Each lookup combo binds to a DataView, showing the "descripcio" column and using "id" as the
    ''' value exchanged with the Pacient fields.
    ''' </summary>
    Private Sub OmpleComboBoxProvincia()
        Dim Provincia = New TbProvincia("", "")
        With ComboBoxProvincia
            .ItemsSource = Provincia.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        Provincia = Nothing
    End Sub

    Private Sub OmpleComboBoxSexe()
        Dim Sexe = New TbSexe("", "")
        With ComboBoxSexe
            .ItemsSource = Sexe.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        Sexe = Nothing
    End Sub

    Private Sub OmpleComboBoxTipusDocId()
        Dim TipusDocId = New TbTipusDocIdentificador("", "")
        With ComboBoxTipusDocId
            .ItemsSource = TipusDocId.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        TipusDocId = Nothing
    End Sub

    Private Sub OmpleComboBoxPoblacio(SelPv As String)
        Dim Poblacio = New TbPoblacio("", "", "")
        With ComboBoxPoblacio
            .ItemsSource = Poblacio.GetList(SelPv).DefaultView 'Indiquem quina llista s'ha de filtrar
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With
        Poblacio = Nothing
    End Sub

    Private Sub ComboBoxProvincia_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBoxProvincia.SelectionChanged
        ' SelectedValue can be Nothing, for example when the selection is cleared, so the town
        ' list is rebuilt only for a real province id.
        If Not IsNothing(ComboBoxProvincia.SelectedValue) Then
            OmpleComboBoxPoblacio(ComboBoxProvincia.SelectedValue)
        End If
    End Sub

End Class
