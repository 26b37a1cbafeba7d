' STAND-IN for the Optima ERP's COM objects (CDNBase, OP_KASBOLib, CDNPrac), not part of the
' program: only the members that the program and its library call. A login checks the company in
' CDN.Bazy of the configuration database; a session reads and writes that company's database
' through SQL Server (System.Data.SqlClient). Its setting: the environment variable
' OPTIMA_SQL (connection string without the database), else the SQL Server on this machine.
Namespace CDNBase
    Public Class ApplicationClass
        Public Shared Polaczenie As String = If(Environment.GetEnvironmentVariable("OPTIMA_SQL"), "Data Source=localhost;user id=sa;password=sa")
        Public Shared BazaKonfiguracyjna As String = If(Environment.GetEnvironmentVariable("OPTIMA_KONFIGURACJA"), "CDN_KNF_Konfiguracja")

        ''' <summary>Logs the operator in to the company; the company must be in CDN.Bazy.</summary>
        Public Function Login([Operator] As String, Haslo As String, Firma As String) As CDNBase.Login
            ' Operator and Haslo are never read in this stub: any operator and password succeed
            ' once the company appears in CDN.Bazy, whereas a real login rejects wrong
            ' credentials.
            Using cmd As New SqlCommand("select Baz_NazwaBazy from CDN.Bazy where Baz_Nazwa = @firma", New SqlConnection(Polaczenie & ";Initial Catalog=" & BazaKonfiguracyjna))
                cmd.Parameters.AddWithValue("@firma", Firma)
                cmd.Connection.Open()
                Dim baza As Object = cmd.ExecuteScalar()
                cmd.Connection.Close()
                If baza Is Nothing Then Throw New Exception("Firma '" & Firma & "' nie istnieje w bazie konfiguracyjnej.")
                Return New CDNBase.Login(Polaczenie & ";Initial Catalog=" & CStr(baza))
            End Using
        End Function
    End Class

    Public Class Login
        Private ReadOnly _Polaczenie As String
        Friend Sub New(polaczenie As String)
            _Polaczenie = polaczenie
        End Sub
        Public Function CreateSession() As AdoSession
            Return New AdoSession(_Polaczenie)
        End Function
    End Class

    ''' <summary>A session on the company database: object collections, and Save for what was added.</summary>
    Public Class AdoSession
        Friend ReadOnly Polaczenie As String
        Friend ReadOnly Raporty As New List(Of OP_KASBOLib.RaportKBClass)
        Friend Sub New(polaczenie As String)
            Me.Polaczenie = polaczenie
        End Sub

        Public Function CreateObject(ProgId As String) As Object
            Return New Kolekcja(Me, ProgId)
        End Function

        Friend Function Wykonaj(sql As String, ParamArray parametry As Object()) As DataTable
            Using cmd As New SqlCommand(sql, New SqlConnection(Polaczenie))
                For i As Integer = 0 To parametry.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametry(i)), If(parametry(i + 1), DBNull.Value))
                Next
                Dim dt As New DataTable()
                cmd.Connection.Open()
                dt.Load(cmd.ExecuteReader())
                cmd.Connection.Close()
                Return dt
            End Using
        End Function

        ''' <summary>Writes the reports and entries added or changed since the last Save.</summary>
        Public Sub Save()
            For Each r In Raporty
                Dim rachunek As Object = Rekord.IdOf(r.Rachunek)
                If r.Id = 0 Then
                    r.Id = CInt(Wykonaj("insert into CDN.RaportyKB (Rachunek, DataOtw, DataZam, NumerObcy, Zamkniety) values (@rachunek, @dataotw, @datazam, @numer, @zamkniety) returning BRp_BRpID",
                                        "@rachunek", rachunek, "@dataotw", r.DataOtw, "@datazam", r.DataZam, "@numer", r.NumerObcy, "@zamkniety", r.Zamkniety).Rows(0)(0))
                    r.Name = "RKB/" & r.Id & "/" & r.DataOtw.Year
                End If
                Wykonaj("update CDN.RaportyKB set Rachunek = @rachunek, DataOtw = @dataotw, DataZam = @datazam, NumerObcy = @numer, Zamkniety = @zamkniety, Name = @name where BRp_BRpID = @id",
                        "@rachunek", rachunek, "@dataotw", r.DataOtw, "@datazam", r.DataZam, "@numer", r.NumerObcy, "@zamkniety", r.Zamkniety, "@name", r.Name, "@id", r.Id)
                For Each z In r.ZapisyKB.Zapisy
                    If z.Id <> 0 Then Continue For
                    z.Id = CInt(Wykonaj("insert into CDN.ZapisyKB (RaportKB, Rachunek, DefinicjaDokumentu, DataDok, Podmiot, PodTypZrodla, RachunekNr, Opis, Kierunek, KwotaKierunkowa, KontoPrzeciwstawne) " &
                                        "values (@raport, @rachunek, @definicja, @datadok, @podmiot, @typ, @rachuneknr, @opis, @kierunek, @kwota, @konto) returning BZp_BZpID",
                                        "@raport", r.Id, "@rachunek", Rekord.IdOf(z.Rachunek), "@definicja", Rekord.IdOf(z.DefinicjaDokumentu), "@datadok", z.DataDok,
                                        "@podmiot", Rekord.IdOf(z.Podmiot), "@typ", z.PodTypZrodla, "@rachuneknr", z.RachunekNr, "@opis", z.Opis,
                                        "@kierunek", z.Kierunek, "@kwota", z.KwotaKierunkowa, "@konto", z.KontoPrzeciwstawne).Rows(0)(0))
                Next
            Next
        End Sub
    End Class

    ''' <summary>The objects of one table (named by the ProgId, e.g. CDN.Rachunki).</summary>
    Public Class Kolekcja
        Private ReadOnly _Sesja As AdoSession
        Private ReadOnly _Tabela As String
        Friend Sub New(sesja As AdoSession, tabela As String)
            _Sesja = sesja
            _Tabela = tabela
        End Sub

        ''' <summary>The first row that the filter gives; an error when there is none.</summary>
        Public Function Item(Filtr As String) As Object
            Dim dt As DataTable = _Sesja.Wykonaj("select * from " & _Tabela & " where " & Filtr)
            If dt.Rows.Count = 0 Then Throw New Exception("Nie znaleziono obiektu " & _Tabela & " (" & Filtr & ").")
            ' Objects returned here hold only the table and the first column's value, with none of
            ' the row's fields as properties, unlike the library's objects.
            If _Tabela.ToUpper = "CDN.PRACOWNICY" Then Return New CDNPrac.Pracownik(_Sesja, _Tabela, dt.Rows(0)(0))
            Return New Rekord(_Tabela, dt.Rows(0)(0))
        End Function

        Public Function AddNew() As Object
            ' AddNew works only on CDN.RaportyKB in this stub and throws for every other
            ' collection.
            If _Tabela.ToUpper <> "CDN.RAPORTYKB" Then Throw New NotSupportedException("AddNew: " & _Tabela)
            Dim raport As New OP_KASBOLib.RaportKBClass()
            _Sesja.Raporty.Add(raport)
            Return raport
        End Function
    End Class

    ''' <summary>An object read from a table: stored elsewhere by its id (the table's first column).</summary>
    Public Class Rekord
        Public ReadOnly Tabela As String
        Public ReadOnly Id As Object
        Friend Sub New(tabela As String, id As Object)
            Me.Tabela = tabela
            Me.Id = id
        End Sub
        Friend Shared Function IdOf(obiekt As Object) As Object
            Return If(TypeOf obiekt Is Rekord, DirectCast(obiekt, Rekord).Id, Nothing)
        End Function
    End Class
End Namespace

Namespace CDNPrac
    Public Class Pracownik
        Inherits CDNBase.Rekord
        Private ReadOnly _Sesja As CDNBase.AdoSession
        Friend Sub New(sesja As CDNBase.AdoSession, tabela As String, id As Object)
            MyBase.New(tabela, id)
            _Sesja = sesja
        End Sub

        ''' <summary>The employee's first CDN.PracEtaty row that the filter gives.</summary>
        Public Function Historia(Filtr As String) As Object
            Dim dt As DataTable = _Sesja.Wykonaj("select * from CDN.PracEtaty where PRE_PraId = @id and (" & Filtr & ")", "@id", Id)
            If dt.Rows.Count = 0 Then Throw New Exception("Brak historii pracownika " & CStr(Id) & " (" & Filtr & ").")
            Return New CDNBase.Rekord("CDN.PracEtaty", dt.Rows(0)(0))
        End Function
    End Class
End Namespace

Namespace OP_KASBOLib
    Public Class RaportKBClass
        Friend Id As Integer
        Public Rachunek As Object
        Public DataOtw As Date
        Public DataZam As Date
        Public NumerObcy As String = ""
        Public Zamkniety As Integer
        Public Name As String = ""
        Public ReadOnly ZapisyKB As New ZapisyKB()
    End Class

    Public Class ZapisyKB
        Friend ReadOnly Zapisy As New List(Of ZapisKB)
        Public Function AddNew() As ZapisKB
            Dim zapis As New ZapisKB()
            Zapisy.Add(zapis)
            Return zapis
        End Function
    End Class

    Public Class ZapisKB
        Friend Id As Integer
        Public Rachunek As Object
        Public DefinicjaDokumentu As Object
        Public DataDok As Date
        Public Podmiot As Object
        Public PodTypZrodla As Integer = 1
        Public RachunekNr As String = ""
        Public Opis As String = ""
        Public Kierunek As Integer
        Public KwotaKierunkowa As Double
        Public KontoPrzeciwstawne As String = ""
    End Class
End Namespace
