''' <summary>
''' Represents one TbSexe row as an id and description, read through the inherited GetSqlConnection.
''' GetList returns the table ordered by descripcio, and GetSexe copies the row with a given id into
''' this object. Every call creates its own adapter, command and connection, so only Id and
''' Descripcio carry over between calls.
''' </summary>
Public Class TbSexe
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

    Private _Descripcio As String
    Public Property Descripcio As String
        Get
            Return _Descripcio
        End Get
        Set(ByVal value As String)
            _Descripcio = value
        End Set
    End Property

    Public Sub New(ByVal SelId As String _
                    , ByVal SelDescripcio As String)
        Me.Id = SelId
        Me.Descripcio = SelDescripcio
    End Sub

    Public Function GetList() As DataTable
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            cmd.CommandText = "SELECT * " & _
                                "FROM TbSexe " & _
                                "ORDER BY descripcio"

            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            GetList = dt

        Catch ex As Exception
            ' Errors are discarded and signalled only by returning Nothing instead of a table.
            GetList = Nothing
        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try

    End Function

    Sub GetSexe(ByVal SelIdSexe As String)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim SqlCnn As SqlClient.SqlConnection = GetSqlConnection()   
        Try
            cmd.CommandText = "SELECT * " & _
                                "FROM TbSexe " & _
                                "WHERE id = @IDSEXE"
            ' The id travels as a parameter, so its value is never spliced into the SQL text.
            cmd.Parameters.AddWithValue("@IDSEXE", SelIdSexe)

            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            ' dt is always a new table, so the test rests on the row count; with no match, or
            ' after an error the empty Catch hides, the properties stay unchanged.
            If Not IsNothing(dt) And dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    ' Trim drops surrounding spaces, so an id stored as 'X  ' reads back as 'X'.
                    Me.Id = .Item("id").ToString.Trim
                    Me.Descripcio = .Item("descripcio").ToString.Trim
                End With
            End If

        Catch ex As Exception

        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try
    End Sub

 End Class
