' STAND-IN for Microsoft SQL Server: the database side. The data lives in SQLite; each T-SQL
' statement runs there after the small translation that FensaDex's SQL and its script need. The
' script's scalar functions are expanded in place and its procedures run statement by statement.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' What one statement gave back: its columns and rows, or the rows it touched.
''' </summary>
Public Class Resultat
    Public Noms As New List(Of String)
    Public Tipus As New List(Of String)
    Public Files As New List(Of Object())
    Public Comptador As Integer
    Public Ordre As UShort
    Public ReadOnly Property TeFiles As Boolean
        Get
            Return Noms.Count > 0
        End Get
    End Property
End Class

Public Class BaseDades

    Private Class Funcio
        Public Parametres As New List(Of String)
        Public Cos As List(Of String)
    End Class

    Private ReadOnly _Fitxer As String
    Private ReadOnly _Funcions As New Dictionary(Of String, Funcio)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _Procediments As New Dictionary(Of String, Funcio)(StringComparer.OrdinalIgnoreCase)

    Public Const FormatData As String = "yyyy-MM-dd HH:mm:ss.fff"
    ' CONVERT styles: dd/mm/yyyy, hh:mi:ss and yyyymmdd.
    Private Shared ReadOnly Estils As New Dictionary(Of String, String) From {{"103", "%d/%m/%Y"}, {"108", "%H:%M:%S"}, {"112", "%Y%m%d"}}

    ''' <summary>
    ''' Opens the database file, creating it from the script when it does not exist. The script's
    ''' functions and procedures are read on every start.
    ''' </summary>
    Public Sub New(ByVal SelFitxer As String, ByVal SelScript As String)
        _Fitxer = SelFitxer
        Dim nova = Not File.Exists(SelFitxer)
        Using cnn = Connecta()
            If nova Then Executa(cnn, "PRAGMA journal_mode=WAL", Nothing)
            For Each lot In File.ReadAllText(SelScript).Split({vbLf & "GO" & vbLf, vbLf & "GO" & vbCrLf}, StringSplitOptions.None)
                Dim t = Tokens(lot)
                If t.Count = 0 Then Continue For
                If t(0).ToUpperInvariant = "CREATE" AndAlso t(1).ToUpperInvariant = "FUNCTION" Then
                    DefineixFuncio(t)
                ElseIf t(0).ToUpperInvariant = "CREATE" AndAlso t(1).ToUpperInvariant.StartsWith("PROC") Then
                    DefineixProcediment(t)
                ElseIf nova Then
                    For Each sentencia In Sentencies(t)
                        ExecutaTokens(cnn, sentencia, Nothing)
                    Next
                End If
            Next
        End Using
    End Sub

    Public Function Connecta() As SqliteConnection
        Dim cnn As New SqliteConnection("Data Source=" & _Fitxer)
        cnn.Open()
        Return cnn
    End Function

    '**************************
    'SCRIPT
    '**************************
    Private Shared Function SenseDbo(ByVal t As List(Of String)) As List(Of String)
        Dim r As New List(Of String)
        For i = 0 To t.Count - 1
            If t(i).ToUpperInvariant = "DBO" AndAlso i + 1 < t.Count AndAlso t(i + 1) = "." Then
                i += 1
            Else
                r.Add(t(i))
            End If
        Next
        Return r
    End Function

    ' CREATE FUNCTION nom (@p tipus, ...) RETURNS tipus AS BEGIN RETURN expressió END
    Private Sub DefineixFuncio(ByVal t As List(Of String))
        t = SenseDbo(t)
        Dim f As New Funcio
        Dim fi As Integer
        For Each arg In Arguments(t, 3, fi)
            f.Parametres.Add(arg(0))
        Next
        Dim inici = t.FindIndex(Function(x) x.ToUpperInvariant = "RETURN") + 1
        ' Only the tokens between the first RETURN and the last END are kept, as one expression;
        ' SQL Server also takes functions with several statements, which this stub can't put in
        ' place.
        f.Cos = t.GetRange(inici, t.FindLastIndex(Function(x) x.ToUpperInvariant = "END") - inici)
        _Funcions(t(2)) = f
    End Sub

    ' CREATE PROCEDURE nom @p tipus, ... AS BEGIN sentència; ... END
    Private Sub DefineixProcediment(ByVal t As List(Of String))
        t = SenseDbo(t)
        Dim f As New Funcio
        Dim fiParametres = t.FindIndex(Function(x) x.ToUpperInvariant = "AS")
        For i = 3 To fiParametres - 1
            If t(i).StartsWith("@") Then f.Parametres.Add(t(i))
        Next
        Dim cos = t.GetRange(fiParametres + 1, t.Count - fiParametres - 1)
        If cos(0).ToUpperInvariant = "BEGIN" Then cos = cos.GetRange(1, cos.FindLastIndex(Function(x) x.ToUpperInvariant = "END") - 1)
        f.Cos = cos
        _Procediments(t(2)) = f
    End Sub

    Public Function EsProcediment(ByVal SelNom As String) As Boolean
        Return _Procediments.ContainsKey(NetejaNom(SelNom))
    End Function

    Private Shared Function NetejaNom(ByVal SelNom As String) As String
        SelNom = SelNom.Replace("[", "").Replace("]", "")
        Return If(SelNom.ToUpperInvariant.StartsWith("DBO."), SelNom.Substring(4), SelNom)
    End Function

    '**************************
    'EXECUCIÓ
    '**************************

    ''' <summary>
    ''' Runs a batch of statements separated by ';' with the given parameters.
    ''' </summary>
    Public Function Executa(ByVal cnn As SqliteConnection, ByVal SelSql As String, ByVal SelValors As IDictionary(Of String, Object)) As List(Of Resultat)
        ' Statements are split only at ';', unlike SQL Server, which also takes statements
        ' separated by nothing but blanks; here two such statements would go to SQLite as one
        ' command.
        Return Sentencies(Tokens(SelSql)).Select(Function(s) ExecutaTokens(cnn, s, SelValors)).ToList()
    End Function

    ''' <summary>
    ''' Runs a procedure of the script statement by statement. Its variables start as the given
    ''' parameters, and SELECT @var = … sets one; the caller reads the OUTPUT ones back from SelValors.
    ''' </summary>
    Public Function ExecutaProcediment(ByVal cnn As SqliteConnection, ByVal SelNom As String, ByVal SelValors As IDictionary(Of String, Object)) As List(Of Resultat)
        Dim proc = _Procediments(NetejaNom(SelNom))
        For Each p In proc.Parametres
            ' A parameter the caller leaves out becomes NULL here, and no default in the script is
            ' read; SQL Server uses the default and raises an error when there is none.
            If Not SelValors.ContainsKey(p) Then SelValors(p) = DBNull.Value
        Next
        Dim resultats As New List(Of Resultat)
        For Each sentencia In Sentencies(proc.Cos)
            If sentencia.Count > 3 AndAlso sentencia(0).ToUpperInvariant = "SELECT" AndAlso sentencia(1).StartsWith("@") AndAlso sentencia(2) = "=" Then
                Dim consulta As New List(Of String) From {"SELECT"}
                consulta.AddRange(sentencia.Skip(3))
                Dim r = ExecutaTokens(cnn, consulta, SelValors)
                If r.Files.Count > 0 Then SelValors(sentencia(1)) = r.Files.Last()(0)
                resultats.Add(New Resultat With {.Ordre = r.Ordre})
            Else
                resultats.Add(ExecutaTokens(cnn, sentencia, SelValors))
            End If
        Next
        Return resultats
    End Function

    Private Function ExecutaTokens(ByVal cnn As SqliteConnection, ByVal t As List(Of String), ByVal SelValors As IDictionary(Of String, Object)) As Resultat
        Dim usats As New List(Of String)
        Dim resultat As New Resultat
        Select Case t(0).ToUpperInvariant
            Case "SELECT" : resultat.Ordre = &HC1
            Case "INSERT" : resultat.Ordre = &HC3
            Case "DELETE" : resultat.Ordre = &HC4
            Case "UPDATE" : resultat.Ordre = &HC5
        End Select
        Using cmd = cnn.CreateCommand()
            cmd.CommandText = String.Join(" ", Tradueix(t, SelValors, usats))
            For Each nom In usats.Distinct()
                If SelValors Is Nothing OrElse Not SelValors.ContainsKey(nom) Then
                    Throw New InvalidOperationException("The parameterized query expects the parameter '" & nom & "', which was not supplied.")
                End If
                Dim valor = SelValors(nom)
                If TypeOf valor Is Date Then valor = CDate(valor).ToString(FormatData, CultureInfo.InvariantCulture)
                cmd.Parameters.AddWithValue(nom, If(valor, DBNull.Value))
            Next
            Using lector = cmd.ExecuteReader()
                For i = 0 To lector.FieldCount - 1
                    resultat.Noms.Add(lector.GetName(i))
                    resultat.Tipus.Add(lector.GetDataTypeName(i).ToUpperInvariant)
                Next
                While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    resultat.Files.Add(fila)
                End While
                resultat.Comptador = If(resultat.TeFiles, resultat.Files.Count, Math.Max(lector.RecordsAffected, 0))
            End Using
        End Using
        Return resultat
    End Function

    '**************************
    'TRADUCCIÓ
    '**************************

    ''' <summary>
    ''' Splits T-SQL into tokens: strings (N'' loses its N), numbers, names, @parameters and
    ''' operators. Comments and blanks go.
    ''' </summary>
    Public Shared Function Tokens(ByVal SelSql As String) As List(Of String)
        Dim r As New List(Of String)
        Dim i = 0
        While i < SelSql.Length
            Dim c = SelSql(i)
            Dim inici = i
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso i + 1 < SelSql.Length AndAlso SelSql(i + 1) = "-"c Then
                While i < SelSql.Length AndAlso SelSql(i) <> vbLf
                    i += 1
                End While
                Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < SelSql.Length AndAlso SelSql(i + 1) = "'"c) Then
                If c <> "'"c Then inici += 1 : i += 1
                i += 1
                While i < SelSql.Length AndAlso Not (SelSql(i) = "'"c AndAlso (i + 1 >= SelSql.Length OrElse SelSql(i + 1) <> "'"c))
                    i += If(SelSql(i) = "'"c, 2, 1)
                End While
                i += 1
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "@"c OrElse c = "_"c Then
                While i < SelSql.Length AndAlso (Char.IsLetterOrDigit(SelSql(i)) OrElse SelSql(i) = "@"c OrElse SelSql(i) = "_"c)
                    i += 1
                End While
            ElseIf i + 1 < SelSql.Length AndAlso {"<>", "<=", ">=", "!="}.Contains(SelSql.Substring(i, 2)) Then
                i += 2
            Else
                i += 1
            End If
            r.Add(SelSql.Substring(inici, i - inici))
        End While
        Return r
    End Function

    Private Shared Function Sentencies(ByVal t As List(Of String)) As List(Of List(Of String))
        Dim r As New List(Of List(Of String)) From {New List(Of String)}
        For Each tk In t
            If tk = ";" Then r.Add(New List(Of String)) Else r.Last().Add(tk)
        Next
        Return r.Where(Function(s) s.Count > 0).ToList()
    End Function

    ''' <summary>
    ''' The arguments of the call whose '(' is at t(SelInici), split at its top-level commas; SelFi
    ''' gets the index of its ')'.
    ''' </summary>
    Private Shared Function Arguments(ByVal t As List(Of String), ByVal SelInici As Integer, ByRef SelFi As Integer) As List(Of List(Of String))
        Dim r As New List(Of List(Of String)) From {New List(Of String)}
        Dim nivell = 0
        For i = SelInici To t.Count - 1
            If t(i) = "(" Then nivell += 1
            If t(i) = ")" Then nivell -= 1
            If nivell = 0 Then
                SelFi = i
                Exit For
            End If
            If i = SelInici Then Continue For
            If nivell = 1 AndAlso t(i) = "," Then r.Add(New List(Of String)) Else r.Last().Add(t(i))
        Next
        Return r
    End Function

    Private Shared Function EsText(ByVal tk As String, ByVal SelValors As IDictionary(Of String, Object)) As Boolean
        Return tk.StartsWith("'") OrElse (tk.StartsWith("@") AndAlso SelValors IsNot Nothing AndAlso SelValors.ContainsKey(tk) AndAlso TypeOf SelValors(tk) Is String)
    End Function

    ''' <summary>
    ''' Rewrites T-SQL tokens for SQLite: dbo. goes, the script's functions are put in place with
    ''' their arguments, CONVERT with styles 103, 108 and 112 becomes strftime, GETDATE() and
    ''' DATEDIFF(MINUTE) become SQLite's date functions, TOP n becomes LIMIT n, and + between
    ''' strings becomes ||. SelUsats gets the @parameters that stay.
    ''' </summary>
    Private Function Tradueix(ByVal t As List(Of String), ByVal SelValors As IDictionary(Of String, Object), ByVal SelUsats As List(Of String)) As List(Of String)
        t = SenseDbo(t)
        Dim r As New List(Of String)
        Dim limits As New Dictionary(Of Integer, String)
        Dim nivell = 0
        Dim darrerText = False
        Dim i = 0
        While i < t.Count
            Dim tk = t(i)
            Dim up = tk.ToUpperInvariant
            Dim crida = i + 1 < t.Count AndAlso t(i + 1) = "("
            Dim fi As Integer
            Dim text = False
            If crida AndAlso _Funcions.ContainsKey(tk) Then
                Dim f = _Funcions(tk)
                Dim args = Arguments(t, i + 1, fi)
                Dim cos As New List(Of String) From {"("}
                For Each c In f.Cos
                    Dim n = f.Parametres.FindIndex(Function(p) p.Equals(c, StringComparison.OrdinalIgnoreCase))
                    If n >= 0 Then cos.Add("(") : cos.AddRange(args(n)) : cos.Add(")") Else cos.Add(c)
                Next
                cos.Add(")")
                r.AddRange(Tradueix(cos, SelValors, SelUsats))
                i = fi
            ElseIf crida AndAlso up = "CONVERT" Then
                Dim args = Arguments(t, i + 1, fi)
                Dim tipus = String.Join("", args(0))
                Dim expr = String.Join(" ", Tradueix(args(1), SelValors, SelUsats))
                Dim mida = New String(tipus.Where(AddressOf Char.IsDigit).ToArray())
                text = tipus.ToUpperInvariant.Contains("CHAR")
                If args.Count > 2 Then
                    ' Only styles 103, 108 and 112 are known: any other makes the Estils lookup
                    ' throw, where SQL Server takes many more. The style is applied through
                    ' strftime whatever the source type.
                    r.Add($"substr(strftime('{Estils(args(2)(0))}', {expr}), 1, {If(mida = "", "100", mida)})")
                Else
                    r.Add($"CAST({expr} AS {tipus})")
                End If
                i = fi
            ElseIf crida AndAlso up = "GETDATE" Then
                r.Add("strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')")
                i += 2
            ElseIf crida AndAlso up = "DATEDIFF" Then
                ' Minute boundaries crossed, as SQL Server counts them.
                Dim args = Arguments(t, i + 1, fi)
                Dim a = String.Join(" ", Tradueix(args(1), SelValors, SelUsats))
                Dim b = String.Join(" ", Tradueix(args(2), SelValors, SelUsats))
                ' The datepart in args(0) is ignored, so every DATEDIFF counts minutes here,
                ' unlike SQL Server, which counts the part it is given; e.g. 10:59:59 to 11:00:01
                ' truncates to 10:59 and 11:00 and gives 1.
                r.Add($"CAST(round((julianday(strftime('%Y-%m-%d %H:%M', {b})) - julianday(strftime('%Y-%m-%d %H:%M', {a}))) * 1440) AS INTEGER)")
                i = fi
            ElseIf up = "TOP" Then
                limits(nivell) = t(i + 1)
                i += 1
            ElseIf tk = "+" Then
                Dim seguent = If(i + 1 < t.Count, t(i + 1), "")
                Dim textSeguent = EsText(seguent, SelValors) OrElse
                    (seguent.ToUpperInvariant = "CONVERT" AndAlso t(i + 3).ToUpperInvariant.Contains("CHAR"))
                r.Add(If(darrerText OrElse textSeguent, "||", "+"))
                text = darrerText
            ElseIf tk = ")" AndAlso limits.ContainsKey(nivell) Then
                r.Add("LIMIT " & limits(nivell))
                limits.Remove(nivell)
                r.Add(tk)
                nivell -= 1
            ElseIf up = "MAX" AndAlso i > 0 AndAlso t(i - 1) = "(" AndAlso i + 1 < t.Count AndAlso t(i + 1) = ")" Then
                r.Add("-1")
            Else
                If tk = "(" Then nivell += 1
                If tk = ")" Then nivell -= 1
                If tk.StartsWith("@") Then SelUsats.Add(tk)
                text = EsText(tk, SelValors)
                r.Add(tk)
            End If
            darrerText = text
            i += 1
        End While
        If limits.ContainsKey(0) Then r.Add("LIMIT " & limits(0))
        Return r
    End Function

End Class
