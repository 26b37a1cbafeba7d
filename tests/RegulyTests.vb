''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RegulyTests
    ''' <summary>
    ''' A client reference, then "//", then a bank reference. The bank part is the tail of the payer
    ''' account '12105001616123001100000042' that other tests insert into CDN.SchematPlatnosci.
    ''' </summary>
    Private Const Ref1 As String = "00001ABC//123001100000042"

    <Fact>
    Public Sub Parser_rozbiera_dwa_wyciagi_kierunki_referencje_i_podpola()
        Dim plik = Zapisz(NowyFolder(), "POLZEN.001", Wyciag(Rachunek, "00001", "200131", {"C", "1234,56", Ref1}) &
                                                      Wyciag(Rachunek, "00002", "200201", {"D", "7,00", "123002200000001"}))
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            Otworz(f, plik)
                            Dim w = f.__ING_Wyciagi.Wyciagi
                            Assert.Equal(2, w.Length)
                            ' The account keeps the "/PL" prefix it has in :25:.
                            Assert.Equal({"/PL" & Rachunek, "00001", "200131"}, {w(0).Numer_Rachunku, w(0).Numer_Wyciągu, w(0).Data_Wyciagu})
                            Assert.StartsWith("2184,56", w(0).Saldo_Koncowe)
                            ' The opening field "C200131PLN1000,00" is kept whole. The direction,
                            ' six-digit date and currency take ten characters, so the amount
                            ' starts at character 11.
                            Assert.Equal("1000,00", Mid(w(0).Saldo_Otwarcia, 11))
                            Dim c = w(0).Transakcje(0).Elementy(0)
                            ' The booking date is the MMDD part of :61:, here "0131". The bank
                            ' reference is compared after Trim because it may carry padding.
                            Assert.Equal({"200131", "0131", "C", "1234,56", "S051", "00001ABC", "123001100000042"},
                                         {c.Data_Waluty, c.Data_Ksiegowania, c.Kierunek, c.Kwota, c.Kod_Tranzakcji, c.Referencje_klienta, c.Referencje_banku.Trim})
                            Assert.Equal("Faktura 1234,56", c.Dodatkowy_opis)
                            ' ~32 forms the first item, while ~33 and ~62 are joined with no
                            ' separator.
                            Assert.Equal({"Jan Kowalski", "ul. Polna 1Warszawa"}, c.Opis_Tranzakcji)
                            Assert.Equal("12105001616123001100000042", c.Rachunek_Klienta)
                            Dim d = w(1).Transakcje(0).Elementy(0)
                            Assert.Equal({"00002", "D", "7,00"}, {w(1).Numer_Wyciągu, d.Kierunek, d.Kwota})
                            Assert.Equal("123002200000001", d.Referencje_klienta.Trim)
                            ' Without "//", the whole reference fills both fields, and they are
                            ' equal even before trimming.
                            Assert.Equal(d.Referencje_klienta, d.Referencje_banku)
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Parser_pomija_wpis_z_bledem_a_wpis_bez_32_33_wczytuje()
        ' Only the 1,00 entry becomes invalid, since the 2,00 entry's line reads "2,00S051".
        Dim s = Wyciag(Rachunek, "00001", "200131", {"C", "2,00", Ref1}, {"C", "1,00", Ref1}).Replace("1,00S051", "1,00N051")
        ' IndexOf finds the first entry, so only the 2,00 entry loses ~32 through ~34, keeping ~38
        ' and ~62.
        Dim plik = Zapisz(NowyFolder(), "POLZEN.001", s.Remove(s.IndexOf("~32"), s.IndexOf("~38") - s.IndexOf("~32")))
        Dim bledy As Integer = 0
        Dim zamknij As Action(Of Form) = Nothing
        ' Each error dialog is counted and closed, and a new answer is armed. A fourth dialog
        ' would mean the parser keeps reopening the same faulty entry.
        zamknij = Sub(d)
                      bledy += 1
                      d.Close()
                      Odpowiedz(zamknij)
                      If bledy > 3 Then Throw New Exception("Parser wraca do tego samego wpisu")
                  End Sub
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            ' The first dialog is the file dialog, and error dialogs raised during
                            ' loading go to zamknij.
                            Odpowiedz(Sub(d)
                                          WybierzPlik(d, plik)
                                          Odpowiedz(zamknij)
                                      End Sub)
                            f.Button_Wczytaj.PerformClick()
                            Assert.Equal(1, bledy)
                            Assert.True(f.Button_Zapisz.Enabled)
                            ' The faulty entry is dropped and the valid one is kept. The missing
                            ' ~32 leaves an empty first item, and the second item holds only ~62.
                            Dim e = Assert.Single(f.__ING_Wyciagi.Wyciagi(0).Transakcje(0).Elementy)
                            Assert.Equal("2,00", e.Kwota)
                            Assert.Equal({"", "Warszawa"}, e.Opis_Tranzakcji)
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Anulowane_okno_pliku_nic_nie_wczytuje()
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            ' Cancelling leaves Wyciagi unset and the import button disabled.
                            Odpowiedz(Sub(d) d.CancelButton.PerformClick())
                            f.Button_Wczytaj.PerformClick()
                            Assert.False(f.Button_Zapisz.Enabled)
                            Assert.Null(f.__ING_Wyciagi.Wyciagi)
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Wpisy_grupowane_po_firmie_a_firma_spoza_listy_zglaszana()
        CzystaFirma()
        ' The second statement's account matches no company, and the 2,00 entry's bank reference
        ' differs from Ref1. Only the 1,00 entry is expected in CDN_001, with a status naming
        ' CDN_002 as missing.
        Importuj(Wyciag(Rachunek, "00001", "200131", {"C", "1,00", Ref1}, {"C", "2,00", "00001ABC//123002100000042"}),
                 Wyciag("99105000861234567890123456", "00001", "200131", {"C", "3,00", Ref1}))
        Assert.Equal({"1.00"}, Sql(Firma, "select KwotaKierunkowa from CDN.ZapisyKB").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        Assert.Contains("#CNie znalazłem bazy: CDN_002...", StatusyBazy())
    End Sub

    <Fact>
    Public Sub Platnik_pracownik_a_nieznaleziony_to_kontrahent_1()
        CzystaFirma()
        ' Payer 20 owns the account whose tail is Ref1's bank part, and rows for it are added to
        ' PracEtaty and Pracownicy.
        Sql(Firma, "insert into CDN.SchematPlatnosci (SPL_PodmiotID, SPL_RachunekNr0) values (20, '12105001616123001100000042'); " &
                   "insert into CDN.PracEtaty values (20, 3, '2999-12-31'); insert into CDN.Pracownicy values (3, 'P3')")
        Importuj(Wyciag(Rachunek, "00001", "200131", {"C", "1,00", Ref1}, {"C", "2,00", "00001ABC//123001999999999"}))
        Dim zapisy = Sql(Firma, "select Podmiot, PodTypZrodla, Opis from CDN.ZapisyKB order by BZp_BZpID").Rows
        ' The found payer gives Podmiot 20 with source type 3, and the description is the ~20
        ' text.
        Assert.Equal({"20", "3", "Faktura 1,00"}, zapisy(0).ItemArray.Select(Function(o) o.ToString))
        ' The unmatched reference falls back to contractor 1 with type 1, and its description is
        ' the name and address items joined by CRLF.
        Assert.Equal({"1", "1", "Jan Kowalski" & vbCrLf & "ul. Polna 1Warszawa"}, zapisy(1).ItemArray.Select(Function(o) o.ToString))
        Assert.Contains("#PBrak podmiotu z rachunkiem: 105001616123001999999999 zostanie użyty kontrahent !NIEOKREŚLONY!", StatusyBazy())
    End Sub

    <Fact>
    Public Sub Import_pustego_pliku_wyciagu_bez_transakcji_i_wpisu_bez_opisu()
        CzystaFirma()
        ' An empty file must import without failing.
        Importuj("")
        Dim s = Wyciag(Rachunek, "00002", "200201", {"C", "1,00", Ref1}, {"C", "2,00", Ref1})
        ' Statements 00001 and 00003 hold no entries. In 00002 the removal cuts ~32 through ~62
        ' from the first entry only, leaving its ~20 text.
        Importuj(Wyciag(Rachunek, "00001", "200131"), s.Remove(s.IndexOf("~32"), s.IndexOf("~63") - s.IndexOf("~32")), Wyciag(Rachunek, "00003", "200202"))
        ' The first report row comes from 00002, the only statement with entries.
        Assert.Equal("00002", Sql(Firma, "select NumerObcy from CDN.RaportyKB").Rows(0)(0))
        Assert.Equal({"1.00 Faktura 1,00", "2.00 Jan Kowalski" & vbCrLf & "ul. Polna 1Warszawa"},
                     Sql(Firma, "select KwotaKierunkowa, Opis from CDN.ZapisyKB order by BZp_BZpID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString))
    End Sub

    <Fact>
    Public Sub Konto_przeciwstawne_202_1_albo_202_2_wedlug_siodmego_znaku()
        CzystaFirma()
        ' Contractor 10 owns two payer accounts. Of three 202 accounts, one lies in period 8 and
        ' not in the company's period 7.
        Sql(Firma, "insert into CDN.Kontrahenci values (10, 'K10'); insert into CDN.SchematPlatnosci (SPL_PodmiotID, SPL_RachunekNr0) values (10, '12105001616123001100000042'), (10, '12105001616123001200000042'); " &
                   "insert into CDN.Konta (Acc_Numer, Acc_SlownikTyp, Acc_SlownikId, Acc_OObId) values ('202-1-10', 1, 10, 7), ('202-2-10', 1, 10, 7), ('202-2-99', 1, 10, 8)")
        Importuj(Wyciag(Rachunek, "00001", "200131", {"C", "1,00", Ref1}, {"C", "2,00", "00001ABC//123001200000042"}))
        ' The expected account follows the seventh character of the bank reference:
        ' '123001100000042' has 1 and gives 202-1-10, while '123001200000042' has 2 and gives
        ' 202-2-10.
        Assert.Equal({"202-1-10", "202-2-10"}, Sql(Firma, "select KontoPrzeciwstawne from CDN.ZapisyKB order by BZp_BZpID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    <Fact>
    Public Sub Demo_przenosi_jeden_wyciag_na_firme_licencja_wszystkie()
        CzystaFirma()
        Dim dwa = {Wyciag(Rachunek, "00001", "200131", {"C", "1,00", Ref1}), Wyciag(Rachunek, "00002", "200201", {"C", "2,00", Ref1})}
        Importuj(dwa)
        ' In demo mode only the first statement becomes a report.
        Assert.Equal(1, Sql(Firma, "select * from CDN.RaportyKB").Rows.Count)
        Assert.Contains("#CWersja DEMO przenosi 1 wyciąg.", StatusyBazy())
        CzystaFirma()
        ' The flag is shared state. The assembly disables parallel test runs, and Finally restores
        ' demo mode for later tests.
        JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = False
        Try
            Importuj(dwa)
        Finally
            JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True
        End Try
        Assert.Equal({"00001", "00002"}, Sql(Firma, "select NumerObcy from CDN.RaportyKB order by NumerObcy").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    <Fact>
    Public Sub Brak_rachunku_w_Optima_nie_tworzy_raportu()
        CzystaFirma()
        Importuj(Wyciag("99105000861234567890123456", "00001", "200131", {"C", "1,00", Ref1}))
        ' A statement whose account is not in CDN.Rachunki creates no report, only an error
        ' status.
        Assert.Equal(0, Sql(Firma, "select * from CDN.RaportyKB").Rows.Count)
        Assert.Contains(StatusyBazy(), Function(s) s.StartsWith("#CBłąd generowania raportu!"))
    End Sub
End Class
