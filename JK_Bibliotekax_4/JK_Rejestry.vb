''' <summary>The program's settings under the current user's registry key of the program.</summary>
Public Module JK_Rejestry
    Private Function Klucz() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & JK_Nazwa_Aplikacji())
    End Function

    Public Function JK_Nazwa_Aplikacji() As String
        Return If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly()).GetName().Name
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String, Globalnie As Boolean)
        Using k = Klucz()
            k.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

    ''' <summary>The value, or "" when it is missing.</summary>
    Public Function Rejestr_Odczytaj(Nazwa As String, Globalnie As Boolean) As String
        Using k = Klucz()
            Return CStr(k.GetValue(Nazwa, ""))
        End Using
    End Function

    ''' <summary>The value; when it is missing, the default is written and returned.</summary>
    Public Function Rejestr_Odczytaj_DopiszJakNieMa(Nazwa As String, Domyslna As String) As String
        Using k = Klucz()
            If k.GetValue(Nazwa) Is Nothing Then k.SetValue(Nazwa, Domyslna)
            Return CStr(k.GetValue(Nazwa))
        End Using
    End Function
End Module

Public Module JK_Module1
    Public MyApp_Par_Dodatkowe As New JK_Parametry_Dodatkowe
End Module

''' <summary>The program's own registry parameters, shown in the options dialog.</summary>
Public Class JK_Parametry_Dodatkowe
    Public ReadOnly Lista As New List(Of String)
    ''' <summary>Registers the parameter; its default is written when the registry lacks it.</summary>
    Public Sub AddNew(Nazwa As String, Domyslna As String)
        If Not Lista.Contains(Nazwa) Then Lista.Add(Nazwa)
        Rejestr_Odczytaj_DopiszJakNieMa(Nazwa, Domyslna)
    End Sub
End Class
