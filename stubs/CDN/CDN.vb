''  STAND-IN: zastepstwo obiektowego API Optimy (CDNBase, CDNHeal, CDNRVAT), ktorego ten komputer nie ma.
''  Tylko to, co wolaja Form1 i JK_Bibliotekax_4. Czyta i zapisuje pliki SQLite katalogow, ktore zaklada
''  stand-in SQL Servera (stubs/SqlServer) w folderze danych: CDN_DANE, inaczej ./cdn_dane.
Imports Mono.Data.Sqlite

Namespace CDNBase
   Friend Module Baza
      Public Function Otworz(ByVal _Katalog As String) As SqliteConnection
         Dim Plik = IO.Path.Combine(If(Environment.GetEnvironmentVariable("CDN_DANE"), "cdn_dane"), _Katalog & ".db")
         If Not IO.File.Exists(Plik) Then Throw New IO.FileNotFoundException("Brak bazy: " & _Katalog)
         Dim c As New SqliteConnection("Data Source=:memory:")
         c.Open()
         Wykonaj(c, "ATTACH DATABASE @p0 AS CDN", Plik)
         Return c
      End Function

      Public Function Wykonaj(ByVal c As SqliteConnection, ByVal _Sql As String, ByVal ParamArray _Wartosci() As Object) As Object
         Using k As New SqliteCommand(_Sql, c)
            For i = 0 To _Wartosci.Length - 1
               k.Parameters.AddWithValue("@p" & i, _Wartosci(i))
            Next
            Return k.ExecuteScalar
         End Using
      End Function
   End Module

   ''  Obiekt Optimy: Save sesji zapisuje obiekty dodane w tej sesji (AddNew)
   Public MustInherit Class Obiekt
      Friend ID As Long, Sesja As AdoSession
      Friend Overridable Sub Wczytaj(ByVal r As IDataRecord)
         ID = r(0)
      End Sub
      Friend MustOverride Sub Zapisz(ByVal c As SqliteConnection)
   End Class

   Public Class Login
      Friend Katalog As String

      ''  Logowanie operatora do firmy z CDN.Bazy z wymaganymi modulami ("KB;KP")
      Public Sub New(ByVal _Operator As String, ByVal _Haslo As String, ByVal _Firma As String, ByVal _Moduly As String)
         For Each Modul In _Moduly.Split(";"c)
            If Array.IndexOf({"KB", "KB+", "HA", "HA+", "KP", "KH", "KH+"}, Modul.Trim) < 0 Then Throw New ArgumentException("Nieznany moduł Optimy: " & Modul)
         Next
         Using c = Otworz("CDN_KNF_Konfiguracja")
            Katalog = Wykonaj(c, "SELECT Baz_NazwaBazy FROM CDN.Bazy WHERE Baz_Nazwa = @p0", _Firma)
         End Using
         If Katalog Is Nothing Then Throw New ArgumentException("Nieznana firma: " & _Firma)
      End Sub

      Public Function CreateSession() As AdoSession
         Return New AdoSession With {.Katalog = Katalog}
      End Function
   End Class

   Public Class AdoSession
      Friend Katalog As String
      Friend Nowe As New List(Of Obiekt)

      Public Function CreateObject(ByVal _Nazwa As String) As Object
         Select Case _Nazwa
            Case "CDN.Kontrahenci" : Return New Kolekcja(Me, "CDN.Kontrahenci", GetType(CDNHeal.Kontrahent))
            Case "CDN.RejestryVat" : Return New Kolekcja(Me, "CDN.VatNag", GetType(CDNRVAT.VAT))
            Case "CDN.FormyPlatnosci" : Return New Kolekcja(Me, "CDN.FormyPlatnosci", GetType(FormaPlatnosci))
         End Select
         Throw New ArgumentException("Nieznany obiekt: " & _Nazwa)
      End Function

      Public Sub Save()
         Using c = Otworz(Katalog)
            For Each o In Nowe
               o.Zapisz(c)
            Next
         End Using
         Nowe.Clear()
      End Sub
   End Class

   Public Class Kolekcja
      Private Sesja As AdoSession, Tabela As String, Typ As Type

      Friend Sub New(ByVal _Sesja As AdoSession, ByVal _Tabela As String, ByVal _Typ As Type)
         Sesja = _Sesja : Tabela = _Tabela : Typ = _Typ
      End Sub

      Public Function AddNew() As Object
         Dim o As Obiekt = Activator.CreateInstance(Typ)
         o.Sesja = Sesja
         Sesja.Nowe.Add(o)
         Return o
      End Function

      ''  Filtr to warunek SQL na tabeli kolekcji; gdy nic nie pasuje - wyjatek
      Public Function Item(ByVal _Filtr As String) As Object
         Using c = Otworz(Sesja.Katalog), k As New SqliteCommand("SELECT * FROM " & Tabela & " WHERE " & _Filtr, c), r = k.ExecuteReader
            If Not r.Read Then Throw New KeyNotFoundException("Nie znaleziono obiektu: " & _Filtr)
            Dim o As Obiekt = Activator.CreateInstance(Typ)
            o.Wczytaj(r)
            Return o
         End Using
      End Function
   End Class

   Public Class FormaPlatnosci
      Inherits Obiekt
      Friend Overrides Sub Zapisz(ByVal c As SqliteConnection)
      End Sub
   End Class
End Namespace

