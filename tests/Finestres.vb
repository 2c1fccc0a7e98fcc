''' <summary>
''' Builds and saves the data objects the way the windows do, with the active patient, visit and
''' user of Generic.
''' </summary>
Module Finestres

    ''' <summary>
    ''' wPacient with no active patient: a new number, the fields, AddPacient.
    ''' </summary>
    Function NouPacient(ByVal SelNom As String, ByVal SelCognom1 As String, ByVal SelCognom2 As String, ByVal SelNaixement As Date) As Pacient
        Dim p As New Pacient("", "", "", "", CDate(SqlDateTime.Null), "", "", "", "", "", "", Nothing, "", Nothing)
        p.Id = p.GetNumerador("PAC", "Pacient")
        p.Nom = SelNom
        p.Cognom1 = SelCognom1
        p.Cognom2 = SelCognom2
        p.DataNaixement = SelNaixement
        p.IdSexe = "D"
        p.IdPoblacio = "17079"
        p.CodiPostal = "17001"
        p.Adreça = "Carrer Major, 1"
        p.CIP = "CIP" & p.Id
        p.NSS = "NSS" & p.Id
        p.TipusDocumentIdentificador = 1
        p.NumeroDocumentIdentificador = "4000" & p.Id
        Assert.True(p.AddPacient())
        Generic.IdPacientActiu = p.Id
        Return p
    End Function

    ''' <summary>
    ''' wUrgencia with no active visit, for the active patient.
    ''' </summary>
    Function NovaUrgencia(ByVal SelInici As Date) As Urgencia
        Dim u As New Urgencia("", "", Date.Now, "", "", SqlDateTime.Null, "", "")
        u.Id = u.GetNumerador("URG", "Urgencia")
        u.IdPacient = Generic.IdPacientActiu
        u.OrientacioDiagnostica = "Dolor toràcic"
        u.IdProcedencia = "AMB"
        u.IdEntitatPagadora = "CS"
        u.DataHoraInici = SelInici
        Assert.True(u.AddUrgencia())
        Generic.IdUrgenciaActiva = u.Id
        Return u
    End Function

    ''' <summary>
    ''' wTriatge for the active visit and user.
    ''' </summary>
    Function NouTriatge(ByVal SelBox As String, ByVal SelNRU As String, ByVal SelData As Date) As Triatge
        Dim t As New Triatge("", Generic.IdUrgenciaActiva, "", "", Date.Now(), Generic.UsuariActiu.Id)
        t.Id = t.GetNumerador("TRI", "Triatge")
        t.IdBox = SelBox
        t.NRU = SelNRU
        t.DataHora = SelData
        Assert.True(t.AddTriatge())
        Return t
    End Function

    ''' <summary>
    ''' wConstants for the active visit and user; 0 is a blank reading.
    ''' </summary>
    Function NovaConstant(ByVal SelData As Date, ByVal SelTsist As Short, ByVal SelFC As Short) As Constants
        Dim c As New Constants("", Date.Now, 0, 0, 0, 0, 0, 0, Generic.UsuariActiu.Id, Generic.IdUrgenciaActiva)
        c.Id = c.GetNumerador("CT", "Constants")
        c.TensioArterialSistolica = SelTsist
        c.TensioArterialDiastolica = 80
        c.TemperaturaAxilar = 36
        c.TemperaturaRectal = 37
        c.FrequenciaCardiaca = SelFC
        c.FrequenciaVentricular = 16
        c.DataHora = SelData
        Assert.True(c.AddConstant())
        Return c
    End Function

    ''' <summary>
    ''' wInforme for the active visit and user, closed at SelFi.
    ''' </summary>
    Function NouInforme(ByVal SelAntecedents As String, ByVal SelFi As Date) As Informe
        Dim i As New Informe(Generic.IdUrgenciaActiva, "", "", "", "", "", "", "", "", "", "", Generic.UsuariActiu.Id, CDate(SqlDateTime.Null), "")
        i.GetInforme(Generic.IdUrgenciaActiva)
        i.Antecedents = SelAntecedents
        i.Alergies = "Penicil·lina"
        i.IdDestiAlta = "DOM"
        i.DataHoraFi = SelFi
        Assert.True(i.AddInforme())
        Return i
    End Function

    Function Columna(ByVal SelTaula As DataTable, ByVal SelNom As String) As String()
        Return SelTaula.Rows.Cast(Of DataRow).Select(Function(f) f(SelNom).ToString()).ToArray()
    End Function

    Function LlistaCens() As DataTable
        Return New Urgencia().GetCens()
    End Function

End Module
