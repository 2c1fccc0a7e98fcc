''' <summary>
''' Patient record mapped to the Pacient table. Nou decides whether AddPacient inserts or updates:
''' it starts True, and GetPacient or a successful AddPacient sets it False.
''' </summary>
Public Class Pacient
    Inherits BBDD

    ''' <summary>
    ''' Key of the record: AddPacient writes it as id on INSERT and matches on it for UPDATE, and
    ''' GetUrgencies filters urgencies by it. It must hold the patient's id before either of them
    ''' runs.
    ''' </summary>
    Private _Id As String
    Private _Nom As String
    Private _Cognom1 As String
    Private _Cognom2 As String
    Private _DataNaixement As Date
    Private _IdSexe As String
    Private _IdPoblacio As String
    Private _CodiPostal As String
    Private _Adreça As String
    Private _CIP As String
    Private _NSS As String
    ''' <summary>
    ''' Held as Short: GetPacient converts the trimmed column text with CShort, and AddPacient binds
    ''' it directly, so AddWithValue sends it as a smallint parameter.
    ''' </summary>
    Private _TipusDocumentIdentificador As Short
    Private _NumeroDocumentIdentificador As String
    ''' <summary>
    ''' Set by the full constructor, or by GetPacient from GetUrgencies. It is Nothing until one of
    ''' them runs, and GetUrgencies also leaves it Nothing when its query fails.
    ''' </summary>
    Private _ListUrgencies As DataTable
    Private _Nou As Boolean

    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property

    Public Property ListUrgencies As DataTable
        Get
            Return _ListUrgencies
        End Get
        Set(value As DataTable)
            _ListUrgencies = value
        End Set
    End Property

    Public Property Nom As String
        Get
            Return _Nom
        End Get
        Set(value As String)
            _Nom = value
        End Set
    End Property

    Public Property Cognom1 As String
        Get
            Return _Cognom1
        End Get
        Set(value As String)
            _Cognom1 = value
        End Set
    End Property

    Public Property Cognom2 As String
        Get
            Return _Cognom2
        End Get
        Set(value As String)
            _Cognom2 = value
        End Set
    End Property

    Public Property DataNaixement As Date
        Get
            Return _DataNaixement
        End Get
        Set(value As Date)
            _DataNaixement = value
        End Set
    End Property

    Public Property IdSexe As String
        Get
            Return _IdSexe
        End Get
        Set(value As String)
            _IdSexe = value
        End Set
    End Property

    Public Property IdPoblacio As String
        Get
            Return _IdPoblacio
        End Get
        Set(value As String)
            _IdPoblacio = value
        End Set
    End Property

    Public Property CodiPostal As String
        Get
            Return _CodiPostal
        End Get
        Set(value As String)
            _CodiPostal = value
        End Set
    End Property

    Public Property Adreça As String
        Get
            Return _Adreça
        End Get
        Set(value As String)
            _Adreça = value
        End Set
    End Property

    Public Property CIP As String
        Get
            Return _CIP
        End Get
        Set(value As String)
            _CIP = value
        End Set
    End Property

    Public Property NSS As String
        Get
            Return _NSS
        End Get
        Set(value As String)
            _NSS = value
        End Set
    End Property

    Public Property TipusDocumentIdentificador As Short
        Get
            Return _TipusDocumentIdentificador
        End Get
        Set(value As Short)
            _TipusDocumentIdentificador = value
        End Set
    End Property

    Public Property NumeroDocumentIdentificador As String
        Get
            Return _NumeroDocumentIdentificador
        End Get
        Set(value As String)
            _NumeroDocumentIdentificador = value
        End Set
    End Property

    Public Property Nou As Boolean
        Get
            Return _Nou
        End Get
        Set(value As Boolean)
            _Nou = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every value through the properties and still sets Nou True. An object built from
    ''' values is therefore written with INSERT on its first AddPacient, even if its Id already
    ''' exists in the table.
    ''' </summary>
    Public Sub New(ByVal SelId As String, ByVal SelNom As String, ByVal SelCognom1 As String, ByVal SelCognom2 As String, _
                   ByVal SelDataNaixement As Date, ByVal SelIdSexe As String, ByVal SelIdPoblacio As String, ByVal SelCodiPostal As String, _
                   ByVal SelAdreça As String, ByVal SelCIP As String, ByVal SelNSS As String, ByVal SelTipusDocumentIdentificador As Short, _
                   ByVal SelNumeroDocumentIdentificador As String, ByVal SelDtUrgencies As DataTable)

        Id = SelId
        Nom = SelNom
        Cognom1 = SelCognom1
        Cognom2 = SelCognom2
        DataNaixement = SelDataNaixement
        IdSexe = SelIdSexe
        IdPoblacio = SelIdPoblacio
        CodiPostal = SelCodiPostal
        Adreça = SelAdreça
        CIP = SelCIP
        NSS = SelNSS
        TipusDocumentIdentificador = SelTipusDocumentIdentificador
        NumeroDocumentIdentificador = SelNumeroDocumentIdentificador
        ListUrgencies = SelDtUrgencies
        Nou = True

    End Sub

    ''' <summary>
    ''' Only Nou is set here. The strings stay Nothing, TipusDocumentIdentificador stays 0,
    ''' ListUrgencies stays Nothing and DataNaixement keeps the default Date value until GetPacient
    ''' or the properties fill them.
    ''' </summary>
    Public Sub New()
        Nou = True
    End Sub

    ''' <summary>
    ''' Loads the row with this id into the properties and sets Nou False, so the next AddPacient
    ''' updates instead of inserting. Any exception, a missing row among them, shows its message,
    ''' and the properties set before the failing step stay set.
    ''' </summary>
    Public Sub GetPacient(ByVal SelIdPacient As String)
        '***********************************
        'Obté les dades d'un pacient segons el seu id
        '***********************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        ' GetSqlConnection is called outside the Try, so an exception from it reaches the caller
        ' without a message. The connection is not opened here, because Fill opens a closed
        ' connection itself and closes it again afterwards.
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            With _commandSQL
                .CommandText = "SELECT * FROM Pacient WHERE id = @IDPACIENT"
                .Parameters.AddWithValue("@IDPACIENT", SelIdPacient)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)

            If Not IsNothing(_datatable) Then
                ' Only the first row is read, even if several rows share the id.
                With _datatable.Rows(0)
                    ' ToString turns a DBNull column into an empty string and Trim removes
                    ' padding, so NULL and blank columns both end up as empty text. For example
                    ' "ABC  " becomes "ABC".
                    Id = .Item("id").ToString.Trim
                    Nom = .Item("nom").ToString.Trim
                    Cognom1 = .Item("cognom1").ToString.Trim
                    Cognom2 = .Item("cognom2").ToString.Trim
                    DataNaixement = SQLTypeToDate(.Item("dataNaixement"))
                    IdSexe = .Item("idSexe").ToString.Trim
                    IdPoblacio = .Item("idPoblacio").ToString.Trim
                    CodiPostal = .Item("codiPostal").ToString.Trim
                    Adreça = .Item("adreça").ToString.Trim
                    CIP = .Item("CIP").ToString.Trim
                    NSS = .Item("NSS").ToString.Trim
                    ' A stored 2 comes back as the text "2" and converts to 2. A NULL column gives
                    ' empty text, CShort then throws InvalidCastException, and the Catch runs
                    ' before ListUrgencies and Nou are set.
                    TipusDocumentIdentificador = CShort(.Item("tipusDocIdentificador").ToString.Trim)
                    NumeroDocumentIdentificador = .Item("numeroDocIdentificador").ToString.Trim
                    ' Has to follow the Id assignment above, because GetUrgencies filters on the
                    ' Id property and not on SelIdPacient. It uses its own connection and returns
                    ' Nothing instead of throwing when its query fails.
                    ListUrgencies = GetUrgencies()
                    ' Set last, so it becomes False only after every column and the urgency list
                    ' were read without an exception.
                    Nou = False
                End With
            End If

        Catch ex As Exception
            ' Failures are shown to the user and not returned, so the Sub gives the caller no
            ' result to test.
            MsgBox(ex.Message)
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes this patient with INSERT when Nou is True and UPDATE by Id otherwise. The statement
    ''' runs inside one transaction, committed only after ExecuteNonQuery succeeds, and then Nou is
    ''' False, so saving again updates. True means the statement ran, even if an UPDATE matched no
    ''' row. On error the message is shown and the result is False.
    ''' </summary>
    Public Function AddPacient() As Boolean
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _transaction As SqlClient.SqlTransaction = Nothing
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            ' Opened explicitly because BeginTransaction needs an open connection, and no adapter
            ' is used here to open it.
            _connexio.Open()
            _transaction = _connexio.BeginTransaction
            With _commandSQL
                ' Nou chooses the statement. Both statements use the same thirteen parameter
                ' names, so the one parameter list built below fits either.
                If Nou Then
                    .CommandText = "INSERT INTO Pacient (id,nom,cognom1,cognom2,dataNaixement,idSexe,idPoblacio,codiPostal,adreça,CIP,tipusDocIdentificador,numeroDocIdentificador,NSS) VALUES (@ID,@NOM,@COGNOM1,@COGNOM2,@DATANAIXEMENT,@IDSEXE,@IDPOBLACIO,@CODIPOSTAL,@ADREÇA,@CIP,@TIPUSDOCID,@NUMDOCID,@NSS)"
                Else
                    ' id appears only in the WHERE clause, so an update never changes a patient's
                    ' id. Changing Id on a loaded object makes the UPDATE target the row with the
                    ' new id instead.
                    .CommandText = "UPDATE Pacient SET nom=@NOM, cognom1=@COGNOM1, cognom2=@COGNOM2,dataNaixement=@DATANAIXEMENT, idSexe=@IDSEXE, idPoblacio=@IDPOBLACIO,codiPostal=@CODIPOSTAL, adreça=@ADREÇA, CIP=@CIP,tipusDocIdentificador=@TIPUSDOCID, numeroDocIdentificador=@NUMDOCID, NSS=@NSS WHERE id = @ID"
                End If

                .Connection = _connexio
                ' Text values and the birth date go through StringToSQLNull or DateToSQLNull
                ' before binding. TipusDocumentIdentificador is the only value bound as it is.
                .Parameters.AddWithValue("@ID", StringToSQLNull(Id))
                .Parameters.AddWithValue("@NOM", StringToSQLNull(Nom))
                .Parameters.AddWithValue("@COGNOM1", StringToSQLNull(Cognom1))
                .Parameters.AddWithValue("@COGNOM2", StringToSQLNull(Cognom2))
                .Parameters.AddWithValue("@DATANAIXEMENT", DateToSQLNull(DataNaixement))
                .Parameters.AddWithValue("@IDSEXE", StringToSQLNull(IdSexe))
                .Parameters.AddWithValue("@IDPOBLACIO", StringToSQLNull(IdPoblacio))
                .Parameters.AddWithValue("@CODIPOSTAL", StringToSQLNull(CodiPostal))
                .Parameters.AddWithValue("@ADREÇA", StringToSQLNull(Adreça))
                .Parameters.AddWithValue("@CIP", StringToSQLNull(CIP))
                .Parameters.AddWithValue("@TIPUSDOCID", TipusDocumentIdentificador)
                .Parameters.AddWithValue("@NUMDOCID", StringToSQLNull(NumeroDocumentIdentificador))
                .Parameters.AddWithValue("@NSS", StringToSQLNull(NSS))
                ' The command has to be enlisted. SqlClient throws InvalidOperationException when
                ' a command runs on a connection that has a pending local transaction but the
                ' command has no Transaction set.
                .Transaction = _transaction
            End With
            ' The affected-row count is discarded, which is why an UPDATE that matched nothing
            ' still reaches Return True.
            _commandSQL.ExecuteNonQuery()
            _transaction.Commit()
            ' Changed only after Commit. If ExecuteNonQuery or Commit throws, Nou keeps its value
            ' and the next call repeats the same kind of statement.
            Nou = False

            Return True

        Catch ex As Exception
            ' _transaction is still Nothing when Open or BeginTransaction failed.
            If _transaction IsNot Nothing Then _transaction.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            ' Closing the connection also ends a transaction that was neither committed nor rolled
            ' back.
            _connexio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Prefix search on the three name columns together. Each argument gets a trailing %, so "Gar"
    ''' becomes "Gar%" and matches "Garcia", while an empty or Nothing argument becomes "%" and
    ''' matches any non-NULL value. A row with NULL in nom, cognom1 or cognom2 never matches, since
    ''' NULL LIKE '%' is not true. A % or _ inside an argument acts as a LIKE wildcard.
    ''' </summary>
    Public Function GetListSegonsNom(ByVal SelNom As String, ByVal SelCognom1 As String, ByVal SelCognom2 As String) As DataTable
        '****************************************************
        'Obté els pacients segons Nom i/o Cognoms
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            ' The result is shaped for display: columns get display aliases and the birth date is
            ' text in SQL Server style 103, dd/mm/yyyy. id is kept so a row can be loaded with
            ' GetPacient.
            Dim _sqlstring As String = "SELECT id,cognom1 as Primer_Cognom, cognom2 as Segon_Cognom,nom as Nom, CONVERT(VARCHAR(10),dataNaixement,103) as Data_de_Naixement,CIP,NSS FROM Pacient"
            _sqlstring &= " WHERE nom LIKE @NOM and cognom1 LIKE @COGNOM1 and cognom2 LIKE @COGNOM2"
            ' Sorting uses the datetime column dataNaixement, not the Data_de_Naixement text, so
            ' equal names order by birth date and not by the dd/mm/yyyy string.
            _sqlstring &= " ORDER BY cognom1,cognom2,nom,dataNaixement"

            With _commandSQL
                .CommandText = _sqlstring
                .Parameters.AddWithValue("@NOM", SelNom & "%")
                .Parameters.AddWithValue("@COGNOM1", SelCognom1 & "%")
                .Parameters.AddWithValue("@COGNOM2", SelCognom2 & "%")
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            Return _datatable

        Catch ex As Exception
            ' Errors are swallowed without a message. Callers must test for Nothing, which differs
            ' from the empty table returned when nothing matches.
            Return Nothing
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try
    End Function


    Public Function GetListSegonsCIP(ByVal SelCIP As String) As DataTable
        '****************************************************
        'Obté els pacients segons CIP
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            Dim _sqlstring As String = "SELECT id,cognom1 as Primer_Cognom, cognom2 as Segon_Cognom,nom as Nom, CONVERT(VARCHAR(10),dataNaixement,103) as Data_de_Naixement,CIP,NSS FROM Pacient"
            _sqlstring &= " WHERE CIP = @CIP"
            _sqlstring &= " ORDER BY cognom1,cognom2,nom,dataNaixement"

            With _commandSQL
                .CommandText = _sqlstring
                .Parameters.AddWithValue("@CIP", SelCIP)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            Return _datatable

        Catch ex As Exception
            Return Nothing
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exact-match counterpart of GetListSegonsCIP on the NSS column. It has the same columns, the
    ''' same order and the same Nothing result when the query throws.
    ''' </summary>
    Public Function GetListSegonsNSS(ByVal SelNSS As String) As DataTable
        '****************************************************
        'Obté els pacients segons NSS
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            Dim _sqlstring As String = "SELECT id,cognom1 as Primer_Cognom, cognom2 as Segon_Cognom,nom as Nom, CONVERT(VARCHAR(10),dataNaixement,103) as Data_de_Naixement,CIP,NSS FROM Pacient"
            _sqlstring &= " WHERE NSS = @NSS"
            _sqlstring &= " ORDER BY cognom1,cognom2,nom,dataNaixement"

            With _commandSQL
                .CommandText = _sqlstring
                .Parameters.AddWithValue("@NSS", SelNSS)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            Return _datatable

        Catch ex As Exception
            Return Nothing
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes no parameter and reads the Id property, so the object must already carry the patient's
    ''' id. GetPacient calls it right after setting Id.
    ''' </summary>
    Private Function GetUrgencies() As DataTable
        '****************************************************
        'Obté les urgències finalitzades d'un pacient.
        '
        'ORDER: Data Inici
        'Les dates d'inici i final venen donades com a data i hora
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            ' Each time is built from style 103, dd/mm/yyyy, plus style 108 cut to five characters
            ' by VARCHAR(5). The result reads dd/mm/yyyy hh:mi, with the seconds dropped.
            Dim _sqlstring As String = "SELECT id,CONVERT(VARCHAR(10),dataHoraInici,103) + ' ' + CONVERT(VARCHAR(5),dataHoraInici,108) as Inici,orientacioDiagnostica as Orientacio_Diagnostica,CONVERT(VARCHAR(10),dataHoraFi,103) + ' ' + CONVERT(VARCHAR(5),dataHoraFi,108) as Fi FROM Urgencia"
            _sqlstring &= " WHERE idPacient = @IDPACIENT and dataHoraFi is not null"
            ' Orders by the datetime column, not the Inici text, so the list is chronological.
            _sqlstring &= " ORDER BY dataHoraInici"

            With _commandSQL
                .CommandText = _sqlstring
                .Parameters.AddWithValue("@IDPACIENT", Id)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            Return _datatable

        Catch ex As Exception
            ' This Nothing becomes ListUrgencies in GetPacient, and no message is shown.
            Return Nothing
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try
    End Function


End Class
