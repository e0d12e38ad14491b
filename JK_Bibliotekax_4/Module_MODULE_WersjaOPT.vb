''' <summary>How the program works with the accounting system (Optima), as the program sets it.</summary>
Public Module Module_MODULE_WersjaOPT
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
End Module
