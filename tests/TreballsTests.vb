''' <summary>
''' One test per job of the program, run as its window runs it.
''' </summary>
<Collection("Servidor")>
Public Class TreballsTests

    <Fact>
    Public Sub EntrarAmbCodiIContrasenya()
        ' The user from the script has group 3, and a wrong password makes ComprovaUsuari return
        ' Nothing.
        Dim usuari = New Usuari().ComprovaUsuari("admin", "admin")
        Assert.Equal("Administrador", usuari.Nom)
        Assert.Equal(3S, usuari.GrupProfessional)
        Assert.Null(New Usuari().ComprovaUsuari("admin", "dolenta"))
    End Sub

    <Fact>
    Public Sub CensLlistaLesUrgenciesObertes()
        ' The birth date is thirty years and one day before today, so the birthday has passed and
        ' the census must give age 30.
        Dim p = NouPacient("Marta", "Puig", "Soler", Date.Today.AddYears(-30).AddDays(-1))
        Dim u = NovaUrgencia(Date.Now.AddMinutes(-30))
        ' Two triages are done on the same visit; the census must show the later one (NRU 2, box
        ' B2) and not the first.
        NouTriatge("B1", "4", Date.Now.AddMinutes(-20))
        NouTriatge("B2", "2", Date.Now.AddMinutes(-10))
        ' NovaUrgencia makes this visit the active one, so NouInforme closes this visit and not u,
        ' which stays open in the census.
        Dim tancada = NovaUrgencia(Date.Now.AddHours(-5))
        NouInforme("", Date.Now)

        Dim cens = LlistaCens()
        ' MainWindow hides columns 0 and 1 and reads the ids from them.
        Assert.Equal({"idUrgencia", "IdPacient", "NRU", "Pacient", "Edat", "Sexe", "Box", "Motiu", "Temps_Espera"},
                     cens.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The census ids are strings, so the filter quotes them, and Single checks that the visit
        ' appears exactly once.
        Dim fila = cens.Select("idUrgencia = '" & u.Id & "'").Single()
        Assert.Equal({u.Id, p.Id, "2", "Marta Puig Soler", "30", "Dona", "Box 2", "Dolor toràcic"}, fila.ItemArray.Take(8).Select(Function(v) v.ToString()))
        ' The visit started 30 minutes ago; the range 29 to 31 allows for rounding and for the
        ' time the test takes.
        Assert.InRange(CInt(fila("Temps_Espera")), 29, 31)
        Assert.DoesNotContain(tancada.Id, Columna(cens, "idUrgencia"))
    End Sub

    <Fact>
    Public Sub TriarUrgenciaMostraPacientIHistoria()
        Dim p = NouPacient("Joan", "Vila", "Roca", New Date(1950, 3, 5))
        ' The first visit created starts in January 2026 and the second in December 2025, so the
        ' ordering checks below depend on the start time, not on the order in which the visits
        ' were created.
        Dim primera = NovaUrgencia(New Date(2026, 1, 10, 8, 5, 0))
        NouInforme("Primera", New Date(2026, 1, 10, 14, 37, 0))
        Dim segona = NovaUrgencia(New Date(2025, 12, 3, 9, 0, 0))
        NouInforme("Segona", New Date(2025, 12, 3, 11, 15, 0))
        ' This visit has no report and must not appear in ListUrgencies, which holds only the two
        ' closed visits.
        Dim oberta = NovaUrgencia(Date.Now)

        ' MainWindow: the census row's ids, then the patient with its town and sex.
        Dim fila = LlistaCens().Select("idUrgencia = '" & oberta.Id & "'").Single()
        Dim pacient As New Pacient
        ' Column 1 of the census row is IdPacient, which MainWindow reads even though the column
        ' is hidden.
        pacient.GetPacient(fila(1).ToString)
        Dim poblacio As New TbPoblacio("", "", "")
        poblacio.GetPoblacio(pacient.IdPoblacio)
        Dim sexe As New TbSexe("", "")
        sexe.GetSexe(pacient.IdSexe)
        Assert.Equal("Joan Vila Roca", pacient.Nom & " " & pacient.Cognom1 & " " & pacient.Cognom2)
        ' NouPacient sets town 17079 and sex D, which must resolve to Girona and Dona.
        Assert.Equal(("Girona", "Dona"), (poblacio.Descripcio, sexe.Descripcio))
        ' ListUrgencies lists the visits by start time, oldest first: the December visit comes
        ' before the January one, with dates formatted as dd/MM/yyyy HH:mm.
        Assert.Equal({segona.Id, primera.Id}, Columna(pacient.ListUrgencies, "id"))
        Assert.Equal({"03/12/2025 09:00", "10/01/2026 08:05"}, Columna(pacient.ListUrgencies, "Inici"))
        Assert.Equal({"03/12/2025 11:15", "10/01/2026 14:37"}, Columna(pacient.ListUrgencies, "Fi"))
    End Sub

    <Fact>
    Public Sub NouPacientDesaTotsElsCamps()
        Dim numerador As New Pacient
        ' Two calls in a row must give different ids, so each call moves the counter on.
        Assert.NotEqual(numerador.GetNumerador("PAC", "Pacient"), numerador.GetNumerador("PAC", "Pacient"))
        Dim p = NouPacient("Anna", "Serra", "Mas", New Date(1988, 7, 21))

        Dim llegit As New Pacient
        llegit.GetPacient(p.Id)
        Assert.False(llegit.Nou)
        Assert.Equal((p.Id, "Anna", "Serra", "Mas", New Date(1988, 7, 21), "D", "17079", "17001"),
                     (llegit.Id, llegit.Nom, llegit.Cognom1, llegit.Cognom2, llegit.DataNaixement, llegit.IdSexe, llegit.IdPoblacio, llegit.CodiPostal))
        Assert.Equal(("Carrer Major, 1", p.CIP, p.NSS, 1S, p.NumeroDocumentIdentificador),
                     (llegit.Adreça, llegit.CIP, llegit.NSS, llegit.TipusDocumentIdentificador, llegit.NumeroDocumentIdentificador))
    End Sub

    <Fact>
    Public Sub EditarPacientActualitzaSenseAfegir()
        Dim p = NouPacient("Pere", "Costa", "Prat", New Date(1970, 1, 1))
        ' wPacient with the active patient.
        Dim edicio As New Pacient("", "", "", "", CDate(SqlDateTime.Null), "", "", "", "", "", "", Nothing, "", Nothing)
        edicio.GetPacient(p.Id)
        edicio.Adreça = "Plaça Nova, 3"
        ' The object was loaded, so AddPacient saves it as an update; the name search returning a
        ' single row shows that no second patient was added.
        Assert.True(edicio.AddPacient())

        Dim llegit As New Pacient
        llegit.GetPacient(p.Id)
        Assert.Equal("Plaça Nova, 3", llegit.Adreça)
        Assert.Single(New Pacient().GetListSegonsNom("Pere", "Costa", "Prat").Rows)
    End Sub

    <Fact>
    Public Sub CercarPacients()
        Dim garriga = NouPacient("Rosa", "Garriga", "Font", New Date(1960, 2, 2))
        Dim garcia = NouPacient("Rosa", "Garcia", "Font", New Date(1961, 2, 2))
        NouPacient("Rosa", "Ferrer", "Font", New Date(1962, 2, 2))
        Dim cerca As New Pacient

        ' An empty second surname does not filter, and "Gar" matches the start of the first
        ' surname, so Ferrer is left out. The results are sorted by surname, which puts Garcia
        ' before Garriga.
        Dim perNom = cerca.GetListSegonsNom("Rosa", "Gar", "")
        Assert.Equal({garcia.Id, garriga.Id}, Columna(perNom, "id"))
        ' The birth date column is a dd/MM/yyyy string, not a date.
        Assert.Equal("02/02/1961", perNom.Rows(0)("Data_de_Naixement").ToString)
        Assert.Equal({garcia.Id}, Columna(cerca.GetListSegonsCIP(garcia.CIP), "id"))
        Assert.Equal({garriga.Id}, Columna(cerca.GetListSegonsNSS(garriga.NSS), "id"))
        ' A CIP that matches nothing gives an empty table, not Nothing.
        Assert.Empty(cerca.GetListSegonsCIP("CAP").Rows)
    End Sub

    <Fact>
    Public Sub NovaUrgenciaSurtAlCens()
        NouPacient("Laia", "Mir", "Bosch", New Date(2000, 5, 5))
        Dim u = NovaUrgencia(Date.Now)
        Assert.Contains(u.Id, Columna(LlistaCens(), "idUrgencia"))
    End Sub

    <Fact>
    Public Sub EditarUrgencia()
        NouPacient("Oriol", "Pla", "Sala", New Date(1990, 9, 9))
        Dim u = NovaUrgencia(Date.Now)
        Dim edicio As New Urgencia("", "", Date.Now, "", "", SqlDateTime.Null, "", "")
        edicio.GetUrgencia(u.Id)
        edicio.OrientacioDiagnostica = "Cefalea"
        Assert.True(edicio.AddUrgencia())

        Dim llegida As New Urgencia
        llegida.GetUrgencia(u.Id)
        ' Only the diagnosis was changed: the origin and patient loaded by GetUrgencia are saved
        ' back unchanged.
        Assert.Equal(("Cefalea", "AMB", Generic.IdPacientActiu), (llegida.OrientacioDiagnostica, llegida.IdProcedencia, llegida.IdPacient))
        ' The object that inserted the visit saves it again as an update.
        u.IdProcedencia = "CAP"
        Assert.True(u.AddUrgencia())
        llegida.GetUrgencia(u.Id)
        Assert.Equal("CAP", llegida.IdProcedencia)
        ' An id with no row makes GetUrgencia reach its message box, which throws here.
        Assert.Throws(Of PlatformNotSupportedException)(Sub() llegida.GetUrgencia("CAP"))
    End Sub

    <Fact>
    Public Sub Triatge()
        NouPacient("Nil", "Roig", "Camps", New Date(1999, 1, 1))
        NovaUrgencia(Date.Now)
        Dim primer = NouTriatge("B1", "3", New Date(2026, 2, 1, 10, 0, 0))
        NouTriatge("CR", "1", New Date(2026, 2, 1, 10, 30, 0))

        Dim llista = New Triatge().GetListSegonsUrgencia(Generic.IdUrgenciaActiva)
        Assert.Equal({"Data", "Box", "NRU", "Infermera"}, llista.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The list is newest first, so the 10:30 triage comes first; the box shows its
        ' description, and the nurse shows the user's full name, trailing space included.
        Assert.Equal({"01/02/2026 10:30", "Crítics", "1", "Administrador FensaDex "}, llista.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("Box 1", llista.Rows(1)("Box").ToString)

        Dim llegit As New Triatge
        llegit.GetTriatge(primer.Id)
        Assert.Equal((primer.Id, Generic.IdUrgenciaActiva, "B1", "3", New Date(2026, 2, 1, 10, 0, 0), "admin", False),
                     (llegit.Id, llegit.IdUrgencia, llegit.IdBox, llegit.NRU, llegit.DataHora, llegit.IdInfermera, llegit.Nou))
        primer.IdBox = "B3"
        ' The object that inserted the triage saves it again as an update of the same row.
        Assert.True(primer.AddTriatge())
        llegit.GetTriatge(primer.Id)
        Assert.Equal("B3", llegit.IdBox)
        Assert.Throws(Of PlatformNotSupportedException)(Sub() llegit.GetTriatge("CAP"))
    End Sub

    <Fact>
    Public Sub ConstantsLlistaIGrafica()
        NouPacient("Berta", "Font", "Vidal", New Date(1985, 4, 4))
        NovaUrgencia(Date.Now)
        NovaConstant(New Date(2026, 3, 1, 9, 0, 0), 120, 0)
        NovaConstant(New Date(2026, 3, 1, 11, 5, 0), 135, 88)

        Dim llista = New Constants().GetListSegonsUrgencia(Generic.IdUrgenciaActiva)
        Assert.Equal({"Data", "Tsist", "Tdiast", "TA", "TR", "FC", "FR", "Infermera"}, llista.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The newest reading comes first, and every reading is shown as the list formats it.
        Assert.Equal({"01/03/2026 11:05", "135", "80", "36", "37", "88", "16", "Administrador FensaDex "}, llista.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        ' A blank reading is stored as NULL, and the chart leaves it out.
        Assert.True(IsDBNull(llista.Rows(1)("FC")))
        ' The blank heart rate of the older reading is NULL, while its other values, such as the
        ' systolic pressure of 120, are kept.
        Assert.Equal(120.0, CDbl(llista.Rows(1)("Tsist")))
        Assert.Throws(Of PlatformNotSupportedException)(Sub() Call New Constants().GetConstant("CAP"))
    End Sub

    <Fact>
    Public Sub InformeTancaLaUrgencia()
        Dim p = NouPacient("Carme", "Soler", "Pons", New Date(1940, 8, 8))
        Dim u = NovaUrgencia(Date.Now.AddHours(-2))
        ' This visit has no report yet, so GetInforme finds nothing and the object stays new.
        Dim nou As New Informe(u.Id, "", "", "", "", "", "", "", "", "", "", Generic.UsuariActiu.Id, CDate(SqlDateTime.Null), "")
        nou.GetInforme(u.Id)
        Assert.True(nou.Nou)

        Dim fi = New Date(2026, 12, 1, 12, 0, 0)
        ' NouInforme writes the end time for the active visit u, which takes it out of the census
        ' and adds it to the patient's closed visits.
        NouInforme("HTA", fi)
        Assert.DoesNotContain(u.Id, Columna(LlistaCens(), "idUrgencia"))
        Dim pacient As New Pacient
        pacient.GetPacient(p.Id)
        Assert.Equal({u.Id}, Columna(pacient.ListUrgencies, "id"))

        Dim edicio As New Informe(u.Id, "", "", "", "", "", "", "", "", "", "", Generic.UsuariActiu.Id, CDate(SqlDateTime.Null), "")
        edicio.GetInforme(u.Id)
        Assert.Equal(("HTA", "Penicil·lina", fi, "DOM", False), (edicio.Antecedents, edicio.Alergies, edicio.DataHoraFi, edicio.IdDestiAlta, edicio.Nou))
        edicio.Antecedents = "HTA, DM2"
        ' The loaded report saves as an update, so the text read back is the edited one.
        Assert.True(edicio.AddInforme())
        Dim llegit As New Informe
        llegit.GetInforme(u.Id)
        Assert.Equal("HTA, DM2", llegit.Antecedents)
        Assert.Throws(Of PlatformNotSupportedException)(Sub() llegit.GetInforme("CAP"))

        ' A fresh object takes the visit's id from the load and closes that visit.
        Dim altra = NovaUrgencia(Date.Now)
        Dim fresc As New Informe
        ' Created with no visit id, the object takes it from GetInforme, so saving with an end
        ' time closes visit altra.
        fresc.GetInforme(altra.Id)
        fresc.DataHoraFi = fi
        Assert.True(fresc.AddInforme())
        Assert.DoesNotContain(altra.Id, Columna(LlistaCens(), "idUrgencia"))
    End Sub

    <Fact>
    Public Sub ComptesDUsuari()
        Dim nou As New Usuari("inf01", "Núria", "Valls", "Riba", 1, "secret")
        Assert.True(nou.AddUsuari())
        Dim llegit As New Usuari
        llegit.GetUsuari("inf01")
        Assert.Equal(("Núria", "Valls", "Riba", 1S, False), (llegit.Nom, llegit.Cognom1, llegit.Cognom2, llegit.GrupProfessional, llegit.Nou))
        ' The table keeps a hash of the password, not the password.
        Assert.NotEqual("secret", llegit.Contrasenya)
        llegit.GrupProfessional = 2
        ' The loaded user saves as an update; logging in with the same password afterwards shows
        ' that the update keeps the stored hash usable and that the new group is saved.
        Assert.True(llegit.AddUsuari())
        Assert.Equal(2S, New Usuari().ComprovaUsuari("inf01", "secret").GrupProfessional)
        Assert.Throws(Of PlatformNotSupportedException)(Sub() llegit.GetUsuari("cap"))
    End Sub

    <Fact>
    Public Sub TaulesAuxiliars()
        ' Each lookup table is read as its window reads it; towns are filtered by province 17.
        Dim llistes As New Dictionary(Of String, DataTable) From {
            {"TbBox", New TbBox("", "").GetList()}, {"TbNRU", New TbNRU("", "").GetList()},
            {"TbDestiAlta", New TbDestiAlta("", "").GetList()}, {"TbEntitatPagadora", New TbEntitatPagadora("", "").GetList()},
            {"TbProcedencia", New TbProcedencia("", "").GetList()}, {"TbSexe", New TbSexe("", "").GetList()},
            {"TbProvincia", New TbProvincia("", "").GetList()}, {"TbTipusDocIdentificador", New TbTipusDocIdentificador("", "").GetList()},
            {"TbPoblacio", New TbPoblacio("", "", "").GetList("17")}}
        For Each llista In llistes
            Dim descripcions = Columna(llista.Value, "descripcio")
            Assert.True(descripcions.Length > 1, llista.Key)
            ' Each list must have more than one row and be sorted by description in ordinal order.
            Assert.Equal(descripcions.OrderBy(Function(d) d, StringComparer.Ordinal), descripcions)
        Next
        ' Province 17 gives exactly these two towns, in this order.
        Assert.Equal({"Figueres", "Girona"}, Columna(llistes("TbPoblacio"), "descripcio"))

        Dim box As New TbBox("", "")
        box.GetBox("B2")
        Dim nru As New TbNRU("", "")
        nru.GetNRU("5")
        Dim desti As New TbDestiAlta("", "")
        desti.GetDesti("ING")
        Dim entitat As New TbEntitatPagadora("", "")
        entitat.GetEntitatPagadora("MUT")
        Dim procedencia As New TbProcedencia("", "")
        procedencia.GetProcedencia("CAP")
        Dim sexe As New TbSexe("", "")
        sexe.GetSexe("H")
        Dim poblacio As New TbPoblacio("", "", "")
        poblacio.GetPoblacio("25203")
        ' Each lookup loads by its code, which fills both the code and the description; a town
        ' also fills its province.
        Assert.Equal({"B2 Box 2", "5 5 - No urgent", "ING Ingrés", "MUT Mútua privada", "CAP Derivat del CAP", "H Home", "25203 Tàrrega 25"},
                     {box.Id & " " & box.Descripcio, nru.Id & " " & nru.Descripcio, desti.Id & " " & desti.Descripcio, entitat.Id & " " & entitat.Descripcio,
                      procedencia.Id & " " & procedencia.Descripcio, sexe.Id & " " & sexe.Descripcio, poblacio.Id & " " & poblacio.Descripcio & " " & poblacio.IdProvincia})
        ' An unknown sex code does not throw: the object keeps the values of the previous load, H
        ' and Home.
        sexe.GetSexe("X")
        Assert.Equal(("H", "Home"), (sexe.Id, sexe.Descripcio))
    End Sub

End Class
