' STAND-IN for Microsoft SQL Server (not part of the program): a small TDS 7.4 server on
' 127.0.0.1 (port 1433, or the first argument) that System.Data.SqlClient talks to. Pre-login
' (no encryption), login, SQL batches and sp_executesql calls are answered; every statement is
' handed on unchanged to PostgreSQL (Npgsql) on the database named by Initial Catalog, with the
' login's user name and password. PostgreSQL errors come back as SQL Server error messages.
Module TdsSerwer
    Private ReadOnly UTF16 As Encoding = Encoding.Unicode
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Kolacja As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim pgPort As String = If(Environment.GetEnvironmentVariable("PGPORT"), "5432")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" & port)
        While True
            Dim klient As TcpClient = listener.AcceptTcpClient()
            Dim watek As New Threading.Thread(Sub() Obsluz(klient, pgPort))
            watek.IsBackground = True
            watek.Start()
        End While
    End Sub

    Private Sub Obsluz(klient As TcpClient, pgPort As String)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Using klient
                Dim strumien As NetworkStream = klient.GetStream()
                Dim typ As Byte
                While True
                    Dim dane As Byte() = CzytajWiadomosc(strumien, typ)
                    If dane Is Nothing Then Exit While
                    Dim odp As New MemoryStream()
                    Select Case typ
                        Case &H12 ' PRELOGIN
                            WyslijPrelogin(strumien)
                            Continue While
                        Case &H10 ' LOGIN7
                            pg = Zaloguj(dane, pgPort, odp)
                        Case &H1 ' SQL batch
                            Dim naglowki As Integer = BitConverter.ToInt32(dane, 0)
                            ' The text goes to PostgreSQL as is, so T-SQL that PostgreSQL does not
                            ' accept, such as select top or [bracketed] names, fails here though
                            ' SQL Server would run it.
                            Wykonaj(pg, UTF16.GetString(dane, naglowki, dane.Length - naglowki), Nothing, False, odp)
                        Case &H3 ' RPC: sp_executesql
                            Wykonaj_RPC(pg, dane, odp)
                        Case &H6 ' attention
                            ' Requests are handled one at a time on this thread, so an attention
                            ' only gets a DONE reply; nothing is cancelled, whereas SQL Server
                            ' would cancel a running batch.
                            Done(odp, &HFD, &H20, 0)
                        Case Else
                            Blad(odp, "Unsupported TDS message type " & typ)
                            Done(odp, &HFD, &H2, 0)
                    End Select
                    WyslijWiadomosc(strumien, &H4, odp.ToArray())
                End While
            End Using
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
        End Try
    End Sub

    Private Function CzytajWiadomosc(s As Stream, ByRef typ As Byte) As Byte()
        Dim calosc As New MemoryStream()
        Dim naglowek(7) As Byte
        Do
            If Not CzytajDokladnie(s, naglowek, 8) Then Return Nothing
            typ = naglowek(0)
            Dim dlugosc As Integer = (CInt(naglowek(2)) << 8) Or naglowek(3)
            Dim tresc(dlugosc - 9) As Byte
            If Not CzytajDokladnie(s, tresc, dlugosc - 8) Then Return Nothing
            calosc.Write(tresc, 0, tresc.Length)
        Loop Until (naglowek(1) And 1) = 1
        Return calosc.ToArray()
    End Function

    Private Function CzytajDokladnie(s As Stream, bufor As Byte(), ile As Integer) As Boolean
        Dim jest As Integer = 0
        While jest < ile
            Dim n As Integer = s.Read(bufor, jest, ile - jest)
            If n <= 0 Then Return False
            jest += n
        End While
        Return True
    End Function

    Private Sub WyslijWiadomosc(s As Stream, typ As Byte, dane As Byte())
        Const Max As Integer = 4096 - 8
        Dim poz As Integer = 0
        Dim nr As Byte = 1
        Do
            Dim ile As Integer = Math.Min(Max, dane.Length - poz)
            Dim pakiet(ile + 7) As Byte
            pakiet(0) = typ
            pakiet(1) = If(poz + ile >= dane.Length, CByte(1), CByte(0))
            pakiet(2) = CByte((ile + 8) >> 8)
            pakiet(3) = CByte((ile + 8) And &HFF)
            pakiet(6) = nr
            Buffer.BlockCopy(dane, poz, pakiet, 8, ile)
            s.Write(pakiet, 0, pakiet.Length)
            poz += ile
            nr = CByte((nr + 1) And &HFF)
        Loop While poz < dane.Length
        s.Flush()
    End Sub

    Private Sub WyslijPrelogin(s As Stream)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator
        Dim opcje As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim kody As Byte() = {0, 1, 2, 3, 4}
        Dim m As New MemoryStream()
        Dim poz As Integer = opcje.Length * 5 + 1
        For i As Integer = 0 To opcje.Length - 1
            m.WriteByte(kody(i))
            m.WriteByte(CByte(poz >> 8)) : m.WriteByte(CByte(poz And &HFF))
            m.WriteByte(0) : m.WriteByte(CByte(opcje(i).Length))
            poz += opcje(i).Length
        Next
        m.WriteByte(&HFF)
        For Each o In opcje
            m.Write(o, 0, o.Length)
        Next
        WyslijWiadomosc(s, &H4, m.ToArray())
    End Sub

    Private Function Pole(dane As Byte(), poz As Integer) As String
        Return UTF16.GetString(dane, BitConverter.ToUInt16(dane, poz), BitConverter.ToUInt16(dane, poz + 2) * 2)
    End Function

    Private Function Zaloguj(dane As Byte(), pgPort As String, odp As Stream) As NpgsqlConnection
        Dim uzytkownik As String = Pole(dane, 40)
        ' The login's password travels with each byte's nibbles swapped and XORed with 0xA5.
        Dim hasloBajty As Byte() = New Byte(BitConverter.ToUInt16(dane, 46) * 2 - 1) {}
        For i As Integer = 0 To hasloBajty.Length - 1
            Dim b As Integer = dane(BitConverter.ToUInt16(dane, 44) + i) Xor &HA5
            hasloBajty(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim baza As String = Pole(dane, 68)
        ' A login that names no database lands in PostgreSQL's postgres database, not in the
        ' login's default database as on SQL Server.
        If baza = "" Then baza = "postgres"
        Dim csb As New NpgsqlConnectionStringBuilder() With {.Host = "127.0.0.1", .Port = CInt(pgPort), .Database = baza,
            .Username = uzytkownik, .Password = UTF16.GetString(hasloBajty), .Pooling = False}
        Dim pg As New NpgsqlConnection(csb.ToString())
        Try
            pg.Open()
        Catch ex As Exception
            pg.Dispose()
            Blad(odp, "Login failed for user '" & uzytkownik & "'. " & ex.Message, 18456, 14)
            Done(odp, &HFD, &H2, 0)
            Return Nothing
        End Try
        Dim nazwa As Byte() = UTF16.GetBytes(baza)
        Dim e As New MemoryStream()
        e.WriteByte(1) : e.WriteByte(CByte(baza.Length)) : e.Write(nazwa, 0, nazwa.Length) : e.WriteByte(0)
        Token(odp, &HE3, e.ToArray())
        e = New MemoryStream()
        e.WriteByte(7) : e.WriteByte(5) : e.Write(Kolacja, 0, 5) : e.WriteByte(0)
        Token(odp, &HE3, e.ToArray())
        Dim prog As Byte() = UTF16.GetBytes("PostgreSQL")
        Dim ack As New MemoryStream()
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        ack.WriteByte(10) : ack.Write(prog, 0, prog.Length)
        ack.Write(New Byte() {11, 0, 0, 0}, 0, 4)
        Token(odp, &HAD, ack.ToArray())
        Done(odp, &HFD, 0, 0)
        Return pg
    End Function

    Private Sub Token(odp As Stream, typ As Byte, tresc As Byte())
        odp.WriteByte(typ)
        odp.Write(BitConverter.GetBytes(CUShort(tresc.Length)), 0, 2)
        odp.Write(tresc, 0, tresc.Length)
    End Sub

    Private Sub Done(odp As Stream, typ As Byte, status As Integer, wiersze As Long, Optional polecenie As Byte = 0)
        odp.WriteByte(typ)
        odp.Write(BitConverter.GetBytes(CUShort(status)), 0, 2)
        odp.Write(New Byte() {polecenie, 0}, 0, 2) ' &HC1 (SELECT): the rows are not counted as affected
        odp.Write(BitConverter.GetBytes(wiersze), 0, 8)
    End Sub

    Private Sub Blad(odp As Stream, tekst As String, Optional numer As Integer = 50000, Optional klasa As Byte = 16)
        If tekst.Length > 4000 Then tekst = tekst.Substring(0, 4000)
        Dim m As New MemoryStream()
        m.Write(BitConverter.GetBytes(numer), 0, 4)
        m.WriteByte(1) : m.WriteByte(klasa)
        m.Write(BitConverter.GetBytes(CUShort(tekst.Length)), 0, 2)
        Dim t As Byte() = UTF16.GetBytes(tekst)
        m.Write(t, 0, t.Length)
        m.WriteByte(0) : m.WriteByte(0)
        m.Write(BitConverter.GetBytes(1), 0, 4)
        Token(odp, &HAA, m.ToArray())
    End Sub

    ' Runs the statement on PostgreSQL and writes its results: integers as INTN, anything else
    ' as its text in NVARCHAR(MAX).
    Private Sub Wykonaj(pg As NpgsqlConnection, sql As String, parametry As List(Of NpgsqlParameter), rpc As Boolean, odp As Stream)
        Try
            Using cmd As New NpgsqlCommand(sql, pg)
                If parametry IsNot Nothing Then cmd.Parameters.AddRange(parametry.ToArray())
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    Dim zbiory As Integer = 0
                    Do
                        If r.FieldCount > 0 Then
                            zbiory += 1
                            Dim m As New MemoryStream()
                            m.Write(BitConverter.GetBytes(CUShort(r.FieldCount)), 0, 2)
                            Dim calkowite(r.FieldCount - 1) As Integer
                            For i As Integer = 0 To r.FieldCount - 1
                                Dim t As Type = r.GetFieldType(i)
                                ' Only smallint, integer and bigint columns keep an integer type;
                                ' numeric, date, boolean and the rest reach the client as text,
                                ' where SQL Server would send decimal, datetime or bit. A count(*)
                                ' comes from PostgreSQL as bigint, so it arrives as an 8-byte
                                ' integer and CInt(ExecuteScalar()) still works.
                                calkowite(i) = If(t Is GetType(Short), 2, If(t Is GetType(Integer), 4, If(t Is GetType(Long), 8, 0)))
                                m.Write(New Byte() {0, 0, 0, 0, 1, 0}, 0, 6)
                                If calkowite(i) > 0 Then
                                    m.WriteByte(&H26) : m.WriteByte(CByte(calkowite(i)))
                                Else
                                    m.WriteByte(&HE7) : m.WriteByte(&HFF) : m.WriteByte(&HFF) : m.Write(Kolacja, 0, 5)
                                End If
                                Dim nazwa As Byte() = UTF16.GetBytes(r.GetName(i))
                                m.WriteByte(CByte(r.GetName(i).Length)) : m.Write(nazwa, 0, nazwa.Length)
                            Next
                            odp.WriteByte(&H81) : m.WriteTo(odp)
                            Dim wiersze As Long = 0
                            While r.Read()
                                wiersze += 1
                                odp.WriteByte(&HD1)
                                For i As Integer = 0 To r.FieldCount - 1
                                    Dim w As Object = r.GetValue(i)
                                    If calkowite(i) > 0 Then
                                        If IsDBNull(w) Then
                                            odp.WriteByte(0)
                                        Else
                                            odp.WriteByte(CByte(calkowite(i)))
                                            odp.Write(BitConverter.GetBytes(Convert.ToInt64(w)), 0, calkowite(i))
                                        End If
                                    ElseIf IsDBNull(w) Then
                                        odp.Write(BitConverter.GetBytes(ULong.MaxValue), 0, 8)
                                    Else
                                        Dim b As Byte() = UTF16.GetBytes(Convert.ToString(w, Globalization.CultureInfo.InvariantCulture))
                                        odp.Write(BitConverter.GetBytes(CLng(b.Length)), 0, 8)
                                        If b.Length > 0 Then
                                            odp.Write(BitConverter.GetBytes(b.Length), 0, 4) : odp.Write(b, 0, b.Length)
                                        End If
                                        odp.Write(BitConverter.GetBytes(0), 0, 4)
                                    End If
                                Next
                            End While
                            Done(odp, If(rpc, CByte(&HFF), CByte(&HFD)), &H11, wiersze, &HC1)
                        End If
                    Loop While r.NextResult()
                    If zbiory = 0 Then Done(odp, If(rpc, CByte(&HFF), CByte(&HFD)), &H11, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
            If rpc Then
                odp.WriteByte(&H79) : odp.Write(BitConverter.GetBytes(0), 0, 4)
                Done(odp, &HFE, 0, 0)
            Else
                Done(odp, &HFD, 0, 0)
            End If
        Catch ex As Exception
            Dim tekst As String = If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
            ' Every PostgreSQL error goes out as number 50000, class 16, unlike SQL Server, whose
            ' errors carry their own numbers, so code that tests SqlException.Number for a
            ' specific error sees only 50000.
            Blad(odp, tekst)
            Done(odp, If(rpc, CByte(&HFE), CByte(&HFD)), &H2, 0)
        End Try
    End Sub

    Private Sub Wykonaj_RPC(pg As NpgsqlConnection, dane As Byte(), odp As Stream)
        Dim poz As Integer = BitConverter.ToInt32(dane, 0)
        Dim dlugoscNazwy As Integer = BitConverter.ToUInt16(dane, poz) : poz += 2
        poz += If(dlugoscNazwy = &HFFFF, 2, dlugoscNazwy * 2) + 2
        Dim wartosci As New List(Of Object)
        Dim nazwy As New List(Of String)
        While poz < dane.Length
            nazwy.Add(UTF16.GetString(dane, poz + 1, dane(poz) * 2))
            poz += 1 + dane(poz) * 2 + 1
            wartosci.Add(CzytajWartosc(dane, poz))
        End While
        Dim parametry As New List(Of NpgsqlParameter)
        ' Index 0 is the statement text and index 1 the parameter declaration list, which is
        ' skipped; the procedure name read above is never checked, so any RPC is run as
        ' sp_executesql, unlike SQL Server, which runs the named procedure.
        For i As Integer = 2 To wartosci.Count - 1
            parametry.Add(New NpgsqlParameter(nazwy(i), If(wartosci(i), DBNull.Value)))
        Next
        Wykonaj(pg, CStr(wartosci(0)), parametry, True, odp)
    End Sub

    ' Reads one TYPE_INFO and its value, for the types that SqlClient uses for parameters.
    Private Function CzytajWartosc(d As Byte(), ByRef poz As Integer) As Object
        Dim typ As Byte = d(poz) : poz += 1
        Select Case typ
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' (n)varchar, (n)char, varbinary, binary
                Dim maks As Integer = BitConverter.ToUInt16(d, poz) : poz += 2
                If typ <> &HA5 AndAlso typ <> &HAD Then poz += 5
                Dim b As Byte()
                If maks = &HFFFF Then
                    Dim calosc As ULong = BitConverter.ToUInt64(d, poz) : poz += 8
                    If calosc = ULong.MaxValue Then Return Nothing
                    Dim m As New MemoryStream()
                    Do
                        Dim kawalek As Integer = BitConverter.ToInt32(d, poz) : poz += 4
                        If kawalek = 0 Then Exit Do
                        m.Write(d, poz, kawalek) : poz += kawalek
                    Loop
                    b = m.ToArray()
                Else
                    Dim n As Integer = BitConverter.ToUInt16(d, poz) : poz += 2
                    If n = &HFFFF Then Return Nothing
                    b = New Byte(n - 1) {}
                    Buffer.BlockCopy(d, poz, b, 0, n) : poz += n
                End If
                If typ = &HA5 OrElse typ = &HAD Then Return b
                ' char and varchar values are decoded as code page 1252, whatever collation the
                ' client declared.
                Return If(typ = &HE7 OrElse typ = &HEF, UTF16.GetString(b), Encoding.GetEncoding(1252).GetString(b))
            Case Else
                Dim skala As Integer = 0
                If typ = &H6A OrElse typ = &H6C Then
                    poz += 2 : skala = d(poz) : poz += 1
                ElseIf typ <> &H28 Then
                    poz += 1
                End If
                Dim n As Integer = d(poz) : poz += 1
                If n = 0 Then Return Nothing
                Dim p As Integer = poz
                poz += n
                Select Case typ
                    Case &H26 ' INTN
                        Return If(n = 8, CObj(BitConverter.ToInt64(d, p)), If(n = 4, CObj(BitConverter.ToInt32(d, p)), If(n = 2, CObj(BitConverter.ToInt16(d, p)), CObj(CInt(d(p))))))
                    Case &H68 ' BITN
                        Return d(p) <> 0
                    Case &H6D ' FLTN
                        Return If(n = 8, BitConverter.ToDouble(d, p), CDbl(BitConverter.ToSingle(d, p)))
                    Case &H6F ' DATETIMEN
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, p)).AddMilliseconds(BitConverter.ToUInt32(d, p + 4) * 10 / 3.0)
                    Case &H28 ' DATEN
                        Return New DateTime(1, 1, 1).AddDays(d(p) Or (CInt(d(p + 1)) << 8) Or (CInt(d(p + 2)) << 16))
                    Case &H6A, &H6C ' DECIMALN, NUMERICN
                        Dim wartosc As Decimal = 0
                        For i As Integer = n - 1 To 1 Step -1
                            wartosc = wartosc * 256 + d(p + i)
                        Next
                        wartosc /= CDec(Math.Pow(10, skala))
                        Return If(d(p) = 1, wartosc, -wartosc)
                    Case Else
                        ' Parameter types other than those listed throw; nothing catches the
                        ' exception on the way up, so Obsluz logs it and the client's connection
                        ' is closed, where SQL Server would accept the parameter.
                        Throw New NotSupportedException("TDS type 0x" & Hex(typ))
                End Select
        End Select
    End Function
End Module
