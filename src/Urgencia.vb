''' <summary>
''' Holds one emergency case: patient, start and end times, diagnostic note, origin, paying entity
''' and discharge destination. GetUrgencia loads a case by id, AddUrgencia inserts or updates it
''' according to Nou, and GetCens returns a census table of every case whose end time is still NULL,
''' with patient and derived columns. Nou is the shared state: constructors set it True and a load
''' or committed save sets it False, so one object can be loaded, edited and saved repeatedly.
''' </summary>
Public Class Urgencia
    Inherits BBDD

    Private _Id As String
    ''' <summary>
    ''' Overridable, so a derived class can replace it; all code here reads and writes it through
    ''' the property, never through _Id.
    ''' </summary>
    Public Overridable Property Id As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Private _OrientacioDiagnostica As String
    Public Property OrientacioDiagnostica As String
        Get
            Return _OrientacioDiagnostica
        End Get
        Set(ByVal value As String)
            _OrientacioDiagnostica = value
        End Set
    End Property

    Private _DataHoraFi As Date
    Public Property DataHoraFi As Date
        Get
            Return _DataHoraFi
        End Get
        Set(ByVal value As Date)
            _DataHoraFi = value
        End Set
    End Property

    Private _DataHoraInici As Date
    Public Property DataHoraInici As Date
        Get
            Return _DataHoraInici
        End Get
        Set(ByVal value As Date)
            _DataHoraInici = value
        End Set
    End Property

    Private _IdEntitatPagadora As String
    Public Property IdEntitatPagadora As String
        Get
            Return _IdEntitatPagadora
        End Get
        Set(ByVal value As String)
            _IdEntitatPagadora = value
        End Set
    End Property

    Private _IdProcedencia As String
    Public Property IdProcedencia As String
        Get
            Return _IdProcedencia
        End Get
        Set(ByVal value As String)
            _IdProcedencia = value
        End Set
    End Property

    Private _IdDestiAlta As String
    Public Property IdDestiAlta As String
        Get
            Return _IdDestiAlta
        End Get
        Set(ByVal value As String)
            _IdDestiAlta = value
        End Set
    End Property

    Private _IdPacient As String
    Public Property IdPacient As String
        Get
            Return _IdPacient
        End Get
        Set(ByVal value As String)
            _IdPacient = value
        End Set
    End Property

    Private _Nou As Boolean
    ''' <summary>
    ''' Both constructors set this to True. GetUrgencia sets it to False after reading a row, and
    ''' AddUrgencia after a save.
    ''' </summary>
    Public Overridable Property Nou As Boolean
        Get
            Return _Nou
        End Get
        Set(ByVal value As Boolean)
            _Nou = value
        End Set
    End Property


    ''' <summary>
    ''' Arguments are positional in this order, which differs from the INSERT column list:
    ''' IdEntitatPagadora comes before IdProcedencia here but after it in the SQL.
    ''' </summary>
    Public Sub New(ByVal SelId As String _
                    , ByVal SelOrientacioDiagnostica As String _
                    , ByVal SelDataHoraInici As Date _
                    , ByVal SelIdEntitatPagadora As String _
                    , ByVal SelIdProcedencia As String _
                    , ByVal SelDataHoraFi As Date _
                    , ByVal SelIdDestiAlta As String _
                    , ByVal SelIdPacient As String)
        Me.Id = SelId
        Me.OrientacioDiagnostica = SelOrientacioDiagnostica
        Me.DataHoraInici = SelDataHoraInici
        Me.IdProcedencia = SelIdProcedencia
        Me.IdEntitatPagadora = SelIdEntitatPagadora
        Me.DataHoraFi = SelDataHoraFi
        Me.IdDestiAlta = SelIdDestiAlta
        Me.IdPacient = SelIdPacient
        Me.Nou = True
    End Sub

    ''' <summary>
    ''' Leaves all other fields at their defaults, so strings are Nothing and both dates hold the
    ''' default Date value until set.
    ''' </summary>
    Public Sub New()
        Me.Nou = True
    End Sub

    ''' <summary>
    ''' This method does not check the row count. With no matching row, Rows(0) raises an error
    ''' whose message is shown, and the properties and Nou keep their earlier values.
    ''' </summary>
    Sub GetUrgencia(ByVal SelIdUrgencia As String)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            cmd.CommandText = "SELECT * " & _
                                "FROM Urgencia " & _
                                "WHERE id = @IDURGENCIA"
            cmd.Parameters.AddWithValue("@IDURGENCIA", SelIdUrgencia)

            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            If Not IsNothing(dt) Then
                With dt.Rows(0)
                    Me.Id = .Item("id").ToString.Trim
                    Me.OrientacioDiagnostica = .Item("orientacioDiagnostica").ToString.Trim
                    ' Whatever SQLTypeToDate returns for a NULL column is what an open case
                    ' carries in DataHoraFi.
                    Me.DataHoraFi = SQLTypeToDate(.Item("dataHoraFi"))
                    Me.DataHoraInici = SQLTypeToDate(.Item("dataHoraInici"))
                    Me.IdEntitatPagadora = .Item("idEntitatPagadora").ToString.Trim
                    Me.IdProcedencia = .Item("idProcedencia").ToString.Trim
                    Me.IdDestiAlta = .Item("idDestiAlta").ToString.Trim
                    Me.IdPacient = .Item("idPacient").ToString.Trim
                    ' If a column read above fails, earlier properties are already overwritten
                    ' while Nou keeps its old value.
                    Me.Nou = False
                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A successful save sets Nou False, so a second call on the same object updates the row.
    ''' </summary>
    Function AddUrgencia() As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction = Nothing
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            ' BeginTransaction needs an open connection, so it is opened here rather than left to
            ' an adapter.
            SqlCnn.Open()
            tran = SqlCnn.BeginTransaction

            With cmd
                ' Nou selects INSERT, which stores the caller-supplied Id, or UPDATE, which
                ' rewrites every other column of the row with that id.
                If Me.Nou Then
                    .CommandText = "INSERT INTO Urgencia " & _
                                        "(id" & _
                                        ",dataHoraInici" & _
                                        ",orientacioDiagnostica" & _
                                        ",idProcedencia" & _
                                        ",idEntitatPagadora" & _
                                        ",dataHoraFi" & _
                                        ",idDestiAlta" & _
                                        ",idPacient) " & _
                                    "VALUES " & _
                                        "(@ID" & _
                                        ",@DATAHORAINICI" & _
                                        ",@ORIENTACIODIAG" & _
                                        ",@IDPROCEDENCIA" & _
                                        ",@IDENTITATPAGADORA" & _
                                        ",@DATAHORAFI" & _
                                        ",@IDDESTIALTA" & _
                                        ",@IDPACIENT)"
                Else
                    .CommandText = "UPDATE Urgencia SET " & _
                                    "orientacioDiagnostica=@ORIENTACIODIAG" & _
                                    ", dataHoraInici=@DATAHORAINICI" & _
                                    ",idProcedencia=@IDPROCEDENCIA" & _
                                    ", idEntitatPagadora=@IDENTITATPAGADORA" & _
                                    ", dataHoraFi=@DATAHORAFI" & _
                                    ",idDestiAlta=@IDDESTIALTA" & _
                                    ", idPacient=@IDPACIENT" & _
                                    " WHERE id = @ID"
                End If
                .Connection = SqlCnn
                ' One parameter set serves both statements; SqlClient matches them by name, so
                ' order here is free, and UPDATE uses @ID only in its WHERE.
                .Parameters.AddWithValue("@ID", StringToSQLNull(Me.Id))
                .Parameters.AddWithValue("@ORIENTACIODIAG", StringToSQLNull(Me.OrientacioDiagnostica))
                .Parameters.AddWithValue("@DATAHORAINICI", DateToSQLNull(Me.DataHoraInici))
                ' GetCens lists only rows with a NULL dataHoraFi, so the value DateToSQLNull
                ' produces here decides whether the saved case stays in the census.
                .Parameters.AddWithValue("@DATAHORAFI", DateToSQLNull(Me.DataHoraFi))
                .Parameters.AddWithValue("@IDENTITATPAGADORA", StringToSQLNull(Me.IdEntitatPagadora))
                .Parameters.AddWithValue("@IDPROCEDENCIA", StringToSQLNull(Me.IdProcedencia))
                .Parameters.AddWithValue("@IDDESTIALTA", StringToSQLNull(Me.IdDestiAlta))
                .Parameters.AddWithValue("@IDPACIENT", StringToSQLNull(Me.IdPacient))
                ' Without this, SqlClient would reject ExecuteNonQuery because the connection has
                ' a pending local transaction.
                .Transaction = tran
            End With

            ' An UPDATE that finds no row is not an error, so it still commits and returns True.
            cmd.ExecuteNonQuery()

            tran.Commit()
            ' Set only after a successful commit; after a failure Nou stays as it was, so a new
            ' case retries as an INSERT.
            Me.Nou = False
            AddUrgencia = True

        Catch ex As Exception
            ' tran is Nothing when Open or BeginTransaction threw, and then there is nothing to
            ' roll back.
            If tran IsNot Nothing Then tran.Rollback()
            MsgBox(ex.Message)
            Return False

        Finally
            ' Runs after both the Return in Catch and normal completion, so the connection is
            ' closed on every path.
            SqlCnn.Close()

        End Try
    End Function

    Public Function GetCens() As DataTable
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            Dim sSql As String
            ' NRU, Box, Edat and Temps_Espera come from database functions evaluated per row on
            ' the server, keyed by the case id, birth date or start time.
            sSql = "SELECT Urgencia.id as idUrgencia,Pacient.id as IdPacient,dbo.fxGetNRU(Urgencia.id) as NRU,"
            sSql = sSql & "Pacient.nom + ' ' + Pacient.cognom1+ ' ' +  Pacient.cognom2 as Pacient,"
            sSql = sSql & "dbo.fxGetEdat(Pacient.dataNaixement) AS Edat,"
            sSql = sSql & "TbSexe.descripcio as Sexe, "
            sSql = sSql & "dbo.fxGetBox(Urgencia.id) as Box,"
            sSql = sSql & "Urgencia.orientacioDiagnostica as Motiu,"
            sSql = sSql & "dbo.fxGetTempsEspera(Urgencia.dataHoraInici) as Temps_Espera "
            ' Inner joins drop any case whose patient is missing or whose patient's idSexe has no
            ' TbSexe row.
            sSql = sSql & "FROM Urgencia INNER JOIN Pacient ON Urgencia.idPacient = Pacient.id"
            sSql = sSql & " INNER JOIN TbSexe ON Pacient.idSexe = TbSexe.id"
            ' Only cases still open, with no end time, appear.
            sSql = sSql & " WHERE DataHoraFi Is null"
            ' Sorts ascending on the value fxGetTempsEspera returns, using the select alias.
            sSql = sSql & " ORDER BY Temps_Espera"

            cmd.CommandText = sSql
            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            GetCens = dt

        Catch ex As Exception
            ' Any error is reported only as Nothing.
            GetCens = Nothing
        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try
    End Function



End Class
