''' <summary>The base form of the programs: status strips at the top and bottom and the options button.</summary>
Public Class Form_Pusta
    Inherits Form
    ''' <summary>
    ''' Both strips start hidden, so they take no room until a derived form sets Visible;
    ''' TSL_Status, with Spring, fills whatever width the bottom strip has.
    ''' </summary>
    Public WithEvents SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public WithEvents SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom, .Visible = False}
    Public WithEvents TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Public WithEvents _Form_Opcje As New Button With {.Text = "...", .Size = New Size(24, 23)}

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        Controls.Add(_Form_Opcje)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Derived forms add their own controls only after this base constructor has run, so the
        ' button is brought to the front at load, when they all exist, to stay above any that
        ' overlap it.
        _Form_Opcje.BringToFront()
    End Sub

    Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
        Using opcje As New Form_Opcje
            opcje.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>The options dialog: name and value of the program's registry parameters and of the connection settings.</summary>
Public Class Form_Opcje
    Inherits Form
    Public ReadOnly Siatka As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False}
    Public WithEvents Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Right}
    Public ReadOnly Button_Anuluj As New Button With {.Text = "Anuluj", .Dock = DockStyle.Right, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Opcje"
        ClientSize = New Size(520, 300)
        StartPosition = FormStartPosition.CenterParent
        Siatka.Columns.Add("Nazwa", "Nazwa")
        Siatka.Columns.Add("Wartosc", "Wartość")
        Siatka.Columns(0).ReadOnly = True
        Siatka.Columns(0).Width = 250
        Siatka.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ' A copy, so appending the connection names below leaves the shared Lista untouched; a
        ' name in both lists gets two rows, and on saving the lower row's value is the one left in
        ' the registry.
        Dim nazwy As New List(Of String)(JK_Module1.MyApp_Par_Dodatkowe.Lista)
        For i As Integer = 0 To Ustawienia_Polaczenia.GetLength(0) - 1
            nazwy.Add(Ustawienia_Polaczenia(i, 0))
        Next
        For Each n In nazwy
            Siatka.Rows.Add(n, Rejestr_Odczytaj(n, False))
        Next
        Dim przyciski As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        przyciski.Controls.Add(Button_Zapisz)
        przyciski.Controls.Add(Button_Anuluj)
        Controls.Add(Siatka)
        Controls.Add(przyciski)
        CancelButton = Button_Anuluj
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        ' Commits the cell still being edited, else its typed text would not yet be in Value.
        Siatka.EndEdit()
        For Each w As DataGridViewRow In Siatka.Rows
            Rejestr_Zapisz(CStr(w.Cells(0).Value), If(w.Cells(1).Value, "").ToString, False)
        Next
        ' Closes the modal dialog with OK, which Ustal_Connection takes as the cue to read the
        ' settings again and retry the connection.
        DialogResult = DialogResult.OK
    End Sub
End Class
