''' <summary>
''' Settings in the current user's registry: under the program's key, or with _Wspolny under the
''' key shared by all programs of the library.
''' </summary>
Public Module JK_Rejestry
    Public MyApp_Par_Dodatkowe As New JK_Par_Dodatkowe

    Friend Function Klucz(_Wspolny As Boolean) As String
        Return "HKEY_CURRENT_USER\Software\JK\" & If(_Wspolny, "JK_Bibliotekax_4", Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(nazwa As String, wartosc As Object, _Wspolny As Boolean)
        Registry.SetValue(Klucz(_Wspolny), nazwa, wartosc.ToString)
    End Sub

    ''' <summary>The stored value, or "" when there is none.</summary>
    Public Function Rejestr_Odczytaj(nazwa As String, _Wspolny As Boolean) As Object
        Return If(Registry.GetValue(Klucz(_Wspolny), nazwa, ""), "")
    End Function

    ''' <summary>The program's extra parameters (their descriptions), shown in the options panel.</summary>
    Public Class JK_Par_Dodatkowe
        Inherits List(Of String)

        ''' <summary>Registers a parameter and stores its default unless a value is there already.</summary>
        Public Sub AddNew(opis As String, domyslna As String)
            If Not Contains(opis) Then Add(opis)
            If Registry.GetValue(Klucz(False), opis, Nothing) Is Nothing Then Rejestr_Zapisz(opis, domyslna, False)
        End Sub
    End Class
End Module
