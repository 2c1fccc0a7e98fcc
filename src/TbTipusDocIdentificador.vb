''' <summary>
''' Represents one TbTipusDocIdentificador row as an id and description and provides only GetList,
''' which returns every row ordered by descripcio. Its sole constructor needs both values, so an
''' instance must be built with them before the list can be read.
''' </summary>
Public Class TbTipusDocIdentificador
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
                                "FROM TbTipusDocIdentificador " & _
                                "ORDER BY descripcio"

            cmd.Connection = SqlCnn
            Dim dt As New DataTable
            da.SelectCommand = cmd
            da.Fill(dt)
            GetList = dt

        Catch ex As Exception
            ' Any exception is discarded and reported only as Nothing, which callers must tell
            ' apart from an empty table with no rows.
            GetList = Nothing
        Finally
            SqlCnn.Close()
            da = Nothing
            SqlCnn = Nothing
            cmd = Nothing
        End Try

    End Function

End Class
