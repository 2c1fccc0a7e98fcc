''' <summary>
''' Lookup row of the TbNRU table. There is no parameterless constructor, so an instance needs
''' values before GetList or GetNRU can be called.
''' </summary>
Public Class TbNRU
    Inherits BBDD
    Private _Id As String
    Private _Descripcio As String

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

    Sub New(ByVal SelId As String, ByVal SelDescripcio As String)

        Id = SelId
        Descripcio = SelDescripcio

    End Sub

    ''' <summary>
    ''' Returns every TbNRU row with all columns, ordered by descripcio, and the instance's own Id
    ''' and Descripcio play no part. An empty table means the table has no rows, while Nothing means
    ''' the query threw.
    ''' </summary>
    Public Function GetList() As DataTable
        '****************************************************
        'Obté el llistat de NRU
        '****************************************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            With _commandSQL
                .CommandText = "SELECT * FROM TbNRU ORDER BY descripcio"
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
    ''' Copies the matching row into Id and Descripcio; ToString turns NULL columns into empty
    ''' strings and Trim removes padding. No match and any exception both leave the properties as
    ''' they were, and the empty Catch gives the caller no sign of either.
    ''' </summary>
    Public Sub GetNRU(ByVal SelIdNRU As String)
        '************************
        'Obté les dades d'un NRU
        '************************
        Dim _adapter As New SqlClient.SqlDataAdapter
        Dim _commandSQL As New SqlClient.SqlCommand
        Dim _connexio As SqlClient.SqlConnection = GetSqlConnection()
        Try
            With _commandSQL
                .CommandText = "SELECT * FROM TbNRU WHERE id = @IDNRU"
                .Parameters.AddWithValue("@IDNRU", SelIdNRU)
                .Connection = _connexio
            End With
            Dim _datatable As New DataTable
            _adapter.SelectCommand = _commandSQL
            _adapter.Fill(_datatable)
            ' The Rows.Count test guards the Rows(0) access below, so a missing id changes nothing
            ' instead of raising an exception.
            If Not IsNothing(_datatable) And _datatable.Rows.Count > 0 Then
                With _datatable.Rows(0)
                    ' Only the first row is read if several share the id.
                    Id = .Item("id").ToString.Trim
                    Descripcio = .Item("descripcio").ToString.Trim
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
