' Loads and saves a visit's assistance report in InformeAssistencial, keyed by the visit id,
' together with the visit's end time and discharge destination in Urgencia. GetInforme reads both
' through one join and clears Nou only when a report row exists. AddInforme then inserts or
' updates the report and updates the Urgencia row in one transaction, so the two tables change
' together or not at all. Empty strings and the no-date values are stored as NULL through the BBDD
' helpers.
Imports System.Data.SqlClient


Public Class Informe : Inherits Urgencia ' HEREDA DE BBDD

    ''' <summary>
    ''' Id holds the visit id, which is also the report's idUrgencia key in both the query and the
    ''' saves.
    ''' </summary>
    Public Overrides Property Id As String
    Property Antecedents As String
    Property MalaltiaActual As String
    Property MedicacioActual As String
    Property Alergies As String
    Property Recomanacions As String
    Property Tractaments As String
    Property Exploracio As String
    Property Evolucio As String
    Property Analitica As String
    Property Radiologia As String
    Property IdMetge As String
    Public Overrides Property Nou As Boolean

    ''' <summary>
    ''' Fills the report and the two Urgencia fields; Nou starts True, so the first AddInforme
    ''' inserts.
    ''' </summary>
    Public Sub New(ByVal SelId As String, ByVal SelAntecedents As String, ByVal SelMalaltiaActual As String, ByVal SelMedicacioActual As String, ByVal SelAlergies As String, _
                   ByVal SelRecomanacions As String, ByVal SelTractaments As String, ByVal SelExploracio As String, ByVal SelEvolucio As String, ByVal SelAnalitica As String, ByVal SelRadiologia As String, _
                   ByVal SelIdMetge As String, ByVal SelDataHoraFi As Date, ByVal SelIdDestiAlta As String)
        Me.Id = SelId
        Me.Antecedents = SelAntecedents
        Me.MalaltiaActual = SelMalaltiaActual
        Me.MedicacioActual = SelMedicacioActual
        Me.Alergies = SelAlergies
        Me.Recomanacions = SelRecomanacions
        Me.Tractaments = SelTractaments
        Me.Exploracio = SelExploracio
        Me.Evolucio = SelEvolucio
        Me.Analitica = SelAnalitica
        Me.Radiologia = SelRadiologia
        Me.IdMetge = SelIdMetge
        Me.IdDestiAlta = SelIdDestiAlta
        Me.DataHoraFi = SelDataHoraFi

        Me.Nou = True
    End Sub

    Public Sub New()
        Me.Nou = True
    End Sub


    ''' <summary>
    ''' Cargar todos los valores de un informes dado su id.
    ''' </summary>
    ''' <param name="SelIdInforme">Id del informe</param>
    Public Sub GetInforme(ByVal SelIdInforme As String)


        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim cnn As SqlConnection = GetSqlConnection()

        Try

            ' The LEFT OUTER JOIN keeps the Urgencia row when the visit has no report yet, with
            ' the InformeAssistencial columns NULL; the parameter is matched against Urgencia.id,
            ' so the value passed is a visit id.
            cmd.CommandText = "SELECT Urgencia.idDestiAlta, Urgencia.dataHoraFi, Urgencia.id, InformeAssistencial.* " & _
                                "FROM Urgencia LEFT OUTER JOIN InformeAssistencial ON Urgencia.id = InformeAssistencial.idUrgencia " & _
                                "WHERE Urgencia.id = @IDINFORME"
            cmd.Parameters.AddWithValue("@IDINFORME", SelIdInforme)
            cmd.Connection = cnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)

            If Not IsNothing(dt) Then
                ' When the visit id matches nothing, Rows(0) throws; the catch shows the message
                ' and the properties stay unchanged.
                Dim dr As DataRow = dt.Rows(0)
                ' A NULL idUrgencia means the join found no report, so the report fields keep
                ' their current values and Nou stays True, letting AddInforme insert.
                If dr.Item("idUrgencia").ToString.Trim <> "" Then
                    Me.Antecedents = dr.Item("antecedents").ToString.Trim
                    Me.MalaltiaActual = dr.Item("malaltiaActual").ToString.Trim
                    Me.MedicacioActual = dr.Item("medicacioActual").ToString.Trim
                    Me.Alergies = dr.Item("alergies").ToString.Trim
                    Me.Recomanacions = dr.Item("recomanacions").ToString.Trim
                    Me.Tractaments = dr.Item("tractaments").ToString.Trim
                    Me.Exploracio = dr.Item("exploracio").ToString.Trim
                    Me.Evolucio = dr.Item("evolucio").ToString.Trim
                    Me.Analitica = dr.Item("analitica").ToString.Trim
                    Me.Radiologia = dr.Item("radiologia").ToString.Trim
                    Me.IdMetge = dr.Item("idMetge").ToString.Trim
                    Me.Nou = False
                End If
                ' These three are always taken from the Urgencia row, whether or not a report was
                ' found, so a new report is keyed by its visit. A NULL end time becomes the
                ' SqlDateTime.Null date.
                Me.Id = dr.Item("id").ToString.Trim
                Me.DataHoraFi = SQLTypeToDate(dr.Item("dataHoraFi"))
                Me.IdDestiAlta = dr.Item("idDestiAlta").ToString.Trim
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            cnn.Close()
            da = Nothing
            cnn = Nothing
            cmd = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Introduce un nuevo informe en la BBDD o actualiza los datos si ya existe el id en la BBDD.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddInforme() As Boolean

        Dim cmd As New SqlCommand
        Dim tx As SqlTransaction = Nothing
        Dim cnn As SqlConnection = GetSqlConnection()

        Try
            cnn.Open()

            ' The report write and the Urgencia update share this transaction, so a failure in the
            ' second undoes the first.
            tx = cnn.BeginTransaction()

            With cmd

                ' Nou chooses between inserting a report for visit Id and updating the report
                ' whose idUrgencia equals Id.
                If Me.Nou Then

                    .CommandText = "INSERT INTO InformeAssistencial " & _
                    "(idUrgencia,antecedents,malaltiaActual,medicacioActual,alergies,recomanacions,tractaments,exploracio,evolucio,analitica,radiologia,idMetge) " & _
                    "VALUES (@ID,@ANTECEDENTS,@MALALTIAACTUAL,@MEDICACIOACTUAL,@ALERGIES,@RECOMANACIONS,@TRACTAMENTS,@EXPLORACIO,@EVOLUCIO,@ANALITICA,@RADIOLOGIA,@IDMETGE)"

                Else

                    .CommandText = "UPDATE InformeAssistencial " & _
                    "SET antecedents=@ANTECEDENTS, malaltiaActual=@MALALTIAACTUAL, medicacioActual=@MEDICACIOACTUAL,alergies=@ALERGIES, recomanacions=@RECOMANACIONS, tractaments=@TRACTAMENTS," & _
                    "exploracio=@EXPLORACIO, evolucio=@EVOLUCIO, analitica=@ANALITICA,radiologia=@RADIOLOGIA, idMetge=@IDMETGE " & _
                    "WHERE idUrgencia = @ID"

                End If
                .Connection = cnn

                ' @ID carries the visit id: it fills idUrgencia on insert and selects the row on
                ' update.
                .Parameters.AddWithValue("@ID", StringToSQLNull(Me.Id))
                .Parameters.AddWithValue("@ANTECEDENTS", StringToSQLNull(Me.Antecedents))
                .Parameters.AddWithValue("@MALALTIAACTUAL", StringToSQLNull(Me.MalaltiaActual))
                .Parameters.AddWithValue("@MEDICACIOACTUAL", StringToSQLNull(Me.MedicacioActual))
                .Parameters.AddWithValue("@ALERGIES", StringToSQLNull(Me.Alergies))
                .Parameters.AddWithValue("@RECOMANACIONS", StringToSQLNull(Me.Recomanacions))
                .Parameters.AddWithValue("@TRACTAMENTS", StringToSQLNull(Me.Tractaments))
                .Parameters.AddWithValue("@EXPLORACIO", StringToSQLNull(Me.Exploracio))
                .Parameters.AddWithValue("@EVOLUCIO", StringToSQLNull(Me.Evolucio))
                .Parameters.AddWithValue("@ANALITICA", StringToSQLNull(Me.Analitica))
                .Parameters.AddWithValue("@RADIOLOGIA", StringToSQLNull(Me.Radiologia))
                .Parameters.AddWithValue("@IDMETGE", StringToSQLNull(Me.IdMetge))


                .Transaction = tx

            End With

            ' This writes the report; the same command object is then reused for the Urgencia
            ' update.
            cmd.ExecuteNonQuery()

            With cmd

                .CommandText = "UPDATE Urgencia " & _
                "SET dataHoraFi=@DATAHORAFI,idDestiAlta=@IDDESTIALTA WHERE id = @ID"

                .Connection = cnn

                ' Clear drops the twelve report parameters, so the reused command sends only the
                ' three this statement names.
                .Parameters.Clear()
                .Parameters.AddWithValue("@ID", StringToSQLNull(Me.Id))
                ' A DataHoraFi at Date.MinValue or at SQLTypeToDate's marker date is written as
                ' NULL, so a visit with no end time keeps a NULL dataHoraFi.
                .Parameters.AddWithValue("@DATAHORAFI", DateToSQLNull(Me.DataHoraFi))
                .Parameters.AddWithValue("@IDDESTIALTA", StringToSQLNull(Me.IdDestiAlta))
                .Transaction = tx

            End With

            cmd.ExecuteNonQuery()

            ' The commit covers both statements; Nou turns False only after it, so the next call
            ' updates the report.
            tx.Commit()
            Me.Nou = False

            Return True

        Catch ex As Exception
            ' If Open or BeginTransaction failed, tx is still Nothing and there is nothing to roll
            ' back; otherwise both writes are undone together.
            If tx IsNot Nothing Then tx.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            cnn.Close()
        End Try
    End Function


End Class
