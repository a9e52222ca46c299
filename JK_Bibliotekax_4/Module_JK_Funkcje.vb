Public Module Module_JK_Funkcje
   ''' <summary>
   ''' Koduje tekst kluczem (bajty UTF-8 przesuniete o bajty klucza, Base64). Tylko kodowanie.
   ''' </summary>
   Public Function JK_Kr(ByVal _Tekst As String, ByVal _Koduj As Boolean, ByVal _Klucz As String) As String
      If Not _Koduj Then Throw New NotSupportedException("JK_Kr tylko koduje.")
      Dim Klucz As Byte() = Text.Encoding.UTF8.GetBytes(_Klucz & "JK_Bibliotekax_4")
      Dim Bajty As Byte() = Text.Encoding.UTF8.GetBytes(_Tekst)
      For i = 0 To Bajty.Length - 1
         Bajty(i) = (CInt(Bajty(i)) + Klucz(i Mod Klucz.Length)) Mod 256
      Next
      Return Convert.ToBase64String(Bajty)
   End Function

   ''' <summary>
   ''' Zwraca _Domyslna, gdy wartosc jest Nothing albo DBNull.
   ''' </summary>
   Public Function JK_Null(ByVal _Wartosc As Object, ByVal _Domyslna As Object) As Object
      If IsNothing(_Wartosc) OrElse IsDBNull(_Wartosc) Then Return _Domyslna
      Return _Wartosc
   End Function
End Module
