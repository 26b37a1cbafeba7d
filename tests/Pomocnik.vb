<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test helpers: Form1 on a UI thread, answers to its dialogs, MT940 files and the company database.</summary>
Public Module Pomocnik
    ''' <summary>Runs the test body on its own STA thread, as the program runs Form1.</summary>
    Public Sub NaWatkuOkna(cialo As Action)
        ' Captures any exception from the body, because an exception on the worker thread would
        ' otherwise end that thread without failing the test.
        Dim blad As Exception = Nothing
        Dim w As New Thread(Sub()
                                Try
                                    cialo()
                                Catch ex As Exception
                                    blad = ex
                                End Try
                            End Sub)
        ' The apartment must be set before Start, because WinForms forms, dialogs and their
        ' message loops need an STA thread.
        w.SetApartmentState(ApartmentState.STA)
        w.Start()
        w.Join()
        ' Join has already waited for the body, so the rethrow happens on the test thread, and the
        ' original exception stays as InnerException with its stack trace.
        If blad IsNot Nothing Then Throw New Exception(blad.Message, blad)
    End Sub

    ''' <summary>When the next modal dialog opens, hands it to the answer.</summary>
    Public Sub Odpowiedz(odpowiedz As Action(Of Form))
        ' A WinForms timer ticks only while its creating thread pumps messages, so it fires inside
        ' the modal loop of the dialog that the next call opens. Callers therefore arm it before
        ' the click that blocks. It polls every 100 ms until a dialog appears.
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' Form1 is opened with Show and is not modal, so only a dialog
                               ' shown modally matches.
                               Dim okno As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                               If okno Is Nothing Then Return
                               ' Stopped before answering so each answer runs once; an answer that
                               ' expects a further dialog arms a new timer itself.
                               t.Stop()
                               odpowiedz(okno)
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Types the full path into the file dialog and presses Open.</summary>
    Public Sub WybierzPlik(okno As Form, sciezka As String)
        ' Takes the first ComboBox anywhere in the dialog's control tree with TabIndex 1; First
        ' throws if there is none.
        Dim nazwa As ComboBox = Kontrolki(okno).OfType(Of ComboBox).First(Function(c) c.TabIndex = 1)
        nazwa.Text = sciezka
        DirectCast(okno.AcceptButton, Button).PerformClick()
    End Sub

    Public Function Kontrolki(rodzic As Control) As IEnumerable(Of Control)
        ' Walks the tree depth first, with each control listed before its own descendants.
        Return rodzic.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Kontrolki(c)))
    End Function

    Public Function NowyForm1() As Form1
        Dim f As New Form1
        f.Show()
        ' DoEvents lets Load and pending messages run so the form is ready before the test reads
        ' it.
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>An MT940 statement as the ING file holds it; each entry is (direction, amount, bank reference).</summary>
    Public Function Wyciag(rachunek As String, numer As String, data As String, ParamArray wpisy As String()()) As String
        Dim s As String = ":20:MT940" & vbCrLf & ":25:/PL" & rachunek & vbCrLf & ":28C:" & numer & vbCrLf & ":60F:C" & data & "PLN1000,00" & vbCrLf
        For Each w In wpisy
            ' The :61: line repeats the date without its first two characters. For example, data
            ' "200131" with entry {"C", "1,00", ref} gives ":61:2001310131C1,00S051" followed by
            ' ref. The :86: block is fixed except ~20, which carries the amount.
            s &= ":61:" & data & Mid(data, 3) & w(0) & w(1) & "S051" & w(2) & vbCrLf & ":86:051" & vbCrLf &
                 ":86:051~00VE02" & vbCrLf & "~20Faktura " & w(1) & vbCrLf & "~21" & vbCrLf & "~22" & vbCrLf & "~23" & vbCrLf & "~24" & vbCrLf &
                 "~25" & vbCrLf & "~26" & vbCrLf & "~27" & vbCrLf & "~28" & vbCrLf & "~29" & vbCrLf & "~30" & vbCrLf & "~31" & vbCrLf &
                 "~32Jan Kowalski" & vbCrLf & "~33ul. Polna 1" & vbCrLf & "~34051" & vbCrLf & "~38PL12105001616123001100000042" & vbCrLf & "~62Warszawa" & vbCrLf & "~63" & vbCrLf
        Next
        ' The closing balance is fixed and does not follow the entries. The "-" line ends one
        ' statement, so concatenated results form a multi-statement file.
        Return s & ":62F:C" & data & "PLN2184,56" & vbCrLf & "-" & vbCrLf
    End Function

    Public Function Zapisz(folder As String, nazwa As String, tresc As String) As String
        Directory.CreateDirectory(folder)
        Dim sciezka As String = Path.Combine(folder, nazwa)
        File.WriteAllText(sciezka, tresc, Text.Encoding.Default)
        Return sciezka
    End Function

    ''' <summary>
    ''' These are the same 26 digits that CzystaFirma inserts into CDN.Rachunki as account 5,
    ''' written there with spaces and dashes.
    ''' </summary>
    Public Const Rachunek As String = "12105000861234567890123456"

    ''' <summary>Opens the file through Form1's "Otwórz plik" and its file dialog.</summary>
    Public Sub Otworz(f As Form1, plik As String)
        ' The answer is armed first because PerformClick blocks while the file dialog is open.
        Odpowiedz(Sub(d) WybierzPlik(d, plik))
        f.Button_Wczytaj.PerformClick()
    End Sub

    ''' <summary>Opens the statements, starts the import and closes Form1.</summary>
    Public Sub Importuj(ParamArray wyciagi As String())
        ' All statements go into one POLZEN.001 in a fresh folder, and Using disposes Form1 after
        ' the import button returns.
        Dim plik = Zapisz(NowyFolder(), "POLZEN.001", String.Concat(wyciagi))
        NaWatkuOkna(Sub()
                        Using f = NowyForm1()
                            Otworz(f, plik)
                            f.Button_Zapisz.PerformClick()
                        End Using
                    End Sub)
    End Sub

    Public Function NowyFolder() As String
        ' The "N" format gives 32 hex digits without dashes, so each call names a new folder.
        Return Path.Combine(Path.GetTempPath(), "jk_mt940_" & Guid.NewGuid().ToString("N"))
    End Function

    Public Const Firma As String = "CDN_001"
    Public Const Konfiguracja As String = "CDN_KNF_Konfiguracja"

    Public Function Sql(baza As String, polecenie As String) As DataTable
        Using c As New SqlConnection("Data Source=localhost;Initial Catalog=" & baza & ";user id=sa;password=sa")
            c.Open()
            Dim dt As New DataTable
            ' Load reads the whole result before Using closes the connection; a batch with no
            ' result set yields an empty table.
            dt.Load(New SqlCommand(polecenie, c).ExecuteReader())
            Return dt
        End Using
    End Function

    ''' <summary>The company with one bank account, period 2020 and no reports.</summary>
    Public Sub CzystaFirma()
        NaWatkuOkna(Sub() NowyForm1().Dispose()) ' the program's start creates dbo.JK_Stat
        ' Leaves contractor 1 in place and inserts account 5 and period 7 '2020', the ids that the
        ' tests refer to.
        Sql(Firma, "delete from CDN.ZapisyKB; delete from CDN.RaportyKB; delete from CDN.Rachunki; delete from CDN.SchematPlatnosci; " &
                   "delete from CDN.Konta; delete from CDN.OkresyObrach; delete from CDN.PracEtaty; delete from CDN.Pracownicy; delete from CDN.Kontrahenci where Knt_KntId <> 1; " &
                   "insert into CDN.Rachunki values (5, '12 1050 0086 1234-5678-9012-3456'); insert into CDN.OkresyObrach values (7, '2020')")
        ' Clears the status table so StatusyBazy returns only messages from the test that follows.
        Sql(Konfiguracja, "delete from dbo.JK_Stat")
    End Sub

    Public Function StatusyBazy() As String()
        ' Row order is whatever the server returns, so the tests check membership with Contains.
        Return Sql(Konfiguracja, "select STAT_Opis from dbo.JK_Stat").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function
End Module
