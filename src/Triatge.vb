''' <summary>
''' Holds one triage record linked to an emergency case through IdUrgencia, with its box, NRU, time
''' and nurse. GetTriatge loads a record by id into the object, AddTriatge writes it back by INSERT
''' or UPDATE as the Nou flag decides, and GetListSegonsUrgencia returns a display table of all
''' triage records for one case. Nou is the state these share, so the usual order is construct,
''' optionally load, then save.
''' </summary>
Public Class Triatge
    Inherits BBDD

    Private _Id As String
    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Private _IdUrgencia As String
    Public Property IdUrgencia As String
        Get
            Return _IdUrgencia
        End Get
        Set(ByVal value As String)
            _IdUrgencia = value
        End Set
    End Property

    Private _IdBox As String
    Public Property IdBox As String
        Get
            Return _IdBox
        End Get
        Set(ByVal value As String)
            _IdBox = value
        End Set
    End Property

    Private _NRU As String
    Public Property NRU As String
        Get
            Return _NRU
        End Get
        Set(ByVal value As String)
            _NRU = value
        End Set
    End Property

    Private _DataHora As Date
    Public Property DataHora As Date
        Get
            Return _DataHora
        End Get
        Set(ByVal value As Date)
            _DataHora = value
        End Set
    End Property

    Private _IdInfermera As String
    Public Property IdInfermera As String
        Get
            Return _IdInfermera
        End Get
        Set(ByVal value As String)
            _IdInfermera = value
        End Set
    End Property

    ''' <summary>
    ''' Both constructors set this to True. GetTriatge sets it to False after reading a row, and
    ''' AddTriatge after a save.
    ''' </summary>
    Private _Nou As Boolean
    Public Property Nou As Boolean
        Get
           Return _Nou
        End Get
        Set(ByVal value As Boolean)
            _Nou = value
        End Set
    End Property

    Public Sub New(ByVal SelId As String _
                    , ByVal SelIdUrgencia As String _
                    , ByVal SelIdBox As String _
                    , ByVal SelNRU As String _
                    , ByVal SelDataHora As Date _
                    , ByVal SelIdInfermera As String)
        Me.Id = SelId
        Me.IdUrgencia = SelIdUrgencia
        Me.IdBox = SelIdBox
        Me.NRU = SelNRU
        Me.DataHora = SelDataHora
        Me.IdInfermera = SelIdInfermera
        Me.Nou = True
    End Sub

    ''' <summary>
    ''' Leaves every other field at its default, Nothing for strings and the default Date value, so
    ''' a caller sets them before saving.
    ''' </summary>
    Public Sub New()
        Me.Nou = True
    End Sub

    ''' <summary>
    ''' This method does not check the row count. With no matching row, Rows(0) raises an error
    ''' whose message is shown, and the properties and Nou keep their earlier values.
    ''' </summary>
    Sub GetTriatge(ByVal SelIdTriatge As String)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            cmd.CommandText = "SELECT * " & _
                                "FROM Triatge " & _
                                "WHERE id = @IDTRIATGE"
            cmd.Parameters.AddWithValue("@IDTRIATGE", SelIdTriatge)

            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            If Not IsNothing(dt) Then
                With dt.Rows(0)
                    Me.Id = .Item("id").ToString.Trim
                    Me.IdUrgencia = .Item("idUrgencia").ToString.Trim
                    Me.IdBox = .Item("idBox").ToString.Trim
                    Me.NRU = .Item("NRU").ToString.Trim
                    ' Fields assigned before any line that fails stay changed while Nou keeps its
                    ' earlier value, leaving a partly loaded object.
                    Me.DataHora = SQLTypeToDate(.Item("dataHora"))
                    Me.IdInfermera = .Item("idInfermera").ToString.Trim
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
    Function AddTriatge() As Boolean 
        Dim cmd As New SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction = Nothing
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            ' Opened explicitly because BeginTransaction needs an open connection, unlike the Fill
            ' calls that open it themselves.
            SqlCnn.Open()
            tran = SqlCnn.BeginTransaction

            With cmd
                ' True inserts a new row with the caller's Id, False updates the row whose id
                ' equals Id; the id is never generated here.
                If Me.Nou Then
                    .CommandText = "INSERT INTO Triatge " & _
                                        "(id" & _
                                        ",idUrgencia" & _
                                        ",dataHora" & _
                                        ",idBox" & _
                                        ",NRU" & _
                                        ",idInfermera)" & _
                                    "VALUES " & _
                                        "(@ID" & _
                                        ",@IDURGENCIA" & _
                                        ",@DATAHORA" & _
                                        ",@IDBOX" & _
                                        ",@NRU" & _
                                        ",@IDINFERMERA)"
                Else
                    .CommandText = "UPDATE Triatge SET " & _
                                    "idUrgencia=@IDURGENCIA" & _
                                    ", dataHora=@DATAHORA" & _
                                    ", idBox=@IDBOX" & _
                                    ",NRU=@NRU" & _
                                    ", idInfermera=@IDINFERMERA" & _
                                    " WHERE id = @ID"
                End If
                .Connection = SqlCnn
                ' Both statements use the same named parameters, and SqlClient binds by name, so
                ' the order of these additions need not match the SQL text.
                .Parameters.AddWithValue("@ID", StringToSQLNull(Me.Id))
                .Parameters.AddWithValue("@IDURGENCIA", StringToSQLNull(Me.IdUrgencia))
                .Parameters.AddWithValue("@IDBOX", StringToSQLNull(Me.IdBox))
                .Parameters.AddWithValue("@NRU", StringToSQLNull(Me.NRU))
                .Parameters.AddWithValue("@DATAHORA", DateToSQLNull(Me.DataHora))
                .Parameters.AddWithValue("@IDINFERMERA", StringToSQLNull(Me.IdInfermera))
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command is enlisted in it.
                .Transaction = tran
            End With

            ' An UPDATE that matches no row raises no error, so the method still commits and
            ' returns True.
            cmd.ExecuteNonQuery()

            tran.Commit()
            ' Nou changes only after the commit, so a failed save leaves it True and a retry
            ' issues the INSERT again.
            Me.Nou = False
            AddTriatge = True

        Catch ex As Exception
            ' tran is still Nothing if Open or BeginTransaction failed, so Rollback is attempted
            ' only once a transaction exists.
            If tran IsNot Nothing Then tran.Rollback()
            MsgBox(ex.Message)
            Return False

        Finally
            SqlCnn.Close()

        End Try

    End Function

    Public Function GetListSegonsUrgencia(ByVal SelIdUrgencia As String) As DataTable
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            Dim sSql As String
            ' Style 103 formats the date as dd/mm/yyyy and style 108 as hh:mi:ss, cut to hh:mi by
            ' VARCHAR(5), so 14:07:33 shows as 14:07 after the date.
            sSql = "SELECT CONVERT(VARCHAR(10),dataHora,103) + ' ' + CONVERT(VARCHAR(5),dataHora,108) as Data,"
            sSql = sSql & "TbBox.descripcio as Box,Triatge.NRU as NRU,"
            ' With + concatenation a NULL surname makes the whole name NULL under SQL Server's
            ' default settings.
            sSql = sSql & "Usuari.nom + ' ' + Usuari.cognom1+ ' ' +  Usuari.cognom2 as Infermera "
            ' Inner joins drop any triage row whose nurse or box has no match in Usuari or TbBox.
            sSql = sSql & " FROM Usuari INNER JOIN Triatge ON Usuari.id = Triatge.idInfermera"
            sSql = sSql & " INNER JOIN TbBox ON Triatge.idBox = TbBox.id"
            sSql = sSql & " WHERE Triatge.idUrgencia = @IDURGENCIA"
            ' Newest records come first.
            sSql = sSql & " ORDER BY Triatge.dataHora DESC"

            cmd.CommandText = sSql

            cmd.Parameters.AddWithValue("@IDURGENCIA", SelIdUrgencia)
            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            GetListSegonsUrgencia = dt

        Catch ex As Exception
            ' Errors yield Nothing rather than an empty table.
            GetListSegonsUrgencia = Nothing
        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try

    End Function

End Class
