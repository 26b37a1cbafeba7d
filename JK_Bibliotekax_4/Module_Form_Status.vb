''' <summary>The status window: one line per step, coloured by its prefix, each stored in dbo.JK_Stat.</summary>
Public Module Module_Form_Status
    Public Form_Status As Form
    Public Form_Status_Tekst As RichTextBox
    Private _Baza_KNF As Boolean = False

    ''' <summary>True: lines are stored in the configuration database, else on Connection_Baza.</summary>
    Public Sub Form_Status_Dodaj_Opis_Ustaw_Baza_KNF(KNF As Boolean)
        _Baza_KNF = KNF
    End Sub

    ''' <summary>Shows the window and adds the line (#C red, #Z green, #P orange, #N blue, #S grey; the prefix is not shown).</summary>
    Public Sub Form_Status_Dodaj_Opis(Opis As String, Pogrubienie As Boolean, Dodatek As String, Czekaj As Boolean, Ukryj As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Form_Status_Tekst = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
            Form_Status = New Form With {.Text = "Status", .ClientSize = New Size(600, 400), .ShowInTaskbar = False}
            Form_Status.Controls.Add(Form_Status_Tekst)
        End If
        Form_Status.Show()
        Dim kolor As Color = Color.Black
        Dim tekst As String = Opis
        Select Case Left(Opis, 2)
            Case "#C" : kolor = Color.Red
            Case "#Z" : kolor = Color.Green
            Case "#P" : kolor = Color.Orange
            Case "#N" : kolor = Color.Blue
            Case "#S" : kolor = Color.Gray
        End Select
        If kolor <> Color.Black Then tekst = Mid(Opis, 3)
        Form_Status_Tekst.SelectionStart = Form_Status_Tekst.TextLength
        Form_Status_Tekst.SelectionColor = kolor
        Form_Status_Tekst.AppendText(tekst & vbCrLf)
        Form_Status_Zapisz(Opis)
        Application.DoEvents()
    End Sub

    ''' <summary>Stores the line without showing it.</summary>
    Public Sub Form_Status_Dodaj_Opis_Debug(Opis As String, Pogrubienie As Boolean, Dodatek As String, Czekaj As Boolean)
        Form_Status_Zapisz(Opis)
    End Sub

    Public Sub Form_Status_Zamknij_Okno()
        If Form_Status IsNot Nothing Then Form_Status.Close()
        Form_Status = Nothing
        Form_Status_Tekst = Nothing
    End Sub

    Private Sub Form_Status_Zapisz(Opis As String)
        Try
            Using cmd As New SqlCommand("insert into dbo.JK_Stat (STAT_Aplikacja, STAT_Stanowisko, STAT_Opis) values (@aplikacja, @stanowisko, @opis)", If(_Baza_KNF, Connection_KNF, Connection_Baza))
                cmd.Parameters.AddWithValue("@aplikacja", JK_Nazwa_Aplikacji())
                cmd.Parameters.AddWithValue("@stanowisko", Environment.MachineName)
                cmd.Parameters.AddWithValue("@opis", Opis)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The window keeps the line when it cannot be stored.
        End Try
    End Sub
End Module

Public Module JK_Module_Optima
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>
    ''' Logs in to the Optima company named before ";" in the combo's text with the operator and
    ''' password settings; a failure is reported in the status window and gives False.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, Combo As ComboBox, Aplikacja As CDNBase.ApplicationClass, ByRef Login As CDNBase.Login,
                                         Komunikaty As Boolean, Okno As Object, Zablokuj As Boolean) As Boolean
        Dim firma As String = Combo.Text.Split(";"c)(0)
        Try
            Login = Aplikacja.Login(Rejestr_Odczytaj("Operator Optima", False), Rejestr_Odczytaj("Hasło operatora Optima", False), firma)
            Return True
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optima (" & firma & "): " & ex.Message, False, "", False, False)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(Okno As Object, Komunikaty As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub
End Module
