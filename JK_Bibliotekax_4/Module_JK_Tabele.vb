Public Module Module_JK_Tabele
    Public _Serwer As String = ""
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Baza As String = ""
    Public _Baza_KNF As String = ""
    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = False
    Public Connection_Baza As SqlConnection
    Public Connection_KNF As SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand

    ''' <summary>The connection settings (name, default) that Ustal_Connection reads and the options dialog shows.</summary>
    Public ReadOnly Ustawienia_Polaczenia As String(,) = {
        {"Serwer SQL", "localhost"}, {"Baza danych firmy", "CDN_001"}, {"Baza konfiguracyjna", "CDN_KNF_Konfiguracja"},
        {"Użytkownik SQL", "sa"}, {"Hasło SQL", "sa"}, {"Zintegrowane zabezpieczenia", "False"},
        {"Operator Optima", "ADMIN"}, {"Hasło operatora Optima", ""}}

    Public Function Polaczenie_Tekst(Baza As String) As String
        Return "Data Source=" & _Serwer & ";Initial Catalog=" & Baza & ";" & If(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo)
    End Function

    ''' <summary>
    ''' Opens Connection_Baza on the company database and Connection_KNF on the configuration
    ''' database from the registry settings; when that fails, tells why and offers the options
    ''' dialog until it works (Tag True) or the dialog is cancelled (Tag False).
    ''' </summary>
    Public Sub Ustal_Connection(Okno As Form, Komunikaty As Boolean, Moduly As String, Optima As Boolean)
        Do
            For i As Integer = 0 To Ustawienia_Polaczenia.GetLength(0) - 1
                Rejestr_Odczytaj_DopiszJakNieMa(Ustawienia_Polaczenia(i, 0), Ustawienia_Polaczenia(i, 1))
            Next
            _Serwer = Rejestr_Odczytaj("Serwer SQL", False)
            _Baza = Rejestr_Odczytaj("Baza danych firmy", False)
            _Baza_KNF = Rejestr_Odczytaj("Baza konfiguracyjna", False)
            _Serwer_User = Rejestr_Odczytaj("Użytkownik SQL", False)
            _Serwer_Haslo = Rejestr_Odczytaj("Hasło SQL", False)
            _Serwer_Integrated_Security = Rejestr_Odczytaj("Zintegrowane zabezpieczenia", False).Trim.ToLower = "true"
            Try
                Connection_Baza = New SqlConnection(Polaczenie_Tekst(_Baza))
                Connection_Baza.Open()
                Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {.Connection = Connection_Baza, .CommandTimeout = 15}
                Connection_KNF = New SqlConnection(Polaczenie_Tekst(_Baza_KNF))
                Connection_KNF.Open()
                Tabeal_STAT()
                Utworz_JK_Stat(Connection_KNF)
                Okno.Tag = True
                Return
            Catch ex As Exception
                JK_Komunikat(, MessageBoxIcon.Error, "Błąd połączenia z bazą", ex.Message, "Sprawdź ustawienia połączenia.")
                Using opcje As New Form_Opcje
                    If opcje.ShowDialog() <> DialogResult.OK Then
                        Okno.Tag = False
                        Return
                    End If
                End Using
            End Try
        Loop
    End Sub

    ''' <summary>Makes sure dbo.JK_Stat exists in the database that Connection_Baza points at.</summary>
    Public Sub Tabeal_STAT()
        Utworz_JK_Stat(Connection_Baza)
    End Sub

    Private Sub Utworz_JK_Stat(Polaczenie As SqlConnection)
        Using cmd As New SqlCommand("select count(*) from INFORMATION_SCHEMA.TABLES where lower(TABLE_SCHEMA) = 'dbo' and lower(TABLE_NAME) = 'jk_stat'", Polaczenie)
            If CInt(cmd.ExecuteScalar()) = 0 Then
                cmd.CommandText = "create table dbo.JK_Stat (STAT_Aplikacja varchar(100), STAT_Stanowisko varchar(100), STAT_Opis varchar(4000))"
                cmd.ExecuteNonQuery()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The rows of a select on the company database or, with KNF, on the configuration database.
    ''' An error is reported in the status window and gives an empty table.
    ''' </summary>
    Public Function Tabela_Select(Kolumny As String, Tabela As String, Warunek As String, Sortowanie As String, KNF As Boolean, Timeout As Integer) As DataTable
        Dim dt As New DataTable
        Dim sql As String = "select " & Kolumny & " from " & Tabela & If(Warunek.Trim <> "", " where " & Warunek, "") & If(Sortowanie.Trim <> "", " order by " & Sortowanie, "")
        Try
            Using cmd As New SqlCommand(sql, If(KNF, Connection_KNF, Connection_Baza))
                If Timeout > 0 Then cmd.CommandTimeout = Timeout
                dt.Load(cmd.ExecuteReader())
            End Using
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd zapytania: " & ex.Message & vbCrLf & sql, False, "", False, False)
        End Try
        Return dt
    End Function

    ''' <summary>Runs a command; an error is reported in the status window and gives False.</summary>
    Public Function Tabela_WykonajPolecenie(Polecenie As String, KNF As Boolean, Timeout As Integer) As Boolean
        Try
            Dim cmd As SqlCommand = If(KNF, New SqlCommand With {.Connection = Connection_KNF}, Tabela_WykonajPolecenie_Baza_Command)
            cmd.CommandText = Polecenie
            If Timeout > 0 Then cmd.CommandTimeout = Timeout
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd polecenia: " & ex.Message & vbCrLf & Polecenie, False, "", False, False)
            Return False
        End Try
    End Function
End Module

Public Module JK_Wielofirmowosc_Module
    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with "company name;database name" from
    ''' CDN.Bazy of the configuration database, and selects the company database of the settings.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(Okno As Object, Wszystkie As Boolean)
        Dim combo As ComboBox = Okno.ComboBox_Bazy_Wielofirmowosc
        combo.Items.Clear()
        For Each w As DataRow In Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "", "Baz_Nazwa", True, 0).Rows
            Dim i As Integer = combo.Items.Add(w(0).ToString.Trim & ";" & w(1).ToString.Trim)
            If w(1).ToString.Trim.ToUpper = _Baza.ToUpper Then combo.SelectedIndex = i
        Next
    End Sub
End Module
