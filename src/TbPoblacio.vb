''' <summary>
''' Reads towns from TbPoblacio, each carrying the id of its province. GetList takes a province id
''' as its argument and ignores the instance's own IdProvincia. It returns that province's rows with
''' all columns, ordered by descripcio; a province with no towns gives an empty table, while a query
''' that throws gives Nothing, which callers must check separately. GetPoblacio looks up one town by
''' id and, when a row comes back, copies id, descripcio and idProvincia from the first row into the
''' properties. ToString makes NULL columns empty text and Trim removes padding. With no match, or
''' any exception inside the Try, the empty Catch leaves all three properties as the constructor or
''' earlier calls set them. Each method takes its own connection from GetSqlConnection, lets Fill
''' open it when it is closed, and closes it in Finally.
''' </summary>
Public Class TbPoblacio
    Inherits BBDD
    Private _Id As String
    Private _Descripcio As String
    Private _IdProvincia As String

    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property

    Public Property Descripcio As String
        Get
            Return _Descripcio
        End Get
        Set(value As String)
            _Descripcio = value
        End Set
    End Property

    Public Property IdProvincia As String
        Get
            Return _IdProvincia
        End Get
        Set(value As String)
            _IdProvincia = value
        End Set
    End Property

    Sub New(ByVal SelId As String, ByVal SelDescripcio As String, ByVal SelIdProvincia As String)

        Id = SelId
        Descripcio = SelDescripcio
        IdProvincia = SelIdProvincia

    End Sub

    Public Function GetList(ByVal SelIdProvincia As String) As DataTable
        '****************************************************
        'Obté el llistat de les poblacions d'una Provincia
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            With _commandSQL
                .CommandText = "SELECT * FROM TbPoblacio WHERE idProvincia = @IDPROVINCIA ORDER BY descripcio"
                .Parameters.AddWithValue("@IDPROVINCIA", SelIdProvincia)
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

    Public Sub GetPoblacio(ByVal SelIdPoblacio As String)
        '****************************************************
        'Obté les dades de una Poblacio
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            With _commandSQL
                .CommandText = "SELECT * FROM TbPoblacio WHERE id = @IDPOBLACIO"
                .Parameters.AddWithValue("@IDPOBLACIO", SelIdPoblacio)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            If Not IsNothing(_datatable) And _datatable.Rows.Count > 0 Then
                With _datatable.Rows(0)
                    Id = .Item("id").ToString.Trim
                    Descripcio = .Item("descripcio").ToString.Trim
                    IdProvincia = .Item("idProvincia").ToString.Trim
                End With
            End If

        Catch ex As Exception
        Finally
            _connexio.Close()
            _adapter = Nothing
            _connexio = Nothing
            _commandSQL = Nothing
        End Try
    End Sub

End Class
