' Reads, saves and lists a visit's vital-sign readings in the Constants table through the
' connection and NULL-mapping helpers of BBDD. GetConstant fills the properties from one row and
' clears Nou. AddConstant writes them back in a transaction, inserting while Nou is True and
' updating by Id afterwards. Empty strings, zero readings and the no-date values are stored as
' NULL and load back as those values, so NULL columns stay NULL across a load and save.
' GetListSegonsUrgencia separately returns a display table for one visit.
Imports System.Data.SqlClient


''' <summary>
''' One set of vital-sign readings for a visit. Nou decides whether AddConstant inserts or updates,
''' and it stays True until GetConstant loads a row or AddConstant saves one.
''' </summary>
Public Class Constants : Inherits BBDD

    Property Id As String
    Property IdUrgencia As String
    Property DataHora As Date
    Property TensioArterialSistolica As Short
    Property TensioArterialDiastolica As Short
    Property TemperaturaAxilar As Short
    Property TemperaturaRectal As Short
    Property FrequenciaCardiaca As Short
    Property FrequenciaVentricular As Short
    Property IdInfermera As String
    Property Nou As Boolean

    ''' <summary>
    ''' Nou starts True here, so the first AddConstant inserts a row with this Id.
    ''' </summary>
    Public Sub New(ByVal SelId As String, ByVal SelDataHora As Date, ByVal SelTensioArterialSistolica As Short, ByVal SelTensioArterialDiastolica As Short, ByVal SelTemperaturaAxilar As Short, _
                   ByVal SelTemperaturaRectal As Short, ByVal SelFrequenciaCardiaca As Short, ByVal SelFrequenciaVentricular As Short, ByVal SelIdInfermera As String, ByVal SelIdUrgencia As String)
        Me.Id = SelId
        Me.DataHora = SelDataHora
        Me.TensioArterialSistolica = SelTensioArterialSistolica
        Me.TensioArterialDiastolica = SelTensioArterialDiastolica
        Me.TemperaturaAxilar = SelTemperaturaAxilar
        Me.TemperaturaRectal = SelTemperaturaRectal
        Me.FrequenciaCardiaca = SelFrequenciaCardiaca
        Me.FrequenciaVentricular = SelFrequenciaVentricular
        Me.IdInfermera = SelIdInfermera
        Me.IdUrgencia = SelIdUrgencia

        Me.Nou = True
    End Sub

    Public Sub New()
        Me.Nou = True
    End Sub

    ''' <summary>
    ''' Cargar todos los valores de un constant dado su id.
    ''' </summary>
    ''' <param name="SelIdConstant">Id del constant</param>
    Public Sub GetConstant(ByVal SelIdConstant As String)


        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim cnn As SqlConnection = GetSqlConnection()

        Try

            cmd.CommandText = "SELECT * FROM Constants WHERE id = @IDCONSTANT"
            cmd.Parameters.AddWithValue("@IDCONSTANT", SelIdConstant)
            cmd.Connection = cnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            ' Fill opens and closes the connection itself, so this method never calls Open.
            da.Fill(dt)

            If Not IsNothing(dt) Then
                ' When no row has this id, Rows(0) throws; the catch shows the message, and the
                ' properties and Nou keep their previous values.
                Dim dr As DataRow = dt.Rows(0)
                Me.Id = dr.Item("id").ToString.Trim
                ' A NULL dataHora becomes the SqlDateTime.Null date, which DateToSQLNull turns back
                ' into NULL on save.
                Me.DataHora = SQLTypeToDate(dr.Item("dataHora"))
                ' A blank reading, stored as NULL, loads as 0.
                Me.TensioArterialSistolica = Val(dr.Item("tensioArterialSistolica").ToString)
                Me.TensioArterialDiastolica = Val(dr.Item("tensioArterialDiastolica").ToString)
                Me.TemperaturaAxilar = Val(dr.Item("temperaturaAxilar").ToString)
                Me.TemperaturaRectal = Val(dr.Item("temperaturaRectal").ToString)
                Me.FrequenciaCardiaca = Val(dr.Item("frequenciaCardiaca").ToString)
                Me.FrequenciaVentricular = Val(dr.Item("frequenciaVentricular").ToString)
                Me.IdInfermera = dr.Item("idInfermera").ToString.Trim
                Me.IdUrgencia = dr.Item("idUrgencia").ToString.Trim
                Me.Nou = False
            End If
        Catch ex As Exception
            ' Errors are shown in a message box, not rethrown, so the caller gets no failure
            ' signal.
            MsgBox(ex.Message)
        Finally
            cnn.Close()
            da = Nothing
            cnn = Nothing
            cmd = Nothing
        End Try

    End Sub

    Public Function AddConstant() As Boolean

        Dim cmd As New SqlCommand
        Dim tx As SqlTransaction = Nothing
        Dim cnn As SqlConnection = GetSqlConnection()

        Try
            cnn.Open()

            ' SqlClient requires a command on a connection with an open transaction to carry that
            ' transaction, hence the Transaction assignment below.
            tx = cnn.BeginTransaction()



            With cmd

                ' True inserts a row with the current Id; False updates the row whose id equals
                ' Id.
                If Me.Nou Then

                    .CommandText = "INSERT INTO Constants " & _
                                    "(id,idUrgencia,dataHora,tensioArterialSistolica,tensioArterialDiastolica,temperaturaAxilar,temperaturaRectal,frequenciaCardiaca,frequenciaVentricular,idInfermera)" & _
                                    "VALUES (@ID,@IDURGENCIA,@DATAHORA,@TENSIOARTERIALSISTOLICA,@TENSIOARTERIALDIASTOLICA,@TEMPERATURAAXILAR,@TEMPERATURARECTAL,@FREQCARDIACA,@FREQVENTRICULAR,@IDINFERMERA)"


                Else
                    .CommandText = "UPDATE Constants " & _
                    "SET idUrgencia=@IDURGENCIA, dataHora=@DATAHORA, tensioArterialSistolica=@TENSIOARTERIALSISTOLICA,tensioArterialDiastolica=@TENSIOARTERIALDIASTOLICA, temperaturaAxilar=@TEMPERATURAAXILAR," & _
                    " temperaturaRectal=@TEMPERATURARECTAL,frequenciaCardiaca=@FREQCARDIACA, frequenciaVentricular=@FREQVENTRICULAR, idInfermera=@IDINFERMERA " & _
                    "WHERE id = @ID"

                End If
                .Connection = cnn

                .Parameters.AddWithValue("@ID", StringToSQLNull(Me.Id))
                .Parameters.AddWithValue("@IDURGENCIA", StringToSQLNull(Me.IdUrgencia))
                ' A DataHora at Date.MinValue or at SQLTypeToDate's marker date is sent as NULL.
                .Parameters.AddWithValue("@DATAHORA", DateToSQLNull(Me.DataHora))
                ' Each zero reading is sent as NULL, the reverse of GetConstant's load; for
                ' example, a blank temperaturaRectal loads as 0 and saves back as NULL.
                .Parameters.AddWithValue("@TENSIOARTERIALSISTOLICA", ShortToSQLNull(Me.TensioArterialSistolica))
                .Parameters.AddWithValue("@TENSIOARTERIALDIASTOLICA", ShortToSQLNull(Me.TensioArterialDiastolica))
                .Parameters.AddWithValue("@TEMPERATURAAXILAR", ShortToSQLNull(Me.TemperaturaAxilar))
                .Parameters.AddWithValue("@TEMPERATURARECTAL", ShortToSQLNull(Me.TemperaturaRectal))
                .Parameters.AddWithValue("@FREQCARDIACA", ShortToSQLNull(Me.FrequenciaCardiaca))
                .Parameters.AddWithValue("@FREQVENTRICULAR", ShortToSQLNull(Me.FrequenciaVentricular))
                .Parameters.AddWithValue("@IDINFERMERA", StringToSQLNull(Me.IdInfermera))



                .Transaction = tx

            End With

            cmd.ExecuteNonQuery()

            tx.Commit()
            ' Nou is cleared only after the commit, so a failed first save is retried as an
            ' insert.
            Me.Nou = False

            Return True

        Catch ex As Exception
            ' tx is still Nothing if Open or BeginTransaction failed, leaving nothing to roll
            ' back.
            If tx IsNot Nothing Then tx.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Genera la llista de segons triatge assignats a un proces d'urgencies.
    ''' </summary>
    ''' <param name="SelIdUrgencia">Id del proces d'urgencies a recuperar.</param>
    ''' <returns>Un DT amb els camps: Data i hora, Sistole, Diastole, Temp. Axilar, Temp. rectar, FC, FV i Infermera</returns>
    Public Function GetListSegonsUrgencia(ByVal SelIdUrgencia As String) As DataTable


        ' Returns one row per reading of the visit, newest first, under short column headings,
        ' with the Infermera name built from Usuari.
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim cnn As SqlConnection = GetSqlConnection()

        Try

            ' Style 103 gives day/month/year, and style 108 cut to five characters keeps hours and
            ' minutes.
            Dim Sql As String = "SELECT CONVERT(VARCHAR(10),dataHora,103) + ' ' + CONVERT(VARCHAR(5),dataHora,108) as Data,"
            Sql = Sql & "Constants.tensioArterialSistolica as Tsist,Constants.tensioArterialDiastolica as Tdiast,"
            Sql = Sql & "Constants.temperaturaAxilar as TA,Constants.temperaturaRectal as TR,"
            Sql = Sql & "Constants.frequenciaCardiaca as FC,Constants.frequenciaVentricular as FR,"
            ' Under SQL Server's default null handling, a NULL in any name part makes the whole
            ' Infermera value NULL.
            Sql = Sql & "Usuari.nom + ' ' + Usuari.cognom1+ ' ' +  Usuari.cognom2 as Infermera "
            ' The inner join leaves out readings whose idInfermera has no Usuari row.
            Sql = Sql & " FROM Usuari INNER JOIN Constants ON Usuari.id = Constants.idInfermera"
            Sql = Sql & " WHERE Constants.idUrgencia = @IDURGENCIA"
            ' Sorting uses the stored dataHora, so the order is chronological rather than by the
            ' Data text.
            Sql = Sql & " ORDER BY Constants.dataHora DESC"

            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("@IDURGENCIA", SelIdUrgencia)
            cmd.Connection = cnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)

            Return dt


        Catch ex As Exception
            ' No message is shown here; the caller receives Nothing and must check for it.
            Return Nothing
        Finally
            cnn.Close()
            da = Nothing
            cnn = Nothing
            cmd = Nothing
        End Try

    End Function

End Class
