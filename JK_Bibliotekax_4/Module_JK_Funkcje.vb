Public Module Module_JK_Funkcje
    ''' <summary>Does nothing: an empty statement.</summary>
    Public Sub oo()
    End Sub

    ''' <summary>Encodes the text (with the key) for storing; there is no decoding here.</summary>
    Public Function JK_Kr(Tekst As String, Koduj As Boolean, Klucz As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(StrReverse(Tekst & Klucz)))
    End Function

    ''' <summary>The text ending with the character.</summary>
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Return If(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ''' <summary>"" for an empty text, else the text followed by the separator.</summary>
    Public Function JK_Czy_Puste(Tekst As String, Separator As String, Przycinaj As Boolean) As String
        Return If(Tekst.Trim = "", "", Tekst & Separator)
    End Function

    Public Function JK_Komunikat(Optional Przyciski As MessageBoxButtons = MessageBoxButtons.OK, Optional Ikona As MessageBoxIcon = MessageBoxIcon.Information,
                                 Optional Tytul As String = "", Optional Tresc As String = "", Optional Szczegoly As String = "") As DialogResult
        Return MessageBox.Show(Tresc & If(Szczegoly <> "", vbCrLf & Szczegoly, ""), Tytul, Przyciski, Ikona)
    End Function
End Module

Public Module Module_JK_Licencja
    ' Demo values; nothing in the program sets a licensed version.
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer = 1
End Module

Public Module JK_Funkcje_Graficzne
    ''' <summary>Highlights each button of the form while the mouse is over it.</summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Okno As Control)
        For Each c As Control In Okno.Controls
            If TypeOf c Is Button Then
                AddHandler c.MouseEnter, Sub(s, e) DirectCast(s, Control).BackColor = Color.LightSteelBlue
                AddHandler c.MouseLeave, Sub(s, e) DirectCast(s, Control).BackColor = SystemColors.Control
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(c)
        Next
    End Sub
End Module

''' <summary>A small progress window.</summary>
Public Class JK_Progress
    Inherits Form
    Public ReadOnly Pasek As New ProgressBar With {.Dock = DockStyle.Fill}
    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ClientSize = New Size(300, 24)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(Pasek)
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Ukryj(Postep As JK_Progress)
        Postep.Hide()
    End Sub
End Module