Namespace CDNHeal
   Public Class Adres
      Public Property Ulica As String
      Public Property KodPocztowyZKreska As String
      Public Property Miasto As String
   End Class

   Public Class NumerNIP
      ''  1 - poprawny NIP (cyfra kontrolna), 0 - bledny
      Public Function SprawdzNIP(ByVal _Prefiks As String, ByVal _NIP As String) As Integer
         Dim Wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}, Suma = 0
         If Not Text.RegularExpressions.Regex.IsMatch(_NIP, "^\d{10}$") Then Return 0
         For i = 0 To 8
            Suma += Wagi(i) * Val(_NIP(i))
         Next
         Return If(Suma Mod 11 = Val(_NIP(9)), 1, 0)
      End Function
   End Class

   Public Class Kontrahent
      Inherits CDNBase.Obiekt
      Public Property Akronim As String
      Public Property NipE As String
      Public Property Finalny As Integer
      Public Property Nazwa1 As String
      Public Property Nazwa2 As String
      Public Property Nazwa3 As String
      Public ReadOnly Property Adres As New Adres
      Public ReadOnly Property NumerNIP As New NumerNIP

      Friend Overrides Sub Wczytaj(ByVal r As IDataRecord)
         MyBase.Wczytaj(r)
         Akronim = r("Knt_Kod") & "" : NipE = r("Knt_Nip") & "" : Finalny = r("Knt_Finalny")
         Nazwa1 = r("Knt_Nazwa1") & "" : Nazwa2 = r("Knt_Nazwa2") & "" : Nazwa3 = r("Knt_Nazwa3") & ""
         Adres.Ulica = r("Knt_Ulica") & "" : Adres.KodPocztowyZKreska = r("Knt_KodPocztowy") & "" : Adres.Miasto = r("Knt_Miasto") & ""
      End Sub

      Friend Overrides Sub Zapisz(ByVal c As SqliteConnection)
         CDNBase.Wykonaj(c, "INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Finalny, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                         Akronim, NipE, Finalny, Nazwa1, Nazwa2, Nazwa3, Adres.Ulica, Adres.KodPocztowyZKreska, Adres.Miasto)
      End Sub
   End Class
End Namespace

Namespace CDNRVAT
   Public Class VATElement
      Public Property Stawka As Decimal
      Public Property Odliczenia As Integer
      Public Property RodzajZakupu As Integer
      Public Property Netto As Decimal
      Public Property VAT As Decimal
   End Class

   Public Class Elementy
      Inherits List(Of VATElement)
      Public Function AddNew() As VATElement
         Add(New VATElement)
         Return Item(Count - 1)
      End Function
   End Class

   ''  Zapis rejestru VAT; przy zapisie bierze wlasna kopie nazwy, NIP-u i adresu kontrahenta
   Public Class VAT
      Inherits CDNBase.Obiekt
      Public Property Podmiot As CDNHeal.Kontrahent
      Public Property NipE As String
      Public Property Dokument As String
      Public Property Typ As Integer
      Public Property Rejestr As String
      Public Property DataZap As Date
      Public Property DataOpe As Date
      Public Property DataWys As Date
      Public Property FormaPlatnosci As CDNBase.FormaPlatnosci
      Public Property Termin As Date
      Public Property Korekta As Integer
      Public Property KorektaDo As String
      Public ReadOnly Property Elementy As New Elementy

      ''  Numery zapisanych dokumentow tego samego typu, numeru i kontrahenta; "" gdy brak
      Public Function SprawdzDuplikatVATEx(ByVal _Tryb As Integer) As String
         Using c = CDNBase.Otworz(Sesja.Katalog)
            Return CDNBase.Wykonaj(c, "SELECT ifnull(group_concat(VaN_Dokument, ', '), '') FROM CDN.VatNag WHERE VaN_Typ = @p0 AND VaN_Dokument = @p1 AND VaN_PodID = @p2", Typ, Dokument, Podmiot.ID)
         End Using
      End Function

      Friend Overrides Sub Zapisz(ByVal c As SqliteConnection)
         ID = CDNBase.Wykonaj(c, "INSERT INTO CDN.VatNag (VaN_Typ, VaN_Rejestr, VaN_Dokument, VaN_PodID, VaN_KntNazwa, VaN_KntNip, VaN_KntUlica, VaN_KntKodPocztowy, VaN_KntMiasto, VaN_DataZap, VaN_DataOpe, VaN_DataWys, VaN_FPlId, VaN_Termin, VaN_Korekta, VaN_KorektaDo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15); SELECT last_insert_rowid()",
                              Typ, Rejestr, Dokument, Podmiot.ID, Podmiot.Nazwa1 & Podmiot.Nazwa2 & Podmiot.Nazwa3, NipE, Podmiot.Adres.Ulica, Podmiot.Adres.KodPocztowyZKreska, Podmiot.Adres.Miasto,
                              DataZap.ToString("yyyy-MM-dd"), DataOpe.ToString("yyyy-MM-dd"), DataWys.ToString("yyyy-MM-dd"), FormaPlatnosci.ID, Termin.ToString("yyyy-MM-dd"), Korekta, KorektaDo)
         For Each e In Elementy
            CDNBase.Wykonaj(c, "INSERT INTO CDN.VatTab (VaT_VaNID, VaT_Stawka, VaT_Netto, VaT_VAT, VaT_Odliczenia, VaT_RodzajZakupu) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                            ID, e.Stawka, e.Netto, e.VAT, e.Odliczenia, e.RodzajZakupu)
         Next
      End Sub
   End Class
End Namespace
