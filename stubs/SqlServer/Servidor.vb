' STAND-IN for Microsoft SQL Server, which can't be had on these machines. It listens on localhost
' and speaks the part of TDS 7.4 that System.Data.SqlClient 4.8 uses: PRELOGIN (no encryption),
' LOGIN7 (any login is taken), SQL batches, RPC (sp_executesql and the script's procedures),
' transaction-manager requests and the reset of pooled connections. BaseDades runs the SQL.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Class Servidor
    Private ReadOnly _Base As BaseDades
    Private ReadOnly _Escoltes As New List(Of TcpListener)

    ''' <summary>
    ''' Opens (or creates from the script) the database file and listens on 127.0.0.1 and ::1, as
    ''' localhost may be either.
    ''' </summary>
    Public Sub New(ByVal SelFitxer As String, ByVal SelScript As String, Optional ByVal SelPort As Integer = 1433)
        _Base = New BaseDades(SelFitxer, SelScript)
        For Each adreca In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Dim escolta As New TcpListener(adreca, SelPort)
            Try
                escolta.Start()
            Catch ex As SocketException When adreca.Equals(IPAddress.IPv6Loopback)
                ' This machine has no IPv6 loopback, so localhost is 127.0.0.1 alone.
                Exit For
            End Try
            _Escoltes.Add(escolta)
            Dim fil As New Thread(Sub() Accepta(escolta)) With {.IsBackground = True}
            fil.Start()
        Next
    End Sub

    Private Sub Accepta(ByVal escolta As TcpListener)
        Try
            Do
                Dim sessio As New Sessio(escolta.AcceptTcpClient(), _Base)
                Dim fil As New Thread(AddressOf sessio.Atén) With {.IsBackground = True}
                fil.Start()
            Loop
        Catch ex As SocketException
        End Try
    End Sub

    Public Sub Atura()
        For Each escolta In _Escoltes
            escolta.Stop()
        Next
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim fitxer = If(args.Length > 0, args(0), "FensaDex.db")
        Dim script = If(args.Length > 1, args(1), Path.Combine(AppContext.BaseDirectory, "FensaDex.sql"))
        Dim servidor As New Servidor(fitxer, script)
        Console.WriteLine("SQL Server (stand-in) a localhost:1433, base de dades " & Path.GetFullPath(fitxer))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class

