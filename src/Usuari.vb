Imports System.Data
Imports System.Data.SqlClient

Public Class Usuari
    Inherits BBDD
    '**************************
    'ATRIBUTS I PROPIETATS DE LA CLASSE
    '**************************
    Private _Id As String
    ''' <summary>
    ''' The id is also the salt for the password hash, so it must be set before Contrasenya, and
    ''' changing it later leaves a stored hash that no longer matches what Xifra produces for that
    ''' id.
    ''' </summary>
    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property
    Private _Nom As String
    Public Property Nom As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            _Nom = value
        End Set
    End Property
    Private _Cognom1 As String
    Public Property Cognom1 As String
        Get
            Return _Cognom1
        End Get
        Set(ByVal value As String)
            _Cognom1 = value
        End Set
    End Property
    Private _Cognom2 As String
    Public Property Cognom2 As String
        Get
            Return _Cognom2
        End Get
        Set(ByVal value As String)
            _Cognom2 = value
        End Set
    End Property
    Private _grupProfessional As Short
    ''' <summary>
    ''' ToString turns 0 to 3 into a label in brackets; any other value gives an empty label.
    ''' </summary>
    Public Property GrupProfessional As Short
        Get
            Return _grupProfessional
        End Get
        Set(ByVal value As Short)
            _grupProfessional = value
        End Set
    End Property
    Private _contrasenya As String
    ''' <summary>
    ''' Holds the password as the table keeps it: a value set here is stored as its hash, salted
    ''' with Id, so Id must be set first. Loading a user copies the stored hash as it is.
    ''' </summary>
    Public Property Contrasenya As String
        Get
            Return _contrasenya
        End Get
        Set(ByVal value As String)
            ' Each assignment hashes the value again, so giving the setter a hash that is already
            ' stored would hash it twice; the loading methods write _contrasenya directly for that
            ' reason.
            _contrasenya = Xifra(Id, value)
        End Set
    End Property
    Private _Nou As Boolean
    ''' <summary>
    ''' AddUsuari uses this flag to choose between INSERT and UPDATE; it is True after construction
    ''' and becomes False after a load or a committed save.
    ''' </summary>
    Public Property Nou As Boolean
        Get
            Return _Nou
        End Get
        Set(ByVal value As Boolean)
            _Nou = value
        End Set
    End Property

    '**************************
    'CONSTRUCTORS
    '**************************
    Public Sub New(SelId As String, SelNom As String, SelCognom1 As String, SelCognom2 As String, SelGrupProfessional As Short, SelContrasenya As String)
        ' Id is assigned before Contrasenya so that the password setter salts the hash with this
        ' id rather than with Nothing.
        Id = SelId
        Nom = SelNom
        Cognom1 = SelCognom1
        Cognom2 = SelCognom2
        GrupProfessional = SelGrupProfessional
        Contrasenya = SelContrasenya
        Nou = True
    End Sub
    ''' <summary>
    ''' Leaves the strings as Nothing and the group as 0, so until a load, ToString labels the user
    ''' "(Administratiu)".
    ''' </summary>
    Public Sub New()
        Nou = True
    End Sub
    '**************************
    'MÈTODES PRIVATS
    '**************************
    ''' <summary>
    ''' PBKDF2 (SHA-256) hash of a password, salted with the user's id. An empty password stays "",
    ''' which StringToSQLNull stores as NULL.
    ''' </summary>
    Private Shared Function Xifra(SelId As String, SelContrasenya As String) As String
        ' In VB, Nothing = "" is True, so a null password also returns "" without being hashed.
        If SelContrasenya = "" Then Return ""
        ' The salt is a fixed prefix plus the id. The same password under two different ids
        ' therefore gives two different hashes.
        Dim sal As Byte() = Text.Encoding.UTF8.GetBytes("FensaDex:" & SelId)
        ' 600000 iterations make every set or check deliberately slow. The 32-byte key always
        ' encodes to 44 Base64 characters, ending in one "=".
        Return Convert.ToBase64String(Security.Cryptography.Rfc2898DeriveBytes.Pbkdf2(SelContrasenya, sal, 600000, Security.Cryptography.HashAlgorithmName.SHA256, 32))
    End Function

    '**************************
    'MÈTODES PÚBLICS
    '**************************
    Public Sub GetUsuari(SelIdUsuari As String)
        ' Fills this instance from the row with the given id. Fill opens and closes the connection
        ' itself, so no explicit Open is needed here.
        Dim dataAdapter As New SqlDataAdapter()
        Dim sqlCommand As New SqlCommand()
        Dim dataTable As DataTable
        Dim dataRow As DataRow
        Dim conn As SqlConnection = GetSqlConnection()
        Try
            sqlCommand.CommandText = "SELECT * FROM Usuari WHERE id = @IDUSUARI"
            sqlCommand.Parameters.AddWithValue("@IDUSUARI", SelIdUsuari)
            sqlCommand.Connection = conn
            dataTable = New DataTable()
            dataAdapter.SelectCommand = sqlCommand
            dataAdapter.Fill(dataTable)
            ' A DataTable created just above is never Nothing. If no row matches, Rows(0) throws,
            ' the Catch shows the message, and the properties keep their earlier values.
            If Not IsNothing(dataTable) Then
                dataRow = dataTable.Rows(0)
                Id = dataRow.Item("id").ToString.Trim
                Nom = dataRow.Item("nom").ToString.Trim
                Cognom1 = dataRow.Item("cognom1").ToString.Trim
                Cognom2 = dataRow.Item("cognom2").ToString.Trim
                ' The trimmed text becomes a Short by implicit conversion; a non-numeric value
                ' throws and goes to the Catch.
                GrupProfessional = dataRow.Item("grupProfesional").ToString.Trim
                ' The stored hash is copied through the field, bypassing the setter, so it is not
                ' hashed a second time.
                _contrasenya = dataRow.Item("contrasenya").ToString.Trim
                Nou = False
                dataRow = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message)

        Finally
            conn.Close()
            dataAdapter = Nothing
            conn = Nothing
            sqlCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Saves the user inside one transaction. It returns True after a commit, and False after a
    ''' rollback, once the error message has been shown.
    ''' </summary>
    Public Function AddUsuari() As Boolean
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As SqlConnection
        Dim sqlTransaction As SqlTransaction = Nothing

        sqlConnection = GetSqlConnection()
        Try
            sqlConnection.Open()
            'Inicia la transacció
            sqlTransaction = sqlConnection.BeginTransaction()
            'Defineix la comanda amb la connexió i transacció actuals
            With sqlCommand
                If Nou Then
                    .CommandText = "INSERT INTO Usuari (id,nom,cognom1,cognom2,grupProfesional,contrasenya) VALUES (@ID,@NOM,@COGNOM1,@COGNOM2,@GRUPPROFESIONAL,@CONTRASENYA)"
                Else
                    .CommandText = "UPDATE Usuari SET nom=@NOM, cognom1=@COGNOM1, cognom2=@COGNOM2,grupProfesional=@GRUPPROFESIONAL, contrasenya=@CONTRASENYA WHERE id = @ID"
                End If

                .Connection = sqlConnection
                ' The same parameter set serves both statements: @ID is a value in the INSERT and
                ' the key in the UPDATE's WHERE.
                .Parameters.AddWithValue("@ID", StringToSQLNull(Id))
                .Parameters.AddWithValue("@NOM", StringToSQLNull(Nom))
                .Parameters.AddWithValue("@COGNOM1", StringToSQLNull(Cognom1))
                .Parameters.AddWithValue("@COGNOM2", StringToSQLNull(Cognom2))
                ' The group is passed as is, without StringToSQLNull, so a group of 0 is stored as
                ' 0 rather than as NULL.
                .Parameters.AddWithValue("@GRUPPROFESIONAL", GrupProfessional)
                ' The getter returns the hash already held, so saving never hashes the password
                ' again.
                .Parameters.AddWithValue("@CONTRASENYA", StringToSQLNull(Contrasenya))
                .Transaction = sqlTransaction
            End With
            'Executa la comanda
            sqlCommand.ExecuteNonQuery()
            'Confirma la transacció
            sqlTransaction.Commit()
            ' Only a successful commit clears the flag, so a later call on the same object runs
            ' the UPDATE.
            Nou = False
        Catch ex As Exception
            'Es desfà la transacció en cas d'error'
            If sqlTransaction IsNot Nothing Then
                ' If Open or BeginTransaction failed, no transaction exists and nothing is rolled
                ' back.
                sqlTransaction.Rollback()
            End If
            MsgBox(ex.Message)
            Return False
        Finally
            sqlConnection.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checks a login by hashing the given password with the given id as salt and matching both id
    ''' and hash in SQL. It returns a new loaded Usuari and leaves this instance untouched; it
    ''' returns Nothing when no row matches or on error.
    ''' </summary>
    Public Function ComprovaUsuari(SelIdUsuari As String, SelContrasenya As String) As Usuari
        Dim dataAdapter As New SqlDataAdapter()
        Dim sqlCommand As New SqlCommand()
        Dim sql As String
        Dim dataTable As DataTable
        Dim dataRow As DataRow
        Dim conn As SqlConnection = GetSqlConnection()
        Dim NouUsuari As New Usuari
        Try
            sql = "SELECT * FROM Usuari"
            sql &= " WHERE id=@ID AND contrasenya=@CONTRASENYA"
            sqlCommand.CommandText = sql
            sqlCommand.Parameters.AddWithValue("@ID", SelIdUsuari)
            ' The candidate must go through the same Xifra as the stored value; comparing plain
            ' text would never match the stored hash.
            sqlCommand.Parameters.AddWithValue("@CONTRASENYA", Xifra(SelIdUsuari, SelContrasenya))
            sqlCommand.Connection = conn
            dataTable = New DataTable()
            dataAdapter.SelectCommand = sqlCommand
            dataAdapter.Fill(dataTable)
            ' No row means a wrong code or password.
            If dataTable.Rows.Count = 0 Then Return Nothing
            If Not IsNothing(dataTable) Then
                dataRow = dataTable.Rows(0)
                NouUsuari.Id = dataRow.Item("id").ToString.Trim
                NouUsuari.Nom = dataRow.Item("nom").ToString.Trim
                NouUsuari.Cognom1 = dataRow.Item("cognom1").ToString.Trim
                NouUsuari.Cognom2 = dataRow.Item("cognom2").ToString.Trim
                NouUsuari.GrupProfessional = dataRow.Item("grupProfesional").ToString.Trim
                ' The field is written directly here too, because the Contrasenya setter would
                ' hash the stored hash.
                NouUsuari._contrasenya = dataRow.Item("contrasenya").ToString.Trim
                NouUsuari.Nou = False
                dataRow = Nothing
            End If
            Return NouUsuari
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing

        Finally
            conn.Close()
            dataAdapter = Nothing
            conn = Nothing
            sqlCommand = Nothing
        End Try

    End Function
    Public Overrides Function ToString() As String
        ' The label depends only on the group, e.g. 2 gives "Nom Cognom1 Cognom2 (Metge)"; an
        ' unmapped group leaves the label empty and the text ends in a space.
        Dim GrupProfesional As String = ""
        Select Case _grupProfessional
            Case 0
                GrupProfesional = "(Administratiu)"
            Case 1
                GrupProfesional = "(Infermeria)"
            Case 2
                GrupProfesional = "(Metge)"
            Case 3
                GrupProfesional = "(Administrador)"
        End Select
        Return Nom & " " & Cognom1 & " " & Cognom2 & " " & GrupProfesional
    End Function
    '**************************
    'MÈTODES ESTÀTICS
    '**************************
End Class
