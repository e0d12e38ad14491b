Public Module Module_JK_Funkcje
    ''' <summary>Encodes text: each character's code, mixed with a constant, as four hex digits.</summary>
    Public Function JK_Kr(tekst As String, _Koduj As Boolean) As String
        Return String.Concat(tekst.Select(Function(znak) Hex(AscW(znak) Xor &H4A4B).PadLeft(4, "0"c)))
    End Function
End Module
