' Imports bank statements in the MT940 format and turns them into bank reports with entries in one
' or more accounting databases, reached through a CDN COM session. The load button parses one
' chosen file, or every POLZEN.* file of a chosen folder, into __ING_Wyciagi. Each ':20:' block
' becomes one JK_ING_MT940_Wyciag, which holds one transaction whose elements are its
' ':61:'/':86:' entries. The import button regroups those elements into JK_INGMT940_Bazy by
' characters 4 to 6 of each bank reference, selects the matching multi-company entry, logs in, and
' writes one report per statement with one entry per element. Parsing must come first: Zapisz_PLIK
' reads only __ING_Wyciagi, and Wczytaj_PLIK disables the import button, then enables it again
' once a file's text has been parsed.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Tabele
Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Single character compared with the 7th character of a trimmed bank reference in
    ''' Dodaj_Zapisy. Equal picks counter accounts starting '202-1', anything else '202-2'. It is
    ''' read raw from the registry, without the space and hyphen stripping applied to the two
    ''' account sections.
    ''' </summary>
    Public Referencja_Dla_Konta As String = ""
    ''' <summary>
    ''' Form1_Load sets this to False near its end.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' All statements parsed by the last load run. Because this is a structure, assigning Nothing
    ''' resets its Wyciagi array to Nothing. Calling DodajWyciag directly on the field grows the
    ''' field's own array, not a copy.
    ''' </summary>
    Public __ING_Wyciagi As JK_ING_MT940_Wyciagi
    Public Numer_rachunku_sekcja_B As String = "" ' wartość pobierana z rejestru windows (Par_Dodatkowe)
    Public Numer_rachunku_sekcja_C As String = "" ' wartość pobierana z rejestru windows (Par_Dodatkowe)
    ''' <summary>
    ''' Stays -1 when the period symbol is missing in the current database. Dodaj_Zapisy then sets
    ''' no counter accounts and reports the missing period for every entry. Zapisz_PLIK refreshes it
    ''' after each successful login, so Dodaj_Raporty always uses the value for the database just
    ''' opened.
    ''' </summary>
    Public _Acc_OObId As Int32 = -1 'id okresu obrachunkowego z wskazanym w rejestrze symbolem okresu (wskazany przez księgowego w Rejestr_Odczytaj("Symbol okresu obrachunkowego", False))

    ''' <summary>
    ''' Same entries as __ING_Wyciagi, regrouped by Zapisz_PLIK into one JK_INGMT940_Baza per
    ''' 3-character company code, each holding statements keyed by number, account and date.
    ''' </summary>
    Public __INGMT940_Bazy As JK_INGMT940_Bazy
    Public __ING_Wyciagi_Karty As JK_ING_Wyciagi_Karty


    ''' <summary>
    ''' Registers the extra parameters, sets the two shared flags and calls Ustal_Connection before
    ''' anything else on the form runs.
    ''' </summary>
    Sub New()
        InitializeComponent()
        ' The parameter names passed here are the same keys that Form1_Load and Zapisz_PLIK read
        ' back with Rejestr_Odczytaj, so renaming one here means renaming it there too.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Numer rachunku sekcja B (8 cyfr)", "10500161")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Numer rachunku sekcja C (pierwsza cyfra)", "6")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Fragment konta zależny od cyfry", "1")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Symbol okresu obrachunkowego", "2020")
        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        Ustal_Connection(Me, True, "KB;KP", True)
        ' Ustal_Connection is called with the 'KB;KP' list; if the form's Tag then compares equal
        ' to False, End stops the whole application before Form1_Load can run.
        If Me.Tag = False Then End
    End Sub
    ''' <summary>
    ''' Fills the multi-company combo through JK_OPT_Wielofirmowosc and reads the account sections
    ''' and the reference character from the registry. These values must be set before Zapisz_PLIK
    ''' runs, because Dodaj_Zapisy builds its payer keys and account prefixes from them.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo
        JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr = JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
        JK_Bibliotekax_4.JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, False)
        ' The company combo is driven only by code. Zapisz_PLIK selects the entry for each company
        ' code, and that selection reopens the connection in
        ' ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged.
        ComboBox_Bazy_Wielofirmowosc.Enabled = False
        ' WYBÓR RODZAJU BANKU
        My.Application.DoEvents()
        ' Starts with the first register type. The load, report and entry methods compare
        ' ComboBox_Rejestr.Text with exact strings, so any text that matches none of them makes
        ' those methods skip their work.
        Me.ComboBox_Rejestr.SelectedIndex = 0

        ' Spaces and hyphens are removed so that the sections join a bank reference into a plain
        ' key; for example, a stored '1111-2222' becomes '11112222'.
        Numer_rachunku_sekcja_B = JK_Rejestry.Rejestr_Odczytaj("Numer rachunku sekcja B (8 cyfr)", False).Trim.Replace(" ", "").Replace("-", "")
        Numer_rachunku_sekcja_C = JK_Rejestry.Rejestr_Odczytaj("Numer rachunku sekcja C (pierwsza cyfra)", False).Trim.Replace(" ", "").Replace("-", "")
        Referencja_Dla_Konta = JK_Rejestry.Rejestr_Odczytaj("Fragment konta zależny od cyfry", False)
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Parses MT940 text into __ING_Wyciagi, only when the first MT940 register text compared below
    ''' is selected; the card option returns at once. Each statement is cut at the next ':20:' and
    ''' read field by field with InStr and Mid, so positions are 1-based and a missing tag makes
    ''' InStr return 0. An error inside one entry is shown and that entry is skipped. An error
    ''' outside the entry loop abandons the rest of that file but not the other files.
    ''' </summary>
    Private Sub Wczytaj_PLIK()
        If ComboBox_Rejestr.Text = "ING (MT940)" Then
            Button_Zapisz.Text = "Rozpocznij import"
            Button_Zapisz.Enabled = False
            Dim Sciezka_Pliku() As String = {}
            ' ######################### WYBÓR DOKUMENTU Z KTOREGO BĘDZIE ZACZYTANY PLIK KSIEGOWOSCI (zapisywana ścieżka aby nie szukać za każdym razem, w ostatnim folderze) ###############################
            Dim pom_Sciezka As String = JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka", "")
            pom_Sciezka = IIf(pom_Sciezka.Trim <> "", JK_LastChar(pom_Sciezka.Trim, "\"), "")
            ' Unchecked means one file from the open dialog. Checked means every file named
            ' POLZEN.* in the chosen folder, in the order Directory.GetFiles returns them.
            If CheckBox1.Checked = False Then
                OpenFileDialog1.InitialDirectory = pom_Sciezka
                OpenFileDialog1.Filter = "Plik POLZEN|POLZEN.*|Plik MT940 txt|*.txt|Plik MT940 inne pliki|*.*"
                OpenFileDialog1.FileName = "POLZEN.*"
                OpenFileDialog1.ShowDialog()
                ' The dialog's FileName still holds the preset 'POLZEN.*' when the user cancels.
                ' An unchanged name therefore means no file was picked, Sciezka_Pliku stays empty
                ' and the file loop below does nothing.
                If OpenFileDialog1.FileName <> "*.txt" And OpenFileDialog1.FileName <> "POLZEN.*" Then
                    ' Stores only the folder, by removing the bare file name from the full path;
                    ' for example, 'C:\in\POLZEN.001' gives 'C:\in\', which becomes the start
                    ' folder next time.
                    JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka", OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, ""), False)
                    ReDim Preserve Sciezka_Pliku(0)
                    Sciezka_Pliku(0) = OpenFileDialog1.FileName
                End If
            Else
                FolderBrowserDialog1.SelectedPath = pom_Sciezka
                FolderBrowserDialog1.ShowDialog()
                If FolderBrowserDialog1.SelectedPath.Trim <> "" Then
                    JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka", FolderBrowserDialog1.SelectedPath.Trim, False)
                    ' GetFiles returns an empty array for a folder without matches, so nothing is
                    ' parsed and the import button stays disabled.
                    Sciezka_Pliku = IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "POLZEN.*")
                End If
            End If
            ' ######################### WYBÓR DOKUMENTU Z KTOREGO BĘDZIE ZACZYTANY PLIK KSIEGOWOSCI (zapisywana ścieżka aby nie szukać za każdym razem, w ostatnim folderze) ###############################
            Me.Refresh()
            Dim OK As Boolean = False
            ' Clears statements from an earlier load, so an import uses only what this run parses.
            ' Statements from several files of one run are appended together.
            __ING_Wyciagi = Nothing
            For Each MyPlik In Sciezka_Pliku
                ' Only in single-file mode does the button text name the file; for example, a path
                ' ending in '\POLZEN.001' shows 'Rozpocznij import (POLZEN.001)'.
                If CheckBox1.Checked = False Then Button_Zapisz.Text = "Rozpocznij import (" & Mid(MyPlik, InStrRev(MyPlik, "\") + 1) & ")"
                Try
                    ' The whole file is read with Encoding.Default and trimmed before statements
                    ' are searched.
                    Dim reader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(MyPlik, System.Text.Encoding.Default)
                    Dim Content As String = reader.ReadToEnd()
                    reader.Close()
                    ' Each pass of the loop below handles one statement. Dane is moved to its
                    ' ':20:', and Wyciag_Dane takes the text up to the next ':20:', searched from
                    ' position 4 so the current tag is not found again. With a second ':20:' at
                    ' position 300, Wyciag_Dane is characters 1 to 299; without one, it runs to
                    ' the end.
                    Dim Dane As String = Content.Trim()
                    'przeczytanie pliku
                    While InStr(Dane, ":20:") > 0 ' czy są jeszcze wyciągi do zbadania? 
                        ' obcinam do pierwszego wystąpienia :20:
                        'Abs. historii: gdy mam saldo otwarcia wyrzucone to omijam je w efekcie zapisywania wyciagu (nie zapiszę historycznych wyciągów, tylko ostatni)
                        Dane = Mid(Dane, InStr(Dane, ":20:")) ' Od pierwszego wystąpienia (poszczególne wyciągi)
                        ' Only this statement, up to the next ":20:", so a statement without entries
                        ' does not take the entries and balance of the next one.
                        Dim Wyciag_Dane As String = Mid(Dane, 1, IIf(InStr(4, Dane, ":20:") > 0, InStr(4, Dane, ":20:") - 1, Len(Dane))) ' pobranie danych do przetwarzania
                        Dim Wyciag_Przetwarzany As Boolean = False ' jeżeli pozytywnie przejdzie przetwarzanie to ustawiam na "True", wysiągów jest sporo więc traktuję je z szacunkiem (noooo, chyba, że jest ich ponad 100)
                        ' pom_Wyciag is a structure filled locally and copied into __ING_Wyciagi
                        ' only at the end of the pass, so every field must be set before
                        ' DodajWyciag.
                        Dim pom_Wyciag As New JK_ING_MT940_Wyciag ' wyciąg przepakowany
                        ' OBCIĘCIE NAGŁÓWKA (w tym saldo otwaracia)
                        Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":25:") + 4) 'pominięcie początku ":25:"
                        ' The header has been cut just after ':25:'; if ':25:' is missing, InStr
                        ' gives 0 and Mid starts at 4, dropping three characters. The account
                        ' number is the trimmed text before ':28C:'; for example, '123456789'
                        ' followed by CR LF and ':28C:' gives '123456789'.
                        If InStr(Wyciag_Dane, ":28C:") > 0 Then 'nazwa pliku wyciągu (mieści się tam numer rachunku i numer wyciągu)
                            pom_Wyciag.Numer_Rachunku = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":28C:") - 1).Trim
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":28C:") + 5)
                        Else
                            Module_JK_Funkcje.oo()
                        End If
                        If InStr(Wyciag_Dane, ":60F:") > 0 Then 'saldo końcowe poprzedniego wyciągu
                            ' The trimmed text between ':28C:' and ':60F:' is the statement
                            ' number. From here on, Wyciag_Dane starts with the ':60F:' tag
                            ' itself.
                            pom_Wyciag.Numer_Wyciągu = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":60F:") - 1).Trim '<---- numer wyciągu
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":60F:"))
                            If InStr(Wyciag_Dane, ":61:") > 0 Then 'początek pierwszej transakcji
                                ' Mid from 6 removes the 5-character ':60F:' tag. The opening
                                ' balance is the trimmed rest up to ':61:', so it keeps the whole
                                ' field body (mark, date, currency and amount) as one string.
                                Wyciag_Dane = Mid(Wyciag_Dane, 6) 'obcięcie ":60F:"
                                pom_Wyciag.Saldo_Otwarcia = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":61:") - 1).Trim '<---- Saldo otwarcia
                            Else
                                Module_JK_Funkcje.oo()
                            End If
                        Else
                            Module_JK_Funkcje.oo()
                        End If
                        ' różnica
                        If InStr(Wyciag_Dane, ":61:") > 0 Then '------------------->> zaczynają się transakcje (jeżeli zostało do dale co z czym łączyć, a przede wszystkim czy jest co łaczyć)
                            ' From the first ':61:' on, the statement has entries. Wyciag_Dane
                            ' keeps everything up to the end of the statement, ':62F:' included,
                            ' while pom_Wyciag_Dane below is the copy that the entry loop
                            ' consumes.
                            Wyciag_Przetwarzany = True
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":61:"))
                            Dim pom_Wyciag_Dane As String = Wyciag_Dane
                            ' A CR LF followed by '-' ends the message, so the entry text is cut
                            ' just before it; with that pair at 500, pom_Wyciag_Dane keeps
                            ' characters 1 to 499. The position is taken from Wyciag_Dane, which
                            ' still equals pom_Wyciag_Dane at this point.
                            If InStr(pom_Wyciag_Dane, vbCrLf & "-") > 0 Then pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, 1, InStr(Wyciag_Dane, vbCrLf & "-") - 1)

                            ' All entries of this statement go into this one transaction, so each
                            ' parsed statement ends up with at most one JK_ING_MT940_Transakcja.
                            Dim pom_Wyciag_Transakcja As New JK_ING_MT940_Transakcja
                            ' An entry is taken only while both a ':61:' and a '~63' remain.
                            ' Trailing text without a '~63' subfield is left unparsed, and the
                            ' loop ends.
                            While InStr(pom_Wyciag_Dane, ":61:") > 0 And InStr(pom_Wyciag_Dane, "~63") > 0 ' Czy są jeszcze nie przetworzone transakcje?(jeżeli nie zniknie to mam nważnie poprzerabiane)
                                ' Dlugosc_Transakcji is the position of the '3' in the first
                                ' '~63'. With '~63' at 120 it is 122, so the slice below ends
                                ' exactly at the end of that tag.
                                Dim Dlugosc_Transakcji As Int32 = InStr(pom_Wyciag_Dane, "~63") + 2 '2 to "~63"
                                Try
                                    ' The fields below are read at fixed offsets that assume the
                                    ' slice opens with the 4-character ':61:' tag. The slice
                                    ' ':61:2301150115C123,45S034REF1//ABCXYZ1', then CR LF and
                                    ' ':86:', gives value date '230115', booking date '0115', mark
                                    ' 'C', amount '123,45', code 'S034' and customer reference
                                    ' 'REF1'.
                                    Dim pom_Wyciag_Dane_Rozbiór As String = Mid(pom_Wyciag_Dane, 1, Dlugosc_Transakcji).Trim
                                    Dim pom_Wyciag_Transakcja_Element As New JK_ING_MT940_Transakcja_Element
                                    'rozbiór 
                                    pom_Wyciag_Transakcja_Element.Data_Waluty = Mid(pom_Wyciag_Dane_Rozbiór, 5, 6)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 11)
                                    pom_Wyciag_Transakcja_Element.Data_Ksiegowania = Mid(pom_Wyciag_Dane_Rozbiór, 1, 4)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 5)
                                    pom_Wyciag_Transakcja_Element.Kierunek = Mid(pom_Wyciag_Dane_Rozbiór, 1, 1)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 2)
                                    ' The amount ends at the first 'S' of the rest. That 'S' and
                                    ' the three characters after it become Kod_Tranzakcji.
                                    pom_Wyciag_Transakcja_Element.Kwota = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "S") - 1)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "S"))
                                    pom_Wyciag_Transakcja_Element.Kod_Tranzakcji = Mid(pom_Wyciag_Dane_Rozbiór, 1, 4)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 5)
                                    ' With '//', the text before it is the customer reference, and
                                    ' the text after it up to ':86:' is the bank reference. That
                                    ' bank reference keeps any line break before ':86:', for
                                    ' example 'ABCXYZ1' plus CR LF. Without '//', both references
                                    ' get the same text up to ':86:'.
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "//") > 0 Then
                                        pom_Wyciag_Transakcja_Element.Referencje_klienta = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "//") - 1)
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "//") + 2)
                                        pom_Wyciag_Transakcja_Element.Referencje_banku = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                    Else
                                        pom_Wyciag_Transakcja_Element.Referencje_klienta = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                        pom_Wyciag_Transakcja_Element.Referencje_banku = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                    End If
                                    ' The slice is moved past ':86:' so that the '~nn' subfields
                                    ' of the information field are searched only from there on.
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") + 4)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, ":86:")) ' wybiera kolejne wystąpienie

                                    Dim Wyciag_Pom As String = ""
                                    ' Subfields ~20 to ~27 are appended to Wyciag_Pom in tag
                                    ' order. Each step needs its own tag and the next tag, takes
                                    ' the text between them and moves the remainder past its own
                                    ' tag, so a tag that occurs only before an already consumed
                                    ' one is not found. For '~20Invoice 12~21 paid~22' the first
                                    ' two steps take 'Invoice 12' and ' paid'.
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~20") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~21") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~20") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~21") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~21") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~22") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~21") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~22") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~22") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~23") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~22") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~23") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~23") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~24") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~23") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~24") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~24") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~25") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~24") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~25") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~25") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~26") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~25") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~26") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~26") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~27") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~26") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~27") - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~27") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~28") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~27") + 3)
                                        ' Only ~27's text is ended by ~28. No step looks for a tag
                                        ' after ~28, so the text that follows ~28 is not
                                        ' collected.
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~28") - 1)
                                    End If
                                    ' W niektórych wyciągach występują anomalie (obcinanie (brakuje ~xx: lub występuje samo ~ na końcu (bez wartości numerycznej))...normalnymi sposobami nie wybieram go z danych)
                                    ' proponuję, aby obcinana była informacja tranzakcyjna (nie martwy mnie to)
                                    Try
                                        ' Subfields ~32 and ~33 fill the two lines of
                                        ' Opis_Tranzakcji. The length is the closing tag position
                                        ' minus 3, so the two characters just before that tag are
                                        ' dropped too. In 'TEXT1', CR LF, '~33', the tag is at 8
                                        ' and the first 5 characters, 'TEXT1', are kept.
                                        If InStr(pom_Wyciag_Dane_Rozbiór, "~32") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~33") > 0 Then
                                            pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~32") + 3)
                                            pom_Wyciag_Transakcja_Element.Opis_Tranzakcji = {Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~33") - 3).Trim, ""}
                                        End If
                                        If InStr(pom_Wyciag_Dane_Rozbiór, "~33") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~34") > 0 Then
                                            pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~33") + 3)
                                            ' The second line keeps the first one and adds the ~33
                                            ' text up to ~34, cut the same way. If ~32 was
                                            ' missing, Opis_Tranzakcji is still Nothing and
                                            ' reading its first item raises an exception, which
                                            ' the Catch below absorbs.
                                            pom_Wyciag_Transakcja_Element.Opis_Tranzakcji = {pom_Wyciag_Transakcja_Element.Opis_Tranzakcji(0), Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~34") - 3).Trim}
                                        End If
                                    Catch ex As Exception
                                        ' Errors in the description lines are ignored, so the
                                        ' entry is still added with whatever was read before them.
                                        Module_JK_Funkcje.oo()
                                    End Try

                                    ' The ~38 text up to ~62 is taken as the client account. Mid
                                    ' from 3 skips the first two characters after the tag; for
                                    ' example, 'XX12345~62' (with ~62 at 8) gives '12345'.
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~38") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~62") > 0 Then
                                        ' jeżeli są zapisy z adresowaniem poprzez Rachunek pacjenta to ustawiam numer rachunku (dostępny tylko w przelewach)
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~38") + 3)
                                        pom_Wyciag_Transakcja_Element.Rachunek_Klienta = Mid(pom_Wyciag_Dane_Rozbiór, 3, InStr(pom_Wyciag_Dane_Rozbiór, "~62") - 3).Trim
                                    End If

                                    If InStr(pom_Wyciag_Dane_Rozbiór, "~62") > 0 And InStr(pom_Wyciag_Dane_Rozbiór, "~63") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "~62") + 3)
                                        ' Opis_Tranzakcji is still Nothing when no ~32 was found,
                                        ' so it is set to two empty lines before the ~62 text is
                                        ' appended to the second line.
                                        If IsNothing(pom_Wyciag_Transakcja_Element.Opis_Tranzakcji) Then pom_Wyciag_Transakcja_Element.Opis_Tranzakcji = {"", ""}
                                        ' The ~62 text up to ~63 is appended to the second line,
                                        ' using the same minus-3 length as for ~32 and ~33.
                                        pom_Wyciag_Transakcja_Element.Opis_Tranzakcji = {pom_Wyciag_Transakcja_Element.Opis_Tranzakcji(0), pom_Wyciag_Transakcja_Element.Opis_Tranzakcji(1) & Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "~63") - 3).Trim}
                                    End If
                                    ' Dodatkowy_opis holds the joined ~20 to ~27 text.
                                    ' Dodaj_Zapisy uses it as the entry description when a payer
                                    ' is found.
                                    pom_Wyciag_Transakcja_Element.Dodatkowy_opis = Wyciag_Pom.Trim
                                    ' The element structure is copied into the transaction's
                                    ' array, so later changes to pom_Wyciag_Transakcja_Element
                                    ' would not reach it; a new element is created on every pass.
                                    pom_Wyciag_Transakcja.DodajTransakcjaElementy(pom_Wyciag_Transakcja_Element)
                                    ' The next slice starts three characters after
                                    ' Dlugosc_Transakcji: with '~63' ending at 122, parsing
                                    ' resumes at 125, and the two characters after the tag are
                                    ' skipped. The Length test matters only for very short text,
                                    ' which could not satisfy the loop condition anyway.
                                    If pom_Wyciag_Dane.Length > 4 Then pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, Dlugosc_Transakcji + 3) ' to "~63" (nie usunie niekompletnych)
                                Catch ex As Exception
                                    ' On a failed entry the message is shown and the same amount
                                    ' of text is skipped, so the loop moves on to the next '~63'
                                    ' instead of retrying the same entry.
                                    module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                    JK_Komunikat(, , "Błąd", ex.Message, "")
                                    pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, Dlugosc_Transakcji + 3)
                                End Try
                            End While
                            ' The transaction is added only after its loop ends, because the
                            ' structure is copied in and DodajTransakcjaElementy replaces its
                            ' array with ReDim Preserve. Elements added after the copy would not
                            ' appear in it.
                            pom_Wyciag.DodajTransakcje(pom_Wyciag_Transakcja)
                        Else ' nie ma już ':61:'
                            ' NIC NIE ROBIĘ (tylko rozpakowywuję saldo końcowe) 
                            pom_Wyciag.Saldo_Otwarcia = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":62F:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ") ' <---- saldo otwarcia wyciagu
                        End If
                        ' The closing balance is read at fixed offsets after ':62F:'. In
                        ' 'C230131PLN1500,00', characters 2 to 7 give the statement date '230131',
                        ' and Saldo_Koncowe takes everything from character 11 on ('1500,00' and
                        ' any text after it), skipping the mark and the 3-letter currency.
                        Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":62F:") + 5)
                        pom_Wyciag.Saldo_Koncowe = Mid(Wyciag_Dane, 11)
                        pom_Wyciag.Data_Wyciagu = Mid(Wyciag_Dane, 2, 6)
                        ' DodajWyciag is called on the field itself, so the grown array is stored
                        ' in __ING_Wyciagi and not in a copy.
                        __ING_Wyciagi.DodajWyciag(pom_Wyciag)
                        ' Dropping the first three characters breaks the ':20:' at the start of
                        ' Dane, so the next InStr finds the following statement; for example,
                        ' ':20:ABC' becomes '0:ABC'.
                        If Dane.Length > 4 Then Dane = Mid(Dane, 4).Trim Else Dane = "" 'tylo w takim układzie znajdziemy kolejny wyciąg :60F:
                    End While
                    ' Reached once the whole file text has been walked without an error escaping
                    ' the entry loop. It enables the import even when no ':20:' was found.
                    Button_Zapisz.Enabled = True

                    ' wszystkie wyciągi mam automatycznie rozparsowane i poukładane
                Catch ex As Exception
                    module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(, , "Błąd", ex.Message, "")
                End Try
                ' JK_Progres_Ukryj is called for JK_Progres after every file, whether the file
                ' parsed or failed.
                module_jk_progres.JK_Progres_Ukryj(JK_Progres)
            Next
        ElseIf ComboBox_Rejestr.Text = "ING (wyciąg z kart)" Then
            ' do wykonania import z wyciagów dla kart (!!! zapisy się powtarzają przy sprawdzaniu stanów i mogą się pojawić w jakimś tam okresie rozbierzności pomiędzy wystawieniem faktury z karty a pobraniem środków z konta (potrzebony pomysł na usuwanie dublujących wpisów?))
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' A second MT940 parser, shaped like Wczytaj_PLIK, for a layout where ':25:' and ':60F:' carry
    ''' extra leading characters. Here each entry is bounded by the next ':61:' or by ':62F:'
    ''' instead of by '~63', and the ':86:' subfields are tagged with '^'. It fills the same
    ''' __ING_Wyciagi and acts only for its own register text.
    ''' </summary>
    Private Sub Wczytaj_PLIK_PROFFICE_MT940()
        If ComboBox_Rejestr.Text = "Pekao SA (PROFFICE MT940)" Then
            Button_Zapisz.Text = "Rozpocznij import"
            Button_Zapisz.Enabled = False
            Dim Sciezka_Pliku() As String = {}
            ' ######################### WYBÓR DOKUMENTU Z KTOREGO BĘDZIE ZACZYTANY PLIK KSIEGOWOSCI (zapisywana ścieżka aby nie szukać za każdym razem, w ostatnim folderze) ###############################
            Dim pom_Sciezka As String = JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka", "")
            pom_Sciezka = IIf(pom_Sciezka.Trim <> "", JK_LastChar(pom_Sciezka.Trim, "\"), "")
            ' File choice and the saved start folder work exactly as in Wczytaj_PLIK.
            If CheckBox1.Checked = False Then
                OpenFileDialog1.InitialDirectory = pom_Sciezka
                OpenFileDialog1.Filter = "Plik POLZEN|POLZEN.*|Plik MT940 txt|*.txt|Plik MT940 inne pliki|*.*"
                OpenFileDialog1.FileName = "POLZEN.*"
                OpenFileDialog1.ShowDialog()
                If OpenFileDialog1.FileName <> "*.txt" And OpenFileDialog1.FileName <> "POLZEN.*" Then
                    JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka", OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, ""), False)
                    ReDim Preserve Sciezka_Pliku(0)
                    Sciezka_Pliku(0) = OpenFileDialog1.FileName
                End If
            Else
                FolderBrowserDialog1.SelectedPath = pom_Sciezka
                FolderBrowserDialog1.ShowDialog()
                If FolderBrowserDialog1.SelectedPath.Trim <> "" Then
                    JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka", FolderBrowserDialog1.SelectedPath.Trim, False)
                    Sciezka_Pliku = IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "POLZEN.*")
                End If
            End If
            ' ######################### WYBÓR DOKUMENTU Z KTOREGO BĘDZIE ZACZYTANY PLIK KSIEGOWOSCI (zapisywana ścieżka aby nie szukać za każdym razem, w ostatnim folderze) ###############################
            Me.Refresh()
            Dim OK As Boolean = False
            ' Both parsers write __ING_Wyciagi, so a run of this method also replaces statements
            ' loaded by Wczytaj_PLIK.
            __ING_Wyciagi = Nothing
            For Each MyPlik In Sciezka_Pliku
                If CheckBox1.Checked = False Then Button_Zapisz.Text = "Rozpocznij import (" & Mid(MyPlik, InStrRev(MyPlik, "\") + 1) & ")"
                Try
                    Dim reader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(MyPlik, System.Text.Encoding.Default)
                    Dim Content As String = reader.ReadToEnd()
                    reader.Close()
                    Dim Dane As String = Content.Trim()
                    'przeczytanie pliku
                    While InStr(Dane, ":20:") > 0 ' czy są jeszcze wyciągi do zbadania? 
                        ' obcinam do pierwszego wystąpienia :20:
                        'Abs. historii: gdy mam saldo otwarcia wyrzucone to omijam je w efekcie zapisywania wyciagu (nie zapiszę historycznych wyciągów, tylko ostatni)
                        Dane = Mid(Dane, InStr(Dane, ":20:")) ' Od pierwszego wystąpienia (poszczególne wyciągi)
                        ' Only this statement, up to the next ":20:", so a statement without entries
                        ' does not take the entries and balance of the next one.
                        Dim Wyciag_Dane As String = Mid(Dane, 1, IIf(InStr(4, Dane, ":20:") > 0, InStr(4, Dane, ":20:") - 1, Len(Dane))) ' pobranie danych do przetwarzania
                        Dim Wyciag_Przetwarzany As Boolean = False ' jeżeli pozytywnie przejdzie przetwarzanie to ustawiam na "True", wysiągów jest sporo więc traktuję je z szacunkiem (noooo, chyba, że jest ich ponad 100)
                        Dim pom_Wyciag As New JK_ING_MT940_Wyciag ' wyciąg przepakowany
                        ' OBCIĘCIE NAGŁÓWKA (w tym saldo otwaracia)
                        Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":25:") + 5) 'pominięcie początku ":25:"
                        ' The header is cut five characters after the start of ':25:', one more
                        ' than in Wczytaj_PLIK. The account number runs from character 3 up to
                        ' just before ':28:'; with ':28:' at 12, that is characters 3 to 11,
                        ' trimmed.
                        If InStr(Wyciag_Dane, ":28:") > 0 Then 'nazwa pliku wyciągu (mieści się tam numer rachunku i numer wyciągu)
                            pom_Wyciag.Numer_Rachunku = Mid(Wyciag_Dane, 3, InStr(Wyciag_Dane, ":28:") - 3).Trim
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":28:") + 4)
                        Else
                            Module_JK_Funkcje.oo()
                        End If
                        If InStr(Wyciag_Dane, ":60F:") > 0 Then 'saldo końcowe poprzedniego wyciągu
                            pom_Wyciag.Numer_Wyciągu = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":60F:") - 1).Trim '<---- numer wyciągu
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":60F:"))
                            If InStr(Wyciag_Dane, ":61:") > 0 Then 'początek pierwszej transakcji
                                ' Mid from 16 removes 15 characters: the 5-character ':60F:' tag
                                ' and the first 10 characters of its body (in the standard layout,
                                ' mark, 6-digit date and 3-letter currency). The opening balance
                                ' then stops two characters before ':61:'; with ':61:' at 12,
                                ' characters 1 to 9 are kept.
                                Wyciag_Dane = Mid(Wyciag_Dane, 16) 'obcięcie ":60F:C"
                                '################## ODJĘTE RÓWNIEŻ BIC 7682 (3 znaki) 
                                pom_Wyciag.Saldo_Otwarcia = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":61:") - 3).Trim '<---- Saldo otwarcia
                            Else
                                Module_JK_Funkcje.oo()
                            End If
                        Else
                            Module_JK_Funkcje.oo()
                        End If
                        ' różnica
                        If InStr(Wyciag_Dane, ":61:") > 0 Then '------------------->> zaczynają się transakcje (jeżeli zostało do dale co z czym łączyć, a przede wszystkim czy jest co łaczyć)
                            Wyciag_Przetwarzany = True
                            Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":61:"))
                            Dim pom_Wyciag_Dane As String = Wyciag_Dane
                            ' The cut at the end of the message works as in Wczytaj_PLIK.
                            If InStr(pom_Wyciag_Dane, vbCrLf & "-") > 0 Then pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, 1, InStr(Wyciag_Dane, vbCrLf & "-") - 1)

                            Dim pom_Wyciag_Transakcja As New JK_ING_MT940_Transakcja

                            ' Entries continue while both a ':61:' and a ':62F:' are left, so the
                            ' last entry of a statement is bounded by the closing balance tag.
                            While InStr(pom_Wyciag_Dane, ":61:") > 0 And InStr(pom_Wyciag_Dane, ":62F:") > 0 ' Czy są jeszcze nie przetworzone transakcje?(jeżeli nie zniknie to mam nważnie poprzerabiane)
                                Dim Dlugosc_Transakcji As Int32
                                Try
                                    ' If another ':61:' follows the current one (searched from
                                    ' position 5, past the current tag), the slice reaches the end
                                    ' of that next tag. With the next ':61:' at 200, InStr on the
                                    ' substring gives 196 and Dlugosc_Transakcji becomes 203, the
                                    ' ':' that ends the tag.
                                    If InStr(Mid(pom_Wyciag_Dane, 5), ":61:") > 0 Then
                                        Dlugosc_Transakcji = InStr(Mid(pom_Wyciag_Dane, 5), ":61:") + 7
                                    ElseIf InStr(pom_Wyciag_Dane, ":62F:") > 0 Then
                                        ' For the last entry, the slice reaches four characters
                                        ' past ':62F:'; with ':62F:' at 300, the tag covers 300 to
                                        ' 304 and the slice ends at 308.
                                        Dlugosc_Transakcji = InStr(pom_Wyciag_Dane, ":62F:") + 8
                                    End If
                                    ' koniec poszukiwania zakresu
                                    Dim pom_Wyciag_Dane_Rozbiór As String = Mid(pom_Wyciag_Dane, 1, Dlugosc_Transakcji).Trim
                                    Dim pom_Wyciag_Transakcja_Element As New JK_ING_MT940_Transakcja_Element
                                    'rozbiór 
                                    pom_Wyciag_Transakcja_Element.Data_Waluty = Mid(pom_Wyciag_Dane_Rozbiór, 5, 6)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 11)
                                    pom_Wyciag_Transakcja_Element.Data_Ksiegowania = Mid(pom_Wyciag_Dane_Rozbiór, 1, 4)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 5)

                                    ' After the 4-character booking date, six more characters are
                                    ' skipped before the debit/credit mark is read.
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 7) ' "B7,"

                                    pom_Wyciag_Transakcja_Element.Kierunek = Mid(pom_Wyciag_Dane_Rozbiór, 1, 1)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 2)

                                    ' When the three characters after the mark are not 'N00', the
                                    ' thirteen characters from there are kept in
                                    ' Litera_Kodu_Waluty. Either way, three characters are then
                                    ' dropped before the amount.
                                    If Mid(pom_Wyciag_Dane_Rozbiór, 1, 3) <> "N00" Then
                                        pom_Wyciag_Transakcja_Element.Litera_Kodu_Waluty = Mid(pom_Wyciag_Dane_Rozbiór, 1, 13) ' np. "LT-PLN"
                                    End If
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 4)

                                    ' The amount ends at the first 'N'. That 'N' and the next
                                    ' three characters form Kod_Tranzakcji, taken the same way as
                                    ' the 'S' code in Wczytaj_PLIK.
                                    pom_Wyciag_Transakcja_Element.Kwota = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "N") - 1)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "N"))
                                    pom_Wyciag_Transakcja_Element.Kod_Tranzakcji = Mid(pom_Wyciag_Dane_Rozbiór, 1, 4)
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 5)


                                    If InStr(pom_Wyciag_Dane_Rozbiór, "//") > 0 Then
                                        pom_Wyciag_Transakcja_Element.Referencje_klienta = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, "//") - 1)
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "//") + 2)
                                        pom_Wyciag_Transakcja_Element.Referencje_banku = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                    Else
                                        pom_Wyciag_Transakcja_Element.Referencje_klienta = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                        pom_Wyciag_Transakcja_Element.Referencje_banku = Mid(pom_Wyciag_Dane_Rozbiór, 1, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") - 1)
                                    End If

                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, ":86:") + 4)

                                    ' jeżeli jest :86: po którym zaraz występuje "^" to traktuję poniżej
                                    pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, 5)

                                    Dim Wyciag_Pom As String = ""
                                    ' Subfields ^00 and ^20 to ^28 are appended to Wyciag_Pom in
                                    ' that order. Unlike the '~' format, each needs only its own
                                    ' tag. Its text ends before the next '^', or else before
                                    ' ':61:', or else before ':62F:', or else runs to the end of
                                    ' the slice (the 100000 fallback). Each step moves past its
                                    ' tag, so tags must come in this order to be found.
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^00") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^00") + 3)
                                        ' The length is the marker position minus one; for
                                        ' 'Invoice 5^20rent', the '^' at 10 gives 9 characters,
                                        ' 'Invoice 5'.
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^20") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^20") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^21") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^21") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^22") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^22") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^23") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^23") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^24") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^24") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^25") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^25") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^26") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^26") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^27") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^27") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^28") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^28") + 3)
                                        Wyciag_Pom = JK_Czy_Puste(Wyciag_Pom, " ", True) & Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    If InStr(pom_Wyciag_Dane_Rozbiór, "^38") > 0 Then
                                        pom_Wyciag_Dane_Rozbiór = Mid(pom_Wyciag_Dane_Rozbiór, InStr(pom_Wyciag_Dane_Rozbiór, "^38") + 3)
                                        ' The ^38 text goes whole into Rachunek_Klienta, without
                                        ' the two-character skip used for ~38 in Wczytaj_PLIK.
                                        pom_Wyciag_Transakcja_Element.Rachunek_Klienta = Mid(pom_Wyciag_Dane_Rozbiór, 1, IIf(InStr(pom_Wyciag_Dane_Rozbiór, "^") > 0, InStr(pom_Wyciag_Dane_Rozbiór, "^"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":61:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":61:"), IIf(InStr(pom_Wyciag_Dane_Rozbiór, ":62F:") > 0, InStr(pom_Wyciag_Dane_Rozbiór, ":62F:"), 100000))) - 1)
                                    End If
                                    ' This format fills no Opis_Tranzakcji, so when the payer is
                                    ' unknown, Dodaj_Zapisy falls back to Dodatkowy_opis for the
                                    ' description.
                                    pom_Wyciag_Transakcja_Element.Dodatkowy_opis = Wyciag_Pom.Trim
                                    pom_Wyciag_Transakcja.DodajTransakcjaElementy(pom_Wyciag_Transakcja_Element)
                                    ' Resuming at Dlugosc_Transakcji - 3 puts the next slice
                                    ' exactly at the next ':61:' (position 200 in the example
                                    ' above). For the last entry it resumes just past ':62F:',
                                    ' after which the loop ends unless another ':62F:' follows.
                                    If pom_Wyciag_Dane.Length > 4 Then pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, Dlugosc_Transakcji - 3)
                                Catch ex As Exception
                                    JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                    JK_Komunikat(, , "Błąd", ex.Message, "")
                                    ' A failing entry is skipped by the same step, so the loop
                                    ' still advances.
                                    pom_Wyciag_Dane = Mid(pom_Wyciag_Dane, Dlugosc_Transakcji - 3)
                                End Try
                            End While
                            pom_Wyciag.DodajTransakcje(pom_Wyciag_Transakcja)
                        Else ' nie ma już ':61:'
                            ' NIC NIE ROBIĘ (tylko rozpakowywuję saldo końcowe) 
                            pom_Wyciag.Saldo_Otwarcia = Mid(Wyciag_Dane, 1, InStr(Wyciag_Dane, ":62F:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ") ' <---- saldo otwarcia wyciagu
                        End If
                        Wyciag_Dane = Mid(Wyciag_Dane, InStr(Wyciag_Dane, ":62F:") + 5)
                        pom_Wyciag.Saldo_Koncowe = Mid(Wyciag_Dane, 11)
                        pom_Wyciag.Data_Wyciagu = Mid(Wyciag_Dane, 2, 6)
                        __ING_Wyciagi.DodajWyciag(pom_Wyciag)
                        If Dane.Length > 4 Then Dane = Mid(Dane, 4).Trim Else Dane = "" 'tylo w takim układzie znajdziemy kolejny wyciąg :60F:
                    End While
                    Button_Zapisz.Enabled = True

                    ' wszystkie wyciągi mam automatycznie rozparsowane i poukładane
                Catch ex As Exception
                    module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(, , "Błąd", ex.Message, "")
                End Try
                module_jk_progres.JK_Progres_Ukryj(JK_Progres)
            Next
            Module_JK_Funkcje.oo()
        ElseIf ComboBox_Rejestr.Text = "ING (wyciąg z kart)" Then
            ' do wykonania import z wyciagów dla kart (!!! zapisy się powtarzają przy sprawdzaniu stanów i mogą się pojawić w jakimś tam okresie rozbierzności pomiędzy wystawieniem faktury z karty a pobraniem środków z konta (potrzebony pomysł na usuwanie dublujących wpisów?))
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Resets the import button text and parses through Wczytaj_PLIK, which acts only for its own
    ''' register text.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        Button_Zapisz.Text = "Rozpocznij import"
        Wczytaj_PLIK()
    End Sub
    ''' <summary>
    ''' Deletes the JK_Stat rows stored for this application name and this computer name, prepares
    ''' the status window, runs the import and writes a closing status line.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        ' usunięcie wcześniejszych statystyk
        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie("Delete from dbo.JK_Stat where STAT_Aplikacja ='" & My.Application.Info.AssemblyName.Trim & "' and STAT_Stanowisko ='" & My.Computer.Name.Trim & "'", True, 0)
        ' tworzenie kolejnych
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Zamknij_Okno()
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis_Ustaw_Baza_KNF(True)
        ' Zapisz_PLIK works only on __ING_Wyciagi, so a load must have parsed statements before
        ' this click has anything to import.
        Zapisz_PLIK()
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#ZKoniec importu.", False, "", False, False)
    End Sub
    ''' <summary>
    ''' Regroups every parsed element by company code and statement. For each company code it then
    ''' finds the matching multi-company entry, logs into that database, reads the accounting period
    ''' id and creates the reports through Dodaj_Raporty. The form is disabled for the whole run, so
    ''' its controls cannot start a second import meanwhile.
    ''' </summary>
    Private Sub Zapisz_PLIK()
        Me.Enabled = False
        ' Resetting the structure clears the groups of an earlier import, so a second import after
        ' one load rebuilds the same groups.
        __INGMT940_Bazy = Nothing
        ' If(..., {}) turns a Nothing array into an empty one, so a load that parsed nothing, or a
        ' statement without transactions, adds no group.
        For Each Wyciag In If(__ING_Wyciagi.Wyciagi, {})
            ' pobieranie listy baz z wyciagów
            For Each Transakcja In If(Wyciag.Transakcje, {})
                For Each Element In If(Transakcja.Elementy, {})
                    ' Characters 4 to 6 of the bank reference name the target company. For
                    ' example, a reference "ABCXYZ..." groups the entry under "XYZ". Entries are
                    ' regrouped per company and per statement, and the statement's
                    ' transactions are flattened into one element list.
                    Dim pId_Baza As Int32 = __INGMT940_Bazy.SzukajBaze(Mid(Element.Referencje_banku, 4, 3))
                    ' An unknown code starts a new JK_INGMT940_Baza. Because DodajBaze returns the
                    ' new index, pId_Baza is valid for the calls below.
                    If pId_Baza = -1 Then pId_Baza = __INGMT940_Bazy.DodajBaze(New JK_INGMT940_Baza With {.Nazwa = Mid(Element.Referencje_banku, 4, 3)})
                    ' Bazy(pId_Baza) is an array element, so SzukajWyciag, DodajWyciag and
                    ' DodajElement act on the stored structure itself. The same calls on a copy,
                    ' such as a For Each variable, would leave Bazy unchanged.
                    Dim pId_Wyciag As Int32 = __INGMT940_Bazy.Bazy(pId_Baza).SzukajWyciag(Wyciag.Numer_Wyciągu, Wyciag.Numer_Rachunku, Wyciag.Data_Wyciagu)
                    ' Statements are keyed by number, account and date, so statements of different
                    ' accounts or years with the same number get their own reports.
                    If pId_Wyciag = -1 Then pId_Wyciag = __INGMT940_Bazy.Bazy(pId_Baza).DodajWyciag(New JK_INGMT940_Wyciag With {.Numer_Wyciągu = Wyciag.Numer_Wyciągu, .Numer_Rachunku = Wyciag.Numer_Rachunku, .Data_Wyciagu = Wyciag.Data_Wyciagu})
                    ' Each group statement gets an element right after it is created, so Elementy
                    ' holds at least one element when Dodaj_Raporty and Dodaj_Zapisy read its
                    ' Length.
                    __INGMT940_Bazy.Bazy(pId_Baza).Wyciagi(pId_Wyciag).DodajElement(Element)
                Next
            Next
        Next
        ' rozpoczecie przenoszenia na podstawie zmiennych (struktur) pozyskanych z projektu erp asseco (TUTAJ NASTĘPUJĘ UZUPEŁNIANIE KART RACHUNKOWYCH.
        ComboBox_Bazy_Wielofirmowosc.SelectedIndex = -1
        ' For each company code the combo items are scanned. An item matches when its first ';'
        ' field, upper-cased and trimmed, begins with the code; for example, code 'XYZ' matches
        ' 'XYZ TRADE;DB1'. The first match wins. Because SelectedIndex was reset to -1 just
        ' before, the first match is always a real index change.
        For Each Baza In If(__INGMT940_Bazy.Bazy, {})
            Dim Baza_Znaleziona As Boolean = False
            For Each Wyr As String In ComboBox_Bazy_Wielofirmowosc.Items
                If Mid(Wyr.Split(";")(0).ToUpper.Trim, 1, Baza.Nazwa.ToString.Trim.Length) = Baza.Nazwa.ToString.ToUpper Then
                    ' Assigning Text selects the matching item, which raises SelectedIndexChanged.
                    ' When the license number is above 1, that handler reopens Connection_Baza on
                    ' the item's second ';' field before the login below.
                    ComboBox_Bazy_Wielofirmowosc.Text = Wyr
                    Baza_Znaleziona = True
                    Exit For
                Else
                    Module_JK_Funkcje.oo()
                End If
            Next
            If Baza_Znaleziona Then
                ' The login for the 'KB' module uses the selected combo entry. Dodaj_Raporty runs
                ' only when the login returns True, but Wylogowanie is called either way.
                If JK_Bibliotekax_4.JK_Module_Optima.JK_CDN_Logowanie_OPT("KB", ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login, False, Nothing, False) Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#Z      Baza: " & ComboBox_Bazy_Wielofirmowosc.Text.Split(";")(0), False, "", False, False)

                    ' pobranie id okresu obrachunkowego
                    Dim MyDT_OOB As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("OOb_OObID", "CDN.OkresyObrach", "(OOb_Symbol = '" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Symbol okresu obrachunkowego", False).Trim.Replace("'", "''") & "')", "", False, 0)
                    If MyDT_OOB.Rows.Count > 0 Then
                        _Acc_OObId = MyDT_OOB.Rows(0).Item("OOb_OObID")
                    Else
                        _Acc_OObId = -1
                    End If

                    ' Runs once per company group. The import button is disabled afterwards, so a
                    ' new load is needed before importing again.
                    Dodaj_Raporty(Baza)
                    Button_Zapisz.Enabled = False
                End If
                JK_Bibliotekax_4.JK_Module_Optima.Wylogowanie(Nothing, False)
                Windows.Forms.Application.DoEvents()
            Else
                ' Groups with no matching combo item are reported and skipped, so their entries
                ' are not imported.
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CNie znalazłem bazy: " & ("CDN_" & Baza.Nazwa).ToString.ToUpper.Trim & "...", False, "", False, False)
            End If
        Next
        Me.Enabled = True
    End Sub
    ''' <summary>
    ''' Creates one bank report per grouped statement of a company, in the database opened by
    ''' Zapisz_PLIK, and fills it through Dodaj_Zapisy. Each statement gets its own session and Try,
    ''' so a failure is reported and the next statement still follows. It does nothing unless the
    ''' register combo holds the first MT940 text.
    ''' </summary>
    Public Sub Dodaj_Raporty(ByVal pom_Baza As JK_INGMT940_Baza)
        If ComboBox_Rejestr.Text = "ING (MT940)" Then
            If pom_Baza.Wyciagi.Length > 0 Then  ' rozpoczynam generowanie wyciagów na podstawie bazy
                ' In demo mode the count line gets the '#C' prefix and a note that only one
                ' statement is moved.
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, "#C", "") & "Liczba wyciągów do przeniesienia: " & pom_Baza.Wyciagi.Length & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " - wersja DEMO przenosi 1 wyciąg.", ""), False, "", False, False)
                Dim Licznik As Int32 = 0
                Dim Liczba_Wszystkich As Int32 = pom_Baza.Wyciagi.Length
                For Each Wyciag In pom_Baza.Wyciagi
                    Licznik = Licznik + 1
                    Try
                        ' Statement dates are YYMMDD strings from the closing balance, shown with
                        ' a '20' century, so '230131' prints as 2023-01-31. The account is shown
                        ' from its 4th character on.
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & Licznik & " z " & Liczba_Wszystkich & " ) Generuję raport dla wyciągu (" & Mid(Wyciag.Numer_Rachunku, 4) & ") nr: " & Wyciag.Numer_Wyciągu & " z dnia: 20" & Mid(Wyciag.Data_Wyciagu, 1, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 3, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 5, 2), False, "", False, False)
                        TSL_Status.Text = "(" & Licznik & " z " & Liczba_Wszystkich & " ) Generuję raport dla wyciągu nr: " & Wyciag.Numer_Wyciągu & " z dnia: 20" & Mid(Wyciag.Data_Wyciagu, 1, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 3, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 5, 2)
                        My.Application.DoEvents()
                        JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login.CreateSession
                        ' The report's bank account is looked up by its number with '-' and ' '
                        ' removed on the database side. It is compared with the parsed account
                        ' number from its 4th character, trimmed; for example, 'XX/11112222' is
                        ' compared as '11112222'.
                        Dim __Rachunek As Object = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Rachunki").Item("replace(replace(BRa_RachunekNr,'-',''),' ','') = '" & Mid(Wyciag.Numer_Rachunku, 4).Trim.Replace("'", "''") & "'")
                        Dim NraportKB As OP_KASBOLib.RaportKBClass = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.RaportyKB").AddNew
                        NraportKB.Rachunek = __Rachunek
                        ' The opening and closing dates are both the statement date, built as
                        ' '20YY-MM-DD' and converted by CDate.
                        NraportKB.DataOtw = CDate("20" & Mid(Wyciag.Data_Wyciagu, 1, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 3, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 5, 2))
                        NraportKB.NumerObcy = Wyciag.Numer_Wyciągu
                        NraportKB.DataZam = CDate("20" & Mid(Wyciag.Data_Wyciagu, 1, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 3, 2) & "-" & Mid(Wyciag.Data_Wyciagu, 5, 2))
                        NraportKB.Zamkniety = 0
                        ' The report is saved before any entries are added and saved again after
                        ' Dodaj_Zapisy, so a report whose entries fail is still kept.
                        JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.Save()
                        ' Always true for groups built by Zapisz_PLIK, since each group statement
                        ' gets an element when it is created.
                        If Wyciag.Elementy.Length > 0 Then
                            Dodaj_Zapisy(Wyciag, NraportKB)
                            JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.Save()
                        End If
                        Module_JK_Funkcje.oo()
                    Catch ex As Exception
                        ' When an inner exception exists, its message is added on a separate line.
                        If Not IsNothing(ex.InnerException) Then
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                        Else
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbCrLf & ex.Message, False, "", False, False)
                        End If
                    End Try
                    ' In demo mode the loop stops after the first statement, whether that
                    ' statement succeeded or failed.
                    If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then Exit For
                Next
                If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi 1 wyciąg.", False, "", False, False)
                My.Application.DoEvents()
            End If
        ElseIf ComboBox_Rejestr.Text = "ING (wyciąg z kart)" Then
            ' do wykonania import z wyciagów dla kart (!!! zapisy się powtarzają przy sprawdzaniu stanów i mogą się pojawić w jakimś tam okresie rozbierzności pomiędzy wystawieniem faktury z karty a pobraniem środków z konta (potrzebony pomysł na usuwanie dublujących wpisów?))
        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Adds one entry to the report per grouped element. It sets the document type from the
    ''' debit/credit mark, a subject found by bank account (contractor, then employee, then
    ''' contractor 1), the amount, and a counter account when an accounting period is known. All
    ''' entries share one Try, so the first failure is reported and the remaining elements of this
    ''' statement are left out.
    ''' </summary>
    Private Sub Dodaj_Zapisy(ByVal pom_Wyciag As JK_INGMT940_Wyciag, ByRef RaportKB As OP_KASBOLib.RaportKBClass)
        If ComboBox_Rejestr.Text = "ING (MT940)" Then
            If pom_Wyciag.Elementy.Length > 0 Then  ' rozpoczynam generowanie wyciagów na podstawie bazy
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Liczba zapisów do przeniesienia: " & pom_Wyciag.Elementy.Length, False, "", False, False)
                Dim Licznik As Int32 = 0
                Dim Liczba_Wszystkich As Int32 = pom_Wyciag.Elementy.Length
                ' Both document definitions are fetched once per statement and reused for every
                ' entry.
                Dim __DefinicjaDokumentuKP As Object = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KP'")        ' pola w raporcie zapis KB (wpłata '1', wypłata -1)
                Dim __DefinicjaDokumentuKW As Object = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KW'")
                Try
                    For Each Element As JK_ING_MT940_Transakcja_Element In pom_Wyciag.Elementy
                        Licznik = Licznik + 1
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & Licznik & " z " & Liczba_Wszystkich & " ) Generuję zapisy dla raportu " & RaportKB.Name & " numer wyciągu " & RaportKB.NumerObcy, False, "", False, False)
                        TSL_Status.Text = "(" & Licznik & " z " & Liczba_Wszystkich & " ) Generuję zapisy dla raportu " & RaportKB.Name & " numer wyciągu " & RaportKB.NumerObcy
                        My.Application.DoEvents()
                        ' dodawanie wpisów
                        Dim pomzapis As OP_KASBOLib.ZapisKB = RaportKB.ZapisyKB.AddNew
                        pomzapis.Rachunek = RaportKB.Rachunek ' kolejny wpis 
                        ' 'C' selects the KP definition; 'D' and any other mark select KW.
                        pomzapis.DefinicjaDokumentu = IIf(Element.Kierunek = "C", __DefinicjaDokumentuKP, __DefinicjaDokumentuKW)
                        ' Every entry takes the report's opening date, not the element's own value
                        ' date or booking date.
                        pomzapis.DataDok = RaportKB.DataOtw

                        ' The payer key joins account section B, section C and the trimmed bank
                        ' reference; with B '11112222', C '6' and reference 'ABCXYZ1', it is
                        ' '111122226ABCXYZ1'.
                        Dim Klucz_Rachunku As String = Numer_rachunku_sekcja_B & Numer_rachunku_sekcja_C & Element.Referencje_banku.Trim
                        ' SPL_RachunekNr0 is compared from its 3rd character, so its first two
                        ' characters are left out of the match. Quotes in the key are doubled for
                        ' the N'...' literal.
                        Dim MyDT_Platnik As DataTable = Tabela_Select("SPL_PodmiotID, SPL_RachunekNr0", "CDN.SchematPlatnosci", "  (substring(SPL_RachunekNr0,3,51) = N'" & Klucz_Rachunku.Replace("'", "''") & "')", "", False, 0)
                        ' The query has already run above. When the key is blank, neither a
                        ' subject nor a description is set on the entry.
                        If Klucz_Rachunku.Trim <> "" Then
                            Try
                                ' The payer id is tried first as a contractor. If MyDT_Platnik has
                                ' no row, Rows(0) raises, and the Catch below retries the id as an
                                ' employee.
                                pomzapis.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = " & MyDT_Platnik.Rows(0).Item("SPL_PodmiotID"))
                                pomzapis.RachunekNr = MyDT_Platnik.Rows(0).Item("SPL_RachunekNr0")
                                pomzapis.Opis = Element.Dodatkowy_opis.Trim
                            Catch ex As Exception
                                Try
                                    ' The same SPL_PodmiotID is now tried as an employment record
                                    ' id (PRE_PreId) to reach the employee. If MyDT_Platnik is
                                    ' empty, this Rows(0) raises again and control goes straight
                                    ' to the fallback below.
                                    Dim MyDT_Pracownik As DataTable = Tabela_Select("PRE_PraId", "CDN.PracEtaty", "(PRE_PreId = " & MyDT_Platnik.Rows(0).Item("SPL_PodmiotID") & ")", "", False, 0)
                                    Dim __Pracownik As CDNPrac.Pracownik = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Pracownicy").Item("Pra_PraId = " & MyDT_Pracownik.Rows(0).Item("PRE_PraId"))
                                    ' The employee's history record selected by the Pre_dataDo
                                    ' filter becomes the entry's subject.
                                    Dim __Historia As Object = __Pracownik.Historia("Pre_dataDo = '2999-12-31'")
                                    pomzapis.PodTypZrodla = 3 ' Pracownik
                                    pomzapis.Podmiot = __Historia
                                    pomzapis.Opis = Element.Dodatkowy_opis.Trim
                                Catch exx As Exception
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & Klucz_Rachunku & " zostanie użyty kontrahent !NIEOKREŚLONY!", False, "", False, False)
                                    ' As a fallback the contractor with Knt_kntID 1 is used, and
                                    ' the status line shows the payer key that was not found.
                                    pomzapis.Podmiot = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")
                                    ' The description then comes from the two Opis_Tranzakcji
                                    ' lines joined by CR LF. When the element has no
                                    ' Opis_Tranzakcji, as in the '^' format, Dodatkowy_opis is
                                    ' used instead.
                                    If Not IsNothing(Element.Opis_Tranzakcji) AndAlso Element.Opis_Tranzakcji.Length > 0 Then
                                        pomzapis.Opis = Element.Opis_Tranzakcji(0).Trim
                                        If Element.Opis_Tranzakcji.Length > 1 Then
                                            pomzapis.Opis = pomzapis.Opis & vbCrLf & Element.Opis_Tranzakcji(1).Trim
                                        End If
                                    Else
                                        pomzapis.Opis = Element.Dodatkowy_opis.Trim
                                    End If

                                End Try
                            End Try
                            Module_JK_Funkcje.oo()
                        End If


                        ' Direction is 1 for 'C' and -1 otherwise, matching the KP/KW choice
                        ' above.
                        pomzapis.Kierunek = IIf(Element.Kierunek = "C", 1, -1)
                        ' Dots become commas before CDbl, which parses with the current culture;
                        ' under a culture with a comma decimal mark, both '123,45' and '123.45'
                        ' become 123.45.
                        pomzapis.KwotaKierunkowa = CDbl(Element.Kwota.Replace(".", ","))

                        ' przeniesienie Konta przeciwstawnego
                        If _Acc_OObId > -1 Then ' przepisuję tylko okresy obrachunkowe, które znajdzie automatyka
                            ' A counter account is looked up only when a payer row exists. The
                            ' period id must be valid too; otherwise every entry reports the
                            ' missing period instead.
                            If MyDT_Platnik.Rows.Count > 0 Then
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis_Debug("#S     cała referencja banku: " & Element.Referencje_banku.Trim, False, "", False)
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis_Debug("#S     referencja banku (7 znak): " & Mid(Element.Referencje_banku.Trim, 7, 1), False, "", False)
                                ' The 7th character of the trimmed bank reference picks the
                                ' account prefix. With Referencja_Dla_Konta '1', the reference
                                ' 'ABCXYZ1' gives '202-1' and 'ABCXYZ2' gives '202-2'.
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis_Debug("#S     konto do odszukania: 202-" & IIf(Mid(Element.Referencje_banku.Trim, 7, 1) = Referencja_Dla_Konta, 1, 2), False, "", False)
                                ' The account must start with that 5-character prefix, have
                                ' Acc_SlownikTyp 1 and Acc_SlownikId equal to the payer id, and
                                ' belong to the current period. The first matching number is used.
                                Dim MyDT As DataTable = Tabela_Select("Acc_Numer", "CDN.Konta", "(substring( Acc_Numer ,1 ,5) = '202-" & IIf(Mid(Element.Referencje_banku.Trim, 7, 1) = Referencja_Dla_Konta, 1, 2) & "' ) and (Acc_SlownikTyp = 1) AND (Acc_SlownikId = " & MyDT_Platnik.Rows(0).Item("SPL_PodmiotID") & ") AND (Acc_OObId = " & _Acc_OObId & ")", "", False, 0)
                                If MyDT.Rows.Count > 0 Then
                                    pomzapis.KontoPrzeciwstawne = MyDT.Rows(0).Item("Acc_Numer").ToString.Trim
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#NUstawiono konto przeciwstawne: " & pomzapis.KontoPrzeciwstawne, False, "", False, False)
                                Else
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PNie ustawiono konta przeciwstawnego: '202-" & IIf(Mid(Element.Referencje_banku.Trim, 7, 1) = Referencja_Dla_Konta, 1, 2), False, "", False, False)
                                End If
                            End If
                        Else
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PNie odnaleziono okresu obrachunkowego o ID: " & _Acc_OObId, False, "", False, False)
                        End If
                    Next
                Catch ex As Exception
                    ' The error goes to the status window. The caller still calls Save on the
                    ' session afterwards, so entries created before the failure are saved with the
                    ' report.
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message, False, "", False, False)
                    End If
                End Try
                My.Application.DoEvents()
            End If
        ElseIf ComboBox_Rejestr.Text = "ING (wyciąg z kart)" Then
            ' do wykonania import z wyciagów dla kart (!!! zapisy się powtarzają przy sprawdzaniu stanów i mogą się pojawić w jakimś tam okresie rozbierzności pomiędzy wystawieniem faktury z karty a pobraniem środków z konta (potrzebony pomysł na usuwanie dublujących wpisów?))
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Opens Connection_Baza on the database named in the second ';' field of the selected item,
    ''' using the shared server settings, and prepares Tabela_WykonajPolecenie_Baza_Command for it.
    ''' It acts only when the license number is above 1 and an item is selected, so the -1 reset in
    ''' Zapisz_PLIK does nothing here.
    ''' </summary>
    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        If JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            Try
                If ComboBox_Bazy_Wielofirmowosc.SelectedIndex > -1 Then
                    Dim pom_Pozycja As String() = ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    ' For example, the item 'XYZ TRADE;DB1' with integrated security gives 'Data
                    ' Source=<server>;Initial Catalog=DB1;Integrated Security=True'; otherwise a
                    ' user id and password are used. An item without ';' raises
                    ' IndexOutOfRangeException here, which the outer Catch reports.
                    Dim constr As String = "Data Source=" & _Serwer & ";Initial Catalog=" & pom_Pozycja(1) & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    Try
                        ' The old connection is closed first, and any error from that, such as the
                        ' connection never having been created, is ignored.
                        Connection_Baza.Close()
                    Catch ex As Exception
                    End Try
                    Connection_Baza = New SqlClient.SqlConnection(constr)
                    Connection_Baza.Open()
                    Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
                    ' Commands on the new connection time out after 15 seconds.
                    Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
                    Tabeal_STAT()
                    Module_JK_Funkcje.oo()
                End If
            Catch ex As Exception
                If Not IsNothing(ex.InnerException) Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd otwarcia bazy! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                Else
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd otwarcia bazy! " & vbCrLf & ex.Message, False, "", False, False)
                End If
            End Try
        End If
    End Sub

#Region "Strutury"


    ' 04 04 2016 modyfikacja
    Public Structure JK_INGMT940_Bazy
        ''' <summary>
        ''' Growable array of company groups, Nothing until DodajBaze first runs. Because the holder
        ''' is a structure, its methods must be called on a variable, field or array element, not on
        ''' a copy, or the grown array is lost.
        ''' </summary>
        Public Bazy() As JK_INGMT940_Baza
        ''' <summary>
        ''' Appends a group by growing the array by one with ReDim Preserve and returns the new
        ''' index: on an empty holder the first group gets 0, the next one 1. If that fails, it
        ''' shows a message and returns -1.
        ''' </summary>
        Public Function DodajBaze(ByVal Baza As JK_INGMT940_Baza) As Int32
            Dim pId As Int32 = -1
            Try
                If IsNothing(Bazy) Then
                    ReDim Preserve Bazy(0)
                Else
                    ReDim Preserve Bazy(Bazy.Length)
                End If
                Bazy(Bazy.Length - 1) = Baza
                pId = Bazy.Length - 1
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania bazy: " & ex.Message)
            End Try
            Return pId
        End Function
        ''' <summary>
        ''' Linear search for the first group whose Nazwa equals the code; Exit Try leaves the loop
        ''' and the Try at once. Returns -1 when there is no match or no array. Nazwa is Object, so
        ''' '=' compares late-bound.
        ''' </summary>
        Public Function SzukajBaze(ByVal Nazwa As String) As Int32
            Dim pId As Int32 = -1
            Try
                If Not IsNothing(Bazy) Then
                    For i As Int32 = 0 To Bazy.Length - 1
                        If Bazy(i).Nazwa = Nazwa Then
                            pId = i
                            Exit Try
                        End If
                    Next
                Else
                    pId = -1
                    Exit Try
                End If
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd oszukania bazy: " & ex.Message)
            End Try
            Return pId
        End Function
        ''' <summary>
        ''' Number of groups, or 0 while the array is Nothing.
        ''' </summary>
        Public Function Lenght() As Int32
            If IsNothing(Bazy) Then
                Return 0
            Else
                Return Bazy.Length
            End If
        End Function
    End Structure
    Public Structure JK_INGMT940_Baza
        ''' <summary>
        ''' Company code, characters 4 to 6 of a bank reference, stored as Object and compared with
        ''' combo items through ToString.
        ''' </summary>
        Public Nazwa As Object

        Public Wyciagi() As JK_INGMT940_Wyciag
        ''' <summary>
        ''' Same growth rule as DodajBaze: returns the index of the added statement, or -1 after a
        ''' failure message.
        ''' </summary>
        Public Function DodajWyciag(ByVal Wyciag As JK_INGMT940_Wyciag) As Int32
            Dim pId As Int32 = -1
            Try
                If IsNothing(Wyciagi) Then
                    ReDim Preserve Wyciagi(0)
                Else
                    ReDim Preserve Wyciagi(Wyciagi.Length)
                End If
                Wyciagi(Wyciagi.Length - 1) = Wyciag
                pId = Wyciagi.Length - 1
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania wyciągu: " & ex.Message)
            End Try
            Return pId
        End Function
        ''' <summary>
        ''' A statement matches only when number, account and date all agree.
        ''' </summary>
        Public Function SzukajWyciag(ByVal Numer_Wyciągu As String, ByVal Numer_Rachunku As String, ByVal Data_Wyciagu As String) As Int32
            Dim pId As Int32 = -1
            Try
                If Not IsNothing(Wyciagi) Then
                    For i As Int32 = 0 To Wyciagi.Length - 1
                        If Wyciagi(i).Numer_Wyciągu = Numer_Wyciągu And Wyciagi(i).Numer_Rachunku = Numer_Rachunku And Wyciagi(i).Data_Wyciagu = Data_Wyciagu Then
                            pId = i
                            Exit Try
                        End If
                    Next
                Else
                    pId = -1
                    Exit Try
                End If
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd oszukania wyciagu: " & ex.Message)
            End Try
            Return pId
        End Function
        ''' <summary>
        ''' Unlike JK_INGMT940_Bazy.Lenght, this has no Nothing check, so it raises
        ''' NullReferenceException for a group that has no statements yet.
        ''' </summary>
        Public Function Lenght() As Int32
            Return Wyciagi.Length
        End Function
    End Structure
    ''' <summary>
    ''' A statement grouped for one company: elements from all its transactions, keyed by
    ''' Numer_Wyciągu, Numer_Rachunku and Data_Wyciagu.
    ''' </summary>
    Public Structure JK_INGMT940_Wyciag
        Public Data_Wyciagu As String
        Public Numer_Rachunku As String
        Public Numer_Wyciągu As String
        Public Elementy() As JK_ING_MT940_Transakcja_Element
        ''' <summary>
        ''' Appends a copy of one element by growing the array by one; on an empty array the first
        ''' element lands at index 0.
        ''' </summary>
        Public Sub DodajElement(ByVal Element As JK_ING_MT940_Transakcja_Element)
            Try
                If IsNothing(Elementy) Then
                    ReDim Preserve Elementy(0)
                Else
                    ReDim Preserve Elementy(Elementy.Length)
                End If
                Elementy(Elementy.Length - 1) = Element
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania elementu: " & ex.Message)
            End Try
        End Sub
        Public Function Lenght() As Int32
            Return Elementy.Length
        End Function

    End Structure


    ' trasakcje MT940
    Public Structure JK_ING_MT940_Wyciagi
        ''' <summary>
        ''' Parsed statements in the order they were read, appended by DodajWyciag; Nothing before
        ''' the first one.
        ''' </summary>
        Public Wyciagi() As JK_ING_MT940_Wyciag

        Public Sub DodajWyciag(ByVal Wyciag As JK_ING_MT940_Wyciag)
            Try
                If IsNothing(Wyciagi) Then
                    ReDim Preserve Wyciagi(0)
                Else
                    ReDim Preserve Wyciagi(Wyciagi.Length)
                End If
                Wyciagi(Wyciagi.Length - 1) = Wyciag
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania wysiągu: " & ex.Message)
            End Try
        End Sub
        Public Function Lenght() As Int32
            Return Wyciagi.Length
        End Function
    End Structure
    Public Structure JK_ING_MT940_Wyciag
        ''' <summary>
        ''' YYMMDD date taken from the ':62F:' closing balance, used as the statement date for
        ''' grouping and for report dates.
        ''' </summary>
        Public Data_Wyciagu As String
        ''' <summary>
        ''' Account text taken after ':25:'; Dodaj_Raporty matches it from its 4th character.
        ''' </summary>
        Public Numer_Rachunku As String
        Public Numer_Wyciągu As String
        ''' <summary>
        ''' Raw text of the opening balance field or, for a statement without entries, all the text
        ''' up to ':62F:'.
        ''' </summary>
        Public Saldo_Otwarcia As String
        Public Transakcje() As JK_ING_MT940_Transakcja
        ''' <summary>
        ''' Everything after the first 10 characters of the ':62F:' body, up to the end of the
        ''' statement text.
        ''' </summary>
        Public Saldo_Koncowe As String
        Public Saldo_Dostepne As String
        ''' <summary>
        ''' Adds a copied transaction. Both parsers call it once per statement, after all elements
        ''' are in.
        ''' </summary>
        Public Sub DodajTransakcje(ByVal Element As JK_ING_MT940_Transakcja)
            Try
                If IsNothing(Transakcje) Then
                    ReDim Preserve Transakcje(0)
                Else
                    ReDim Preserve Transakcje(Transakcje.Length)
                End If
                Transakcje(Transakcje.Length - 1) = Element
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania Tranzakcji: " & ex.Message)
            End Try
        End Sub
        Public Function Lenght() As Int32
            Return Transakcje.Length
        End Function
    End Structure
    Public Structure JK_ING_MT940_Transakcja
        Public Elementy() As JK_ING_MT940_Transakcja_Element
        ''' <summary>
        ''' The element is passed ByRef but only copied into the array, so the caller's variable is
        ''' left unchanged.
        ''' </summary>
        Public Sub DodajTransakcjaElementy(ByRef Transakcja_Element As JK_ING_MT940_Transakcja_Element)
            Try
                If IsNothing(Elementy) Then
                    ReDim Preserve Elementy(0)
                Else
                    ReDim Preserve Elementy(Elementy.Length)
                End If
                Elementy(Elementy.Length - 1) = Transakcja_Element
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania elementu: " & ex.Message)
            End Try
        End Sub
    End Structure
    ''' <summary>
    ''' One ':61:' entry with its ':86:' details, kept as text taken from the file: dates as YYMMDD
    ''' and MMDD, the mark, and the amount exactly as written.
    ''' </summary>
    Public Structure JK_ING_MT940_Transakcja_Element
        Public Data_Waluty As String
        Public Data_Ksiegowania As String
        Public Kierunek As String
        Public Litera_Kodu_Waluty As String
        Public Kwota As String
        Public Kod_Tranzakcji As String
        Public Referencje_klienta As String
        Public Referencje_banku As String
        Public Dodatkowy_opis As String
        Public Rachunek_Klienta As String
        Public Opis_Tranzakcji() As String
    End Structure
    ' trasakcje z KART
    Public Structure JK_ING_Wyciagi_Karty
        ''' <summary>
        ''' The card statement structures mirror the MT940 ones, with their own element type that
        ''' has no Rachunek_Klienta; the card register option returns before anything fills them.
        ''' </summary>
        Public Wyciagi() As JK_ING_Wyciag_Karty
        Public Sub DodajWyciag(ByVal Wyciag As JK_ING_Wyciag_Karty)
            Try
                If IsNothing(Wyciagi) Then
                    ReDim Preserve Wyciagi(0)
                Else
                    ReDim Preserve Wyciagi(Wyciagi.Length)
                End If
                Wyciagi(Wyciagi.Length - 1) = Wyciag
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania wysiągu: " & ex.Message)
            End Try
        End Sub
        Public Function Lenght() As Int32
            Return Wyciagi.Length
        End Function
    End Structure
    Public Structure JK_ING_Wyciag_Karty
        Public Data_Wyciagu As String
        Public Numer_Rachunku As String
        Public Numer_Wyciągu As String
        Public Saldo_Otwarcia As String
        Public Transakcje() As JK_ING_Wyciagi_Karty_Transakcja
        Public Saldo_Koncowe As String
        Public Saldo_Dostepne As String
        Public Sub DodajTransakcje(ByVal Transakcja As JK_ING_Wyciagi_Karty_Transakcja)
            Try
                If IsNothing(Transakcje) Then
                    ReDim Preserve Transakcje(0)
                Else
                    ReDim Preserve Transakcje(Transakcje.Length)
                End If
                Transakcje(Transakcje.Length - 1) = Transakcja
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania Tranzakcji: " & ex.Message)
            End Try
        End Sub
        Public Function Lenght() As Int32
            Return Transakcje.Length
        End Function
    End Structure
    Public Structure JK_ING_Wyciagi_Karty_Transakcja
        Public Elementy() As JK_ING_Wyciagi_Karty_Transakcja_Element
        ''' <summary>
        ''' As in the MT940 transaction, the ByRef element is only copied into the grown array.
        ''' </summary>
        Public Sub DodajTransakcjaElementy(ByRef Transakcja_Element As JK_ING_Wyciagi_Karty_Transakcja_Element)
            Try
                If IsNothing(Elementy) Then
                    ReDim Preserve Elementy(0)
                Else
                    ReDim Preserve Elementy(Elementy.Length)
                End If
                Elementy(Elementy.Length - 1) = Transakcja_Element
            Catch ex As Exception
                JK_Komunikat(, , , "Błąd dodawania elementu: " & ex.Message)
            End Try
        End Sub
    End Structure
    Public Structure JK_ING_Wyciagi_Karty_Transakcja_Element
        Public Data_Waluty As String
        Public Data_Ksiegowania As String
        Public Kierunek As String
        Public Litera_Kodu_Waluty As String
        Public Kwota As String
        Public Kod_Tranzakcji As String
        Public Referencje_klienta As String
        Public Referencje_banku As String
        Public Dodatkowy_opis As String
        Public Opis_Tranzakcji() As String
    End Structure
#End Region

End Class
