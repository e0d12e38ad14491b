''' <summary>
''' No licence is issued to this build and none can be made: it always runs as the demo.
''' </summary>
Public Module Module_JK_Licencja
    Public Const _Czy_Wersja_Demo As Boolean = True
    Public Const _Licencja_Wersja As String = "DEMO"
    Public Const _Licencja_WersjaNr As Integer = 0
End Module
