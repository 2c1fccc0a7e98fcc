' Records a triage for the active emergency. On load it fills the box and NRU combo boxes from
' their lookup tables, shows the values of a Triatge built with the current time and active user,
' and lists that emergency's existing triages. Saving copies the selected combo and date values
' into the object and closes the window once AddTriatge succeeds.
Imports System.Windows

Public Class wTriatge

    ''' <summary>
    ''' Built as the form is created, so it takes the active emergency and user at that moment, and
    ''' its date is the time the window opened.
    ''' </summary>
    Private Triatge As New Triatge("", Generic.IdUrgenciaActiva, "", "", Date.Now(), Generic.UsuariActiu.Id)

    Private Sub wTriatge_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' The combo boxes are filled before MostrarTriatge so that setting SelectedValue can match
        ' an item by its id.
        OmpleComboBoxBox()
        OmpleComboBoxNRU()

        MostrarTriatge()

        CarregarTriatges()

    End Sub


    Private Sub OmpleComboBoxNRU()

        Dim NRU As New TbNRU("", "")

        With ComboBoxNRU()
            .ItemsSource = NRU.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With

    End Sub

    Private Sub OmpleComboBoxBox()

        Dim Boxes As New TbBox("", "")

        With ComboBoxBox()
            .ItemsSource = Boxes.GetList.DefaultView
            .DisplayMemberPath = "descripcio"
            .SelectedValuePath = "id"
        End With

    End Sub

    Private Sub MenuItemGuardar_Click(sender As Object, e As Telerik.Windows.RadRoutedEventArgs) Handles MenuItemGuardar.Click
        GuardarTriatge()
    End Sub

    Private Sub CarregarTriatges()

        With RadGridViewTriatges
            .Visibility = Windows.Visibility.Visible
            .DataContext = Triatge.GetListSegonsUrgencia(Generic.IdUrgenciaActiva).DefaultView
            .IsReadOnly = True
        End With

    End Sub

    Private Sub GuardarTriatge()

        With Triatge

            ' Only a new triage draws an id from the numerator; an existing one keeps its id.
            If .Nou Then
                .Id = Triatge.GetNumerador("TRI", "Triatge")
            End If

            ' An unselected combo leaves the object's current value as it is, so an empty choice
            ' does not overwrite it.
            If Not IsNothing(ComboBoxBox.SelectedValue) Then
                .IdBox = ComboBoxBox.SelectedValue
            End If

            If Not IsNothing(ComboBoxNRU.SelectedValue) Then
                .NRU = ComboBoxNRU.SelectedValue
            End If

            If Not IsNothing(DatePickerDataTriatge.SelectedDate) Then
                .DataHora = DatePickerDataTriatge.SelectedValue
            End If

            If .AddTriatge() Then

                MsgBox("Triatge registrat correctament al sistema", MsgBoxStyle.Information)
                Me.Close()

            End If

        End With

    End Sub

    Private Sub MostrarTriatge()

        With Triatge

            If Not .DataHora.Equals(Nothing) Then
                DatePickerDataTriatge.SelectedValue = .DataHora
            End If

            ComboBoxBox.SelectedValue = .IdBox
            ComboBoxNRU.SelectedValue = .NRU

        End With

    End Sub


End Class
