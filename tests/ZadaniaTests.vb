''' <summary>One test per job of the program, through Form1 as the program joins it.</summary>
Public Class ZadaniaTests
    <Fact>
    Public Sub Start_laczy_z_baza_i_wypelnia_liste_firm()
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            ' After startup, Form1 is expected to hold True in Tag.
                            Assert.Equal(True, f.Tag)
                            ' Company entries take the form "number name;database".
                            Assert.Contains("001 Firma demo;CDN_001", f.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
                            ' ComboBox_Rejestr is looked up by name among Form1's top-level
                            ' controls.
                            Assert.Equal("ING (MT940)", f.Controls("ComboBox_Rejestr").Text)
                            ' Startup leaves this registry value set; False is passed as the
                            ' second argument.
                            Assert.Equal("10500161", JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Numer rachunku sekcja B (8 cyfr)", False))
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Otworz_plik_wczytuje_wyciag()
        Dim folder = NowyFolder()
        Dim plik = Zapisz(folder, "POLZEN.001", Wyciag(Rachunek, "00001", "200131", {"C", "1234,56", "00001ABC//123001100000042"}))
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            Otworz(f, plik)
                            Assert.True(f.Button_Zapisz.Enabled)
                            ' The import button's caption names the loaded file.
                            Assert.StartsWith("Rozpocznij import (", f.Button_Zapisz.Text)
                            Assert.EndsWith("POLZEN.001)", f.Button_Zapisz.Text)
                            Assert.Equal(1, f.__ING_Wyciagi.Wyciagi.Length)
                            ' Opening a file stores its folder, with a trailing "/", as the last
                            ' used path.
                            Assert.Equal(folder & "/", JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Ostatnio użyta ścieżka", False))
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Otworz_folder_wczytuje_wszystkie_pliki_POLZEN()
        Dim folder = NowyFolder()
        Zapisz(folder, "POLZEN.001", Wyciag(Rachunek, "00001", "200131", {"C", "1,00", "00001ABC//123001100000042"}))
        Zapisz(folder, "POLZEN.002", Wyciag(Rachunek, "00002", "200201", {"C", "2,00", "00001ABC//123001100000042"}))
        Zapisz(folder, "inny.txt", Wyciag(Rachunek, "00003", "200202", {"C", "3,00", "00001ABC//123001100000042"}))
        ' The folder dialog starts at this path, so accepting it unchanged selects the folder.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka", folder, False)
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            ' Checking CheckBox1 makes Wczytaj open a folder instead of a single
                            ' file.
                            DirectCast(f.Controls("CheckBox1"), CheckBox).Checked = True
                            Odpowiedz(Sub(d) DirectCast(d.AcceptButton, Button).PerformClick())
                            f.Button_Wczytaj.PerformClick()
                            Assert.True(f.Button_Zapisz.Enabled)
                            ' Only the POLZEN files are read and inny.txt is skipped; sorting
                            ' keeps the check independent of file order.
                            Assert.Equal({"00001", "00002"}, f.__ING_Wyciagi.Wyciagi.Select(Function(w) w.Numer_Wyciągu).OrderBy(Function(n) n))
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Import_tworzy_raport_z_zapisami()
        CzystaFirma()
        ' Contractor 10 owns the payer account ending in Ref1's bank part and has account 202-1-10
        ' in period 7.
        Sql(Firma, "insert into CDN.Kontrahenci values (10, 'K10'); insert into CDN.SchematPlatnosci (SPL_PodmiotID, SPL_RachunekNr0) values (10, '12105001616123001100000042'); " &
                   "insert into CDN.Konta (Acc_Numer, Acc_SlownikTyp, Acc_SlownikId, Acc_OObId) values ('202-1-10', 1, 10, 7)")
        ' A credit and a debit; the debit amount "10,5" must be stored as 10.50.
        Importuj(Wyciag(Rachunek, "00001", "200131", {"C", "1234,56", "00001ABC//123001100000042"}, {"D", "10,5", "00001ABC//123001100000042"}))
        Dim raporty = Sql(Firma, "select Rachunek, NumerObcy, DataOtw, Name from CDN.RaportyKB")
        Assert.Equal(1, raporty.Rows.Count)
        Assert.Equal("5", raporty.Rows(0)("Rachunek").ToString)
        Assert.Equal("00001", raporty.Rows(0)("NumerObcy"))
        Dim zapisy = Sql(Firma, "select DefinicjaDokumentu, Podmiot, Kierunek, KwotaKierunkowa, Opis, KontoPrzeciwstawne, RachunekNr from CDN.ZapisyKB order by BZp_BZpID")
        Assert.Equal(2, zapisy.Rows.Count)
        ' For the credit, expected values are definition 1, direction 1, the amount written with a
        ' dot, the ~20 text, the 202 account and the ~38 payer account. Trim strips any padding.
        Assert.Equal({"1", "10", "1", "1234.56", "Faktura 1234,56", "202-1-10", "12105001616123001100000042"}, zapisy.Rows(0).ItemArray.Select(Function(o) o.ToString.Trim).ToArray())
        ' For the debit, expected values are definition 2 and direction -1.
        Assert.Equal({"2", "10", "-1", "10.50"}, zapisy.Rows(1).ItemArray.Take(4).Select(Function(o) o.ToString).ToArray())
        Dim statusy = StatusyBazy()
        ' The statuses must include the company header and the end marker.
        Assert.Contains("#Z      Baza: 001 Firma demo", statusy)
        Assert.Contains("#ZKoniec importu.", statusy)
    End Sub

    <Fact>
    Public Sub Zmiana_firmy_otwiera_jej_baze_tylko_w_pelnej_licencji()
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            ' The added item points at the configuration database, so any switch
                            ' shows in Connection_Baza.Database.
                            Dim i = f.ComboBox_Bazy_Wielofirmowosc.Items.Add("999 Inna;" & Konfiguracja)
                            f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = i
                            ' With licence number 1, the selection leaves the connection on
                            ' CDN_001.
                            Assert.Equal(Firma, JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Database)
                            JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr = 2
                            Try
                                ' Resetting to -1 first makes the next assignment a real change,
                                ' so the selection handler runs again.
                                f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = -1
                                f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = i
                                Assert.Equal(Konfiguracja, JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Database)
                                ' Both the connection and the shared command move to the new
                                ' database.
                                Assert.Equal(Konfiguracja, JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection.Database)
                            Finally
                                ' Restored so that later tests see licence number 1.
                                JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr = 1
                            End Try
                        End Using
                    End Sub)
    End Sub

    <Fact>
    Public Sub Opcje_zapisuja_parametr_ktory_Form1_odczytuje()
        NaWatkuOkna(Sub()
                        Try
                            Using f = NowyForm1()
                                Odpowiedz(Sub(d)
                                              Dim opcje = DirectCast(d, JK_Bibliotekax_4.Form_Opcje)
                                              ' Siatka lists each parameter's name in column 0 and
                                              ' its value in column 1; this parameter's default is
                                              ' "1".
                                              Dim wiersz = opcje.Siatka.Rows.Cast(Of DataGridViewRow).First(Function(w) CStr(w.Cells(0).Value) = "Fragment konta zależny od cyfry")
                                              Assert.Equal("1", wiersz.Cells(1).Value)
                                              Assert.Contains(opcje.Siatka.Rows.Cast(Of DataGridViewRow), Function(w) CStr(w.Cells(0).Value) = "Serwer SQL")
                                              wiersz.Cells(1).Value = "2"
                                              ' Saving writes the value, and the second Form1
                                              ' reads it into Referencja_Dla_Konta at startup.
                                              opcje.Button_Zapisz.PerformClick()
                                          End Sub)
                                f._Form_Opcje.PerformClick()
                            End Using
                            Using f = NowyForm1()
                                Assert.Equal("2", f.Referencja_Dla_Konta)
                            End Using
                        Finally
                            ' Restores the registry value even when an assertion fails.
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Fragment konta zależny od cyfry", "1", False)
                        End Try
                    End Sub)
    End Sub
End Class
