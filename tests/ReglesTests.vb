''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
<Collection("Servidor")>
Public Class ReglesTests

    <Fact>
    Public Sub DataBuidaEsDesaNullITornaComLaMarcaDeLesFinestres()
        ' The birth date is given as the marker date that the windows use for an empty date; the
        ' CIP search below shows that it is stored as a database NULL.
        Dim p = NouPacient("Sense", "Data", "Naixement", CDate(SqlDateTime.Null))
        Assert.True(IsDBNull(New Pacient().GetListSegonsCIP(p.CIP).Rows(0)("Data_de_Naixement")))
        Dim llegit As New Pacient
        llegit.GetPacient(p.Id)
        ' wPacient leaves the picker empty for this marker.
        Assert.Equal(CDate(SqlDateTime.Null), llegit.DataNaixement)
    End Sub

    <Fact>
    Public Sub UsuariDeRecepcioPotEntrar()
        ' A user in group 0 must still get a Usuari object back from ComprovaUsuari, not Nothing.
        Assert.True(New Usuari("rec01", "Pau", "Ros", "Gil", 0, "clau").AddUsuari())
        Dim usuari = New Usuari().ComprovaUsuari("rec01", "clau")
        Assert.NotNull(usuari)
        Assert.Equal(0S, usuari.GrupProfessional)
    End Sub

    <Fact>
    Public Sub ConstantAmbLecturaBuidaEsCarregaSencera()
        NouPacient("Aleix", "Pons", "Gras", New Date(1980, 6, 6))
        NovaUrgencia(Date.Now)
        ' A systolic reading of 0 is the blank case; when loaded back, it comes out as 0 again,
        ' the nurse is the fixture's admin user, and Nou is False after the load.
        Dim c = NovaConstant(New Date(2026, 4, 1, 8, 0, 0), 0, 70)
        Dim llegida As New Constants
        llegida.GetConstant(c.Id)
        Assert.Equal((0S, 70S, "admin", Generic.IdUrgenciaActiva, False),
                     (llegida.TensioArterialSistolica, llegida.FrequenciaCardiaca, llegida.IdInfermera, llegida.IdUrgencia, llegida.Nou))
    End Sub

    <Fact>
    Public Sub NumeradorDUnaTaulaSenseComptadorEsBuit()
        ' A table with no counter gives an empty id rather than an error.
        Assert.Equal("", New Pacient().GetNumerador("XX", "Desconeguda"))
    End Sub

    <Fact>
    Public Sub InformeAmbTextosLlargs()
        NouPacient("Gina", "Coll", "Prats", New Date(1955, 5, 5))
        NovaUrgencia(Date.Now)
        ' The 5002-character text must come back whole, so the column must not cut long texts.
        Dim text = New String("x"c, 5000) & "fi"
        NouInforme(text, Date.Now)
        Dim llegit As New Informe
        llegit.GetInforme(Generic.IdUrgenciaActiva)
        Assert.Equal(text, llegit.Antecedents)
    End Sub

    <Fact>
    Public Sub DesarPacientAmbIdExistentDesfaIAvisa()
        Dim p = NouPacient("Eva", "Rius", "Mas", New Date(1975, 1, 1))
        ' This object reuses an Id that is already saved, so AddPacient fails on the insert, rolls
        ' back, and then shows its message box, which throws in the test process.
        Dim copia As New Pacient(p.Id, "Altra", "Rius", "Mas", CDate(SqlDateTime.Null), "D", "", "", "", "", "", 1, "", Nothing)
        ' The message box needs Windows Forms: here it raises after the rollback.
        Assert.Throws(Of PlatformNotSupportedException)(Function() copia.AddPacient())
        ' After the rollback, the first patient is unchanged and still has one row, and the next
        ' NouPacient (which asserts that AddPacient returns True) shows that the connection can
        ' still be used.
        Dim llegit As New Pacient
        llegit.GetPacient(p.Id)
        Assert.Equal("Eva", llegit.Nom)
        Assert.Single(New Pacient().GetListSegonsCIP(p.CIP).Rows)
        NouPacient("Desprès", "De", "Error", New Date(1975, 1, 1))

        ' With no server there is no transaction to roll back: the message box is still reached.
        Dim servidor = FensaDex.My.MySettings.Default.DataSource
        ' Port 1 has no server, so the insert fails at connecting. The Finally block restores the
        ' setting, so the other tests in the shared Servidor collection can still reach the
        ' database.
        FensaDex.My.MySettings.Default("DataSource") = "localhost,1"
        Try
            Assert.Throws(Of PlatformNotSupportedException)(Function() copia.AddPacient())
        Finally
            FensaDex.My.MySettings.Default("DataSource") = servidor
        End Try
    End Sub

    <Fact>
    Public Sub CercaQueFallaTornaNothing()
        ' A CIP search that fails returns Nothing, unlike a search that finds no rows, which
        ' returns an empty table.
        Assert.Null(New Pacient().GetListSegonsCIP(Nothing))
    End Sub

End Class
