Imports System.Data.SqlClient
Imports System.Data.SqlTypes


''' <summary>
''' Clase Abstract BBDD.
''' Contiene las propiedades y metodos comunes de acceso a Bd.
'''</summary>
''' 
Public MustInherit Class BBDD


    ''' Crea una SqlConnection con los datos definidos en el archivo de configuración.
    Protected Friend Function GetSqlConnection() As SqlConnection

        ' Returns the connection unopened; each caller opens it and closes it in its own Finally
        ' block.
        Dim myConnection As SqlConnection = New SqlConnection
        Dim sqlStringConnectionBuilder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder

        ' The builder quotes each setting, so a ';' or '=' in a value stays inside that value.
        ' This uses SQL Server login, not Windows authentication.
        With sqlStringConnectionBuilder
            .DataSource = My.Settings.DataSource
            .InitialCatalog = My.Settings.InitialCatalog
            .UserID = My.Settings.UserId
            .Password = My.Settings.Password

        End With

        myConnection.ConnectionString = sqlStringConnectionBuilder.ConnectionString

        Return myConnection


    End Function


    ''' <summary>
    '''Si el parámetro "value" es Null, devuelve una sentencia SQL nula. En caso contrario, devuelve la propia cadena. 
    '''</summary>
    '''<param name="value"></param>
    Protected Friend Function StringToSQLNull(ByVal value As String) As Object

        ' In Visual Basic a Nothing string also equals "", so both unset and empty text are stored
        ' as NULL.
        If value = "" Then


            Return SqlString.Null

        Else

            Return value

        End If

    End Function


    ''' <summary>
    ''' Si el parámetro "value" es 0, devuelve una sentencia SQL nula. En caso contrario, devuelve la propia cadena.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Protected Friend Function ShortToSQLNull(ByVal value As Short) As Object

        ' A reading of 0 counts as not taken and is stored as NULL, so zero itself is never
        ' written.
        If value = 0 Then

            Return SqlInt16.Null

        Else

            Return value

        End If

    End Function


    ''' <summary>
    ''' Si el parámetro "value" es DBNull, devuelve una sentencia SQL nula. En caso contrario, devuelve la propia fecha.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Protected Friend Function DateToSQLNull(ByVal value As Date) As Object

        ' Date.MinValue and the windows' marker CDate(SqlDateTime.Null), 1900-01-01, both mean
        ' "no date". SQLTypeToDate produces the marker for NULL, so a NULL date loads and saves
        ' back as NULL.
        If value = Date.MinValue OrElse value = CDate(SqlDateTime.Null) Then

            Return SqlDateTime.Null

        Else

            Return value

        End If

    End Function


    ''' <summary>
    ''' Si el parámetro "value" es DBNull, devuelve un null del tipo Date. En caso contrario, devuelve la propia fecha.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Protected Friend Function SQLTypeToDate(ByVal value As Object) As Date

        If value.Equals(DBNull.Value) Then

            Return CDate(SqlDateTime.Null)

        Else

            Return CDate(value)

        End If

    End Function

    ''' <summary>
    ''' Devuelve un numerador para la tabla definida por la variable "taula".
    ''' </summary>
    ''' <param name="tipus"></param>
    ''' <param name="taula"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Function GetNumerador(ByVal tipus As String, ByVal taula As String) As String

        Dim cmd As New SqlCommand
        Dim cnn As SqlConnection = GetSqlConnection()
        Dim nTotal As Integer
        Dim numero As String = ""

        Try
            cnn.Open()
            cmd.Connection = cnn

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetNumerador"
            ' Longer tipus or taula values are cut to these sizes. An output string parameter
            ' needs a size or SqlClient rejects the call.
            cmd.Parameters.Add("@Tipus", SqlDbType.NVarChar, 3)
            cmd.Parameters("@Tipus").Direction = ParameterDirection.Input
            cmd.Parameters("@Tipus").Value = tipus
            cmd.Parameters.Add("@Taula", SqlDbType.NVarChar, 20)
            cmd.Parameters("@Taula").Direction = ParameterDirection.Input
            cmd.Parameters("@Taula").Value = taula
            cmd.Parameters.Add("@Numero", SqlDbType.NVarChar, 10)
            cmd.Parameters("@Numero").Direction = ParameterDirection.Output
            nTotal = cmd.ExecuteNonQuery

            ' The number is read only when the procedure reports affected rows. Otherwise, or
            ' after an error shown in a message box, "" is returned.
            If nTotal > 0 Then
                numero = CStr(cmd.Parameters("@Numero").Value)
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            cnn.Close()
        End Try

        Return numero

    End Function

End Class