''' <summary>
''' A TDS data type: its token byte and its length (for NVARCHAR the maximum in bytes, &HFFFF for
''' the PLP form of NVARCHAR(MAX)).
''' </summary>
Friend Class TipusTds
    Public Codi As Byte
    Public Mida As Integer
    Private Shared ReadOnly Collacio As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Dia0 As New Date(1900, 1, 1)

    Public Sub New(ByVal SelCodi As Byte, ByVal SelMida As Integer)
        Codi = SelCodi
        Mida = SelMida
    End Sub

    Private ReadOnly Property EsText As Boolean
        Get
            Return Codi = &HE7
        End Get
    End Property

    ''' <summary>
    ''' The type of a result column, from its declared type or else from its values.
    ''' </summary>
    Public Shared Function DeColumna(ByVal SelDeclarat As String, ByVal SelValors As IEnumerable(Of Object)) As TipusTds
        Dim valor = SelValors.FirstOrDefault(Function(v) Not IsDBNull(v))
        If SelDeclarat.StartsWith("SMALLINT") Then Return New TipusTds(&H26, 2)
        If SelDeclarat.StartsWith("INT") AndAlso SelDeclarat <> "INTEGER" Then Return New TipusTds(&H26, 4)
        If SelDeclarat.StartsWith("DATETIME") Then Return New TipusTds(&H6F, 8)
        If {"INTEGER", "REAL", "TEXT", "BLOB"}.Contains(SelDeclarat) Then
            ' An INTEGER column is sent as INT when all its values fit in 32 bits and as BIGINT
            ' otherwise, so its type can change from one result to the next; SQL Server always
            ' reports the declared type.
            If TypeOf valor Is Long Then Return New TipusTds(&H26, If(SelValors.All(Function(v) IsDBNull(v) OrElse Math.Abs(CLng(v)) <= Integer.MaxValue), 4, 8))
        End If
        ' Any other column, REAL values included, goes out as NVARCHAR in the fixed collation,
        ' with numbers turned to text; SQL Server would send a float column as float.
        Return New TipusTds(&HE7, If(SelValors.Any(Function(v) TypeOf v Is String AndAlso CStr(v).Length > 4000), &HFFFF, 8000))
    End Function

    Public Shared Function Llegeix(ByVal d As Byte(), ByRef p As Integer) As TipusTds
        Dim codi = d(p)
        Select Case codi
            Case &H26, &H6F
                p += 2
                Return New TipusTds(codi, d(p - 1))
            Case &HE7
                p += 8
                Return New TipusTds(codi, BitConverter.ToUInt16(d, p - 7))
        End Select
        ' Parameters of any type but INTN, DATETIMN and NVARCHAR are refused, where SQL Server
        ' takes every TDS type.
        Throw New NotSupportedException("Tipus TDS no suportat: " & codi)
    End Function

    Public Function LlegeixValor(ByVal d As Byte(), ByRef p As Integer) As Object
        If EsText Then
            Dim bytes As Byte()
            If Mida = &HFFFF Then
                Dim total = BitConverter.ToUInt64(d, p)
                p += 8
                If total = ULong.MaxValue Then Return DBNull.Value
                Dim ms As New MemoryStream
                Do
                    Dim tros = CInt(BitConverter.ToUInt32(d, p))
                    p += 4
                    If tros = 0 Then Exit Do
                    ms.Write(d, p, tros)
                    p += tros
                Loop
                bytes = ms.ToArray()
            Else
                Dim llargada = BitConverter.ToUInt16(d, p)
                p += 2
                If llargada = &HFFFF Then Return DBNull.Value
                bytes = d.Skip(p).Take(llargada).ToArray()
                p += llargada
            End If
            Return Encoding.Unicode.GetString(bytes)
        End If
        Dim n = d(p)
        p += 1 + n
        If n = 0 Then Return DBNull.Value
        Dim q = p - n
        If Codi = &H6F Then Return Dia0.AddDays(BitConverter.ToInt32(d, q)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, q + 4) * 10 / 3.0))
        Select Case n
            Case 1 : Return CShort(d(q))
            Case 2 : Return BitConverter.ToInt16(d, q)
            Case 4 : Return BitConverter.ToInt32(d, q)
        End Select
        Return BitConverter.ToInt64(d, q)
    End Function

    Public Sub Escriu(ByVal w As BinaryWriter)
        w.Write(Codi)
        If EsText Then
            w.Write(CUShort(Mida))
            w.Write(Collacio)
        Else
            w.Write(CByte(Mida))
        End If
    End Sub

    Public Sub EscriuValor(ByVal w As BinaryWriter, ByVal valor As Object)
        If EsText Then
            Dim bytes = If(IsDBNull(valor), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(valor, CultureInfo.InvariantCulture)))
            If Mida = &HFFFF Then
                If bytes Is Nothing Then
                    w.Write(ULong.MaxValue)
                Else
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                    w.Write(0)
                End If
            ElseIf bytes Is Nothing Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
            End If
            Exit Sub
        End If
        If IsDBNull(valor) Then
            w.Write(CByte(0))
            Exit Sub
        End If
        w.Write(CByte(Mida))
        If Codi = &H6F Then
            Dim data = If(TypeOf valor Is String, Date.Parse(CStr(valor), CultureInfo.InvariantCulture), CDate(valor))
            w.Write((data.Date - Dia0).Days)
            w.Write(CUInt(Math.Round(data.TimeOfDay.TotalMilliseconds * 0.3)))
            Exit Sub
        End If
        Select Case Mida
            Case 1 : w.Write(CByte(valor))
            Case 2 : w.Write(CShort(valor))
            Case 4 : w.Write(CInt(valor))
            Case Else : w.Write(CLng(valor))
        End Select
    End Sub
End Class

''' <summary>
''' The tokens of one answer, sent as packets of tabular result.
''' </summary>
Friend Class Resposta
    Private ReadOnly _Dades As New MemoryStream
    Public ReadOnly W As New BinaryWriter(_Dades, Encoding.Unicode)

    Private Sub Text(ByVal SelText As String, ByVal SelLlarg As Boolean)
        If SelLlarg Then W.Write(CUShort(SelText.Length)) Else W.Write(CByte(SelText.Length))
        W.Write(Encoding.Unicode.GetBytes(SelText))
    End Sub

    Public Sub EnvChange(ByVal SelTipus As Byte, ByVal SelNou As Byte(), ByVal SelVell As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + SelNou.Length + SelVell.Length))
        W.Write(SelTipus)
        W.Write(SelNou)
        W.Write(SelVell)
    End Sub

    Public Shared Function BVarChar(ByVal SelText As String) As Byte()
        Return New Byte() {CByte(SelText.Length)}.Concat(Encoding.Unicode.GetBytes(SelText)).ToArray()
    End Function

    Public Sub LoginAck()
        Dim nom = "Microsoft SQL Server"
        W.Write(CByte(&HAD))
        W.Write(CUShort(1 + 4 + 1 + nom.Length * 2 + 4))
        W.Write(CByte(1))
        W.Write(New Byte() {&H74, 0, 0, 4, CByte(nom.Length)})
        W.Write(Encoding.Unicode.GetBytes(nom))
        W.Write(New Byte() {15, 0, 7, &HD0})
    End Sub

    Public Sub Done(ByVal SelToken As Byte, ByVal SelEstat As UShort, ByVal SelOrdre As UShort, ByVal SelFiles As Long)
        W.Write(SelToken)
        W.Write(SelEstat)
        W.Write(SelOrdre)
        W.Write(SelFiles)
    End Sub

    Public Sub ErrorSql(ByVal SelNumero As Integer, ByVal SelClasse As Byte, ByVal SelMissatge As String)
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + SelMissatge.Length * 2 + 1 + 1 + 4))
        W.Write(SelNumero)
        W.Write(CByte(1))
        W.Write(SelClasse)
        Text(SelMissatge, True)
        W.Write(CByte(0))
        W.Write(CByte(0))
        W.Write(1)
    End Sub

    Public Sub Files(ByVal r As Resultat)
        Dim tipus As New List(Of TipusTds)
        W.Write(CByte(&H81))
        W.Write(CUShort(r.Noms.Count))
        For c = 0 To r.Noms.Count - 1
            Dim columna = c
            tipus.Add(TipusTds.DeColumna(r.Tipus(c), r.Files.Select(Function(f) f(columna))))
            W.Write(0)
            W.Write(CUShort(1))
            tipus(c).Escriu(W)
            Text(r.Noms(c), False)
        Next
        For Each fila In r.Files
            W.Write(CByte(&HD1))
            For c = 0 To fila.Length - 1
                tipus(c).EscriuValor(W, fila(c))
            Next
        Next
    End Sub

    Public Sub ReturnValue(ByVal SelOrdinal As Integer, ByVal SelNom As String, ByVal SelTipus As TipusTds, ByVal SelValor As Object)
        W.Write(CByte(&HAC))
        W.Write(CUShort(SelOrdinal))
        Text(SelNom, False)
        W.Write(CByte(1))
        W.Write(0)
        W.Write(CUShort(1))
        SelTipus.Escriu(W)
        SelTipus.EscriuValor(W, SelValor)
    End Sub

    ''' <summary>
    ''' Sends the tokens as packets of type 4 (tabular result) of at most 4096 bytes.
    ''' </summary>
    Public Sub Envia(ByVal SelFlux As Stream, Optional ByVal SelTipus As Byte = 4)
        W.Flush()
        Dim dades = _Dades.ToArray()
        Dim p = 0, numero = 1
        Do
            Dim tros = Math.Min(4088, dades.Length - p)
            Dim darrer = p + tros >= dades.Length
            Dim llargada = tros + 8
            ' Every packet of every session carries the same SPID, 52, where SQL Server gives each
            ' session its own.
            SelFlux.Write(New Byte() {SelTipus, CByte(If(darrer, 1, 0)), CByte(llargada >> 8), CByte(llargada And &HFF), 0, 52, CByte(numero And &HFF), 0}, 0, 8)
            SelFlux.Write(dades, p, tros)
            p += tros
            numero += 1
            If darrer Then Exit Do
        Loop
        SelFlux.Flush()
    End Sub
End Class

''' <summary>
''' One client connection, with its own SQLite connection and its transaction.
''' </summary>
Friend Class Sessio
    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Base As BaseDades
    Private _Cnn As SqliteConnection
    Private _Transaccio As Long
    Private Shared _Comptador As Long

    Public Sub New(ByVal SelClient As TcpClient, ByVal SelBase As BaseDades)
        _Client = SelClient
        _Base = SelBase
    End Sub

    Public Sub Atén()
        Dim flux = _Client.GetStream()
        Try
            _Cnn = _Base.Connecta()
            Do
                Dim tipus As Byte, reset As Boolean
                Dim d = LlegeixMissatge(flux, tipus, reset)
                Dim w As New Resposta
                If reset Then
                    ' A pooled connection comes back clean: its open transaction is undone.
                    Desfes()
                    ' Only the transaction is undone; SQL Server's reset also restores the
                    ' session's settings and drops its temporary objects.
                    w.EnvChange(18, {0}, {0})
                End If
                Select Case tipus
                    Case &H12 : Prelogin(w)
                    Case &H10 : Login(d, w)
                    Case 1 : Lot(d, w)
                    Case 3 : Rpc(d, w)
                    Case &HE : Gestor(d, w)
                    ' An attention is answered with the DONE attention bit and cancels nothing,
                    ' since each request has already been answered before the next message is
                    ' read.
                    Case 6 : w.Done(&HFD, &H20, 0, 0)
                End Select
                w.Envia(flux)
            Loop
        Catch ex As Exception
            ' The client has gone, or the session broke: its connection ends.
        Finally
            If _Cnn IsNot Nothing Then Desfes() : _Cnn.Dispose()
            _Client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one message, packet by packet until the one marked last. A client gone ends it with
    ''' an EndOfStreamException.
    ''' </summary>
    Private Shared Function LlegeixMissatge(ByVal flux As Stream, ByRef SelTipus As Byte, ByRef SelReset As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim capçalera(7) As Byte
        SelReset = False
        Do
            flux.ReadExactly(capçalera, 0, 8)
            SelTipus = capçalera(0)
            SelReset = SelReset OrElse (capçalera(1) And &H8) <> 0
            Dim cos((capçalera(2) * 256 + capçalera(3)) - 9) As Byte
            flux.ReadExactly(cos, 0, cos.Length)
            ms.Write(cos, 0, cos.Length)
            If (capçalera(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT and MARS off.
    Private Sub Prelogin(ByVal w As Resposta)
        w.W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                              15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(ByVal d As Byte(), ByVal w As Resposta)
        Dim base = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        ' The database the client names is reported as current without checking that it exists,
        ' where SQL Server fails the login.
        w.EnvChange(1, Resposta.BVarChar(If(base = "", "master", base)), Resposta.BVarChar("master"))
        w.EnvChange(7, {5, &H9, &H4, &HD0, &H0, &H34}, {0})
        w.LoginAck()
        ' The packet size is answered as 4096 whatever the client asked for in LOGIN7.
        w.EnvChange(4, Resposta.BVarChar("4096"), Resposta.BVarChar("4096"))
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Each statement's rows and count, as DONE (a batch) or DONEINPROC (inside an RPC) tokens.
    ''' </summary>
    Private Shared Sub EscriuResultats(ByVal w As Resposta, ByVal SelResultats As List(Of Resultat), ByVal SelToken As Byte)
        For k = 0 To SelResultats.Count - 1
            Dim r = SelResultats(k)
            If r.TeFiles Then w.Files(r)
            Dim mes = If(SelToken = &HFF OrElse k < SelResultats.Count - 1, 1, 0)
            w.Done(SelToken, CUShort(mes Or If(r.Ordre <> 0, &H10, 0)), r.Ordre, r.Comptador)
        Next
    End Sub

    Private Shared Sub EscriuError(ByVal w As Resposta, ByVal ex As Exception, ByVal SelToken As Byte)
        Dim sqlite = TryCast(ex, SqliteException)
        If sqlite IsNot Nothing AndAlso sqlite.SqliteErrorCode = 19 Then
            ' SQLite's code 19 covers every constraint, so NOT NULL, CHECK and foreign-key
            ' failures are also reported as 2627, which SQL Server keeps for key violations,
            ' giving 515 or 547 for the others.
            w.ErrorSql(2627, 14, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & sqlite.Message & ").")
        Else
            w.ErrorSql(50000, 16, ex.Message)
        End If
        w.Done(SelToken, 2, 0, 0)
    End Sub

    Private Sub Lot(ByVal d As Byte(), ByVal w As Resposta)
        Dim inici = CInt(BitConverter.ToUInt32(d, 0))
        Try
            EscriuResultats(w, _Base.Executa(_Cnn, Encoding.Unicode.GetString(d, inici, d.Length - inici), Nothing), &HFD)
        Catch ex As Exception
            EscriuError(w, ex, &HFD)
        End Try
    End Sub

    Private Sub Rpc(ByVal d As Byte(), ByVal w As Resposta)
        Try
            Dim p = CInt(BitConverter.ToUInt32(d, 0))
            Dim llargada = BitConverter.ToUInt16(d, p)
            Dim nom As String
            If llargada = &HFFFF Then
                ' Of the procedures named by number only 10, sp_executesql, is known; sp_prepare,
                ' sp_execute and the rest come out as sp_ and their number and fail as unknown
                ' procedures.
                nom = If(BitConverter.ToUInt16(d, p + 2) = 10, "sp_executesql", "sp_" & BitConverter.ToUInt16(d, p + 2))
                p += 4
            Else
                nom = Encoding.Unicode.GetString(d, p + 2, llargada * 2)
                p += 2 + llargada * 2
            End If
            p += 2
            Dim noms As New List(Of String), tipus As New List(Of TipusTds), sortides As New List(Of Integer)
            Dim valors As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim llista As New List(Of Object)
            While p < d.Length
                Dim n = d(p)
                noms.Add(Encoding.Unicode.GetString(d, p + 1, n * 2))
                p += 1 + n * 2
                Dim estat = d(p)
                If (estat And 1) <> 0 Then sortides.Add(noms.Count - 1)
                p += 1
                tipus.Add(TipusTds.Llegeix(d, p))
                llista.Add(tipus.Last().LlegeixValor(d, p))
                ' A parameter sent as DEFAULT (a Nothing value) is not supplied.
                If noms.Last() <> "" AndAlso (estat And 2) = 0 Then valors(noms.Last()) = llista.Last()
            End While
            If nom = "sp_executesql" Then
                ' @stmt, then the declaration of the parameters, then their values by name.
                EscriuResultats(w, _Base.Executa(_Cnn, CStr(llista(0)), valors), &HFF)
            ElseIf _Base.EsProcediment(nom) Then
                EscriuResultats(w, _Base.ExecutaProcediment(_Cnn, nom, valors), &HFF)
            Else
                Throw New InvalidOperationException("Could not find stored procedure '" & nom & "'.")
            End If
            ' The return status is always 0, whatever a procedure returns.
            w.W.Write(CByte(&H79))
            w.W.Write(0)
            For Each s In sortides
                w.ReturnValue(s, noms(s), tipus(s), valors(noms(s)))
            Next
            w.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            EscriuError(w, ex, &HFE)
        End Try
    End Sub

    ''' <summary>
    ''' Transaction-manager request: begin (5), commit (7) or rollback (8), answered by the
    ''' ENVCHANGE that carries the transaction's descriptor.
    ''' </summary>
    Private Sub Gestor(ByVal d As Byte(), ByVal w As Resposta)
        Dim peticio = BitConverter.ToUInt16(d, CInt(BitConverter.ToUInt32(d, 0)))
        ' The isolation level and name a begin request carries are not read, and any other request
        ' gets only a DONE.
        Select Case peticio
            Case 5
                _Base.Executa(_Cnn, "BEGIN", Nothing)
                _Transaccio = Interlocked.Increment(_Comptador)
                w.EnvChange(8, Descriptor(), {0})
            Case 7, 8
                _Base.Executa(_Cnn, If(peticio = 7, "COMMIT", "ROLLBACK"), Nothing)
                w.EnvChange(If(peticio = 7, CByte(9), CByte(10)), {0}, Descriptor())
                _Transaccio = 0
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Function Descriptor() As Byte()
        Return New Byte() {8}.Concat(BitConverter.GetBytes(_Transaccio)).ToArray()
    End Function

    Private Sub Desfes()
        If _Transaccio = 0 Then Exit Sub
        _Base.Executa(_Cnn, "ROLLBACK", Nothing)
        _Transaccio = 0
    End Sub
End Class
