''  STAND-IN: zastepstwo SQL Servera dla tego komputera. Mowi TDS na porcie TCP 1433 (bez szyfrowania),
''  kazdy katalog to plik SQLite <katalog>.db w folderze danych (CDN_DANE, inaczej ./cdn_dane), zakladany
''  ze skryptow CDN_KNF_Konfiguracja.sql i CDN_Firma.sql (dla kazdej firmy z CDN.Bazy). Wykonuje otrzymany
''  SQL w SQLite i odsyla wynik jako kolumny NVARCHAR.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module Program
   Public Sub Main()
      Uruchom()
      Console.WriteLine("SQL Server (stand-in) na porcie 1433, dane: " & Path.GetFullPath(Folder()))
      Thread.Sleep(Timeout.Infinite)
   End Sub

   Private Function Folder() As String
      Return If(Environment.GetEnvironmentVariable("CDN_DANE"), "cdn_dane")
   End Function

   ''  Zaklada brakujace katalogi i przyjmuje polaczenia w tle
   Public Sub Uruchom()
      Directory.CreateDirectory(Folder())
      Zaloz("CDN_KNF_Konfiguracja", "CDN_KNF_Konfiguracja.sql")
      Using c = Otworz("CDN_KNF_Konfiguracja"), k As New SqliteCommand("SELECT Baz_NazwaBazy FROM CDN.Bazy", c), r = k.ExecuteReader
         While r.Read
            Zaloz(r(0), "CDN_Firma.sql")
         End While
      End Using
      Dim Serwer As New TcpListener(IPAddress.Loopback, 1433)
      Serwer.Start()
      Dim Nasluch As New Thread(Sub()
                                   Do
                                      Dim Klient = Serwer.AcceptTcpClient()
                                      Dim Watek As New Thread(Sub() Obsluz(Klient)) With {.IsBackground = True}
                                      Watek.Start()
                                   Loop
                                End Sub) With {.IsBackground = True}
      Nasluch.Start()
   End Sub

   Private Sub Zaloz(ByVal _Katalog As String, ByVal _Skrypt As String)
      If File.Exists(Path.Combine(Folder(), _Katalog & ".db")) Then Return
      File.WriteAllBytes(Path.Combine(Folder(), _Katalog & ".db"), {})
      Using c = Otworz(_Katalog), k As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _Skrypt)), c)
         k.ExecuteNonQuery()
      End Using
   End Sub

   ''  Katalog dolaczony jako CDN, tak ze "CDN.Grupy" wskazuje jego tabele
   Private Function Otworz(ByVal _Katalog As String) As SqliteConnection
      Dim Plik = Path.Combine(Folder(), _Katalog & ".db")
      If Not File.Exists(Plik) Then Throw New FileNotFoundException("Cannot open database """ & _Katalog & """ requested by the login.")
      Dim c As New SqliteConnection("Data Source=:memory:")
      c.Open()
      Using k As New SqliteCommand("ATTACH DATABASE @plik AS CDN", c)
         k.Parameters.AddWithValue("@plik", Plik)
         k.ExecuteNonQuery()
      End Using
      Return c
   End Function

   ''  ---------------------------------------------------------------------------------------------------
   ''  TDS
   Private Sub Obsluz(ByVal _Klient As TcpClient)
      Dim s = _Klient.GetStream, Baza As SqliteConnection = Nothing
      Try
         Do
            Dim Typ As Byte, Dane = Czytaj(s, Typ)
            Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
            Select Case Typ
               Case &H12 ''  PRELOGIN: wersja 15.0, szyfrowanie niewspierane
                  w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
               Case &H10 ''  LOGIN7: nazwa bazy - przesuniecie i dlugosc w bajtach 68 i 70
                  Dim Katalog = Encoding.Unicode.GetString(Dane, BitConverter.ToUInt16(Dane, 68), 2 * BitConverter.ToUInt16(Dane, 70))
                  Try
                     ' Unlike SQL Server, the user name and password are never checked: any LOGIN7
                     ' that names an existing catalog succeeds.
                     Baza = Otworz(Katalog)
                     Token(w, &HE3, {1}, BVarChar(Katalog), BVarChar("master"))
                     Token(w, &HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0})
                     Token(w, &HE3, {4}, BVarChar("4096"), BVarChar("4096"))
                     Token(w, &HAD, {1, &H74, 0, 0, 4}, BVarChar("SQL Server"), {15, 0, 7, &HD0})
                     Done(w, 0, 0, 0)
                  Catch ex As Exception
                     Blad(w, 4060, ex.Message)
                  End Try
               Case &H1 ''  SQL batch: ALL_HEADERS (pierwsze 4 bajty to ich dlugosc), potem tekst UTF-16
                  Dim Naglowki = BitConverter.ToInt32(Dane, 0)
                  ' The batch text goes straight to SQLite, so T-SQL that SQLite rejects fails,
                  ' and every such failure comes back as error 102, whereas SQL Server reports the
                  ' matching error number.
                  Wynik(w, Baza, Encoding.Unicode.GetString(Dane, Naglowki, Dane.Length - Naglowki))
               Case Else
                  ' Other packet types, such as the RPC requests SqlClient sends for parameterised
                  ' commands, get only an empty DONE here, whereas SQL Server runs them.
                  Done(w, 0, 0, 0)
            End Select
            Wyslij(s, m.ToArray)
         Loop
      Catch ex As IOException
      Finally
         _Klient.Close()
         If Baza IsNot Nothing Then Baza.Dispose()
      End Try
   End Sub

   Private Sub Wynik(ByVal w As BinaryWriter, ByVal _Baza As SqliteConnection, ByVal _Sql As String)
      Try
         Using k As New SqliteCommand(_Sql, _Baza), r = k.ExecuteReader
            If r.FieldCount = 0 Then
               Done(w, &H10, &HC3, Math.Max(r.RecordsAffected, 0))
               Return
            End If
            w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
            For i = 0 To r.FieldCount - 1 ''  NVARCHAR(4000) NULL
               ' Every column is declared NVARCHAR(4000) and every value is sent as
               ' invariant-culture text, so SqlDataAdapter builds String columns where SQL Server
               ' would give each column its own type.
               w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
               w.Write(BVarChar(r.GetName(i)))
            Next
            Dim Ile = 0
            While r.Read
               Ile += 1
               w.Write(CByte(&HD1))
               For i = 0 To r.FieldCount - 1
                  If r.IsDBNull(i) Then
                     w.Write(UShort.MaxValue)
                  Else
                     Dim Bajty = Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                     w.Write(CUShort(Bajty.Length)) : w.Write(Bajty)
                  End If
               Next
            End While
            Done(w, &H10, &HC1, Ile)
         End Using
      Catch ex As SqliteException
         Blad(w, 102, ex.Message)
      End Try
   End Sub

   Private Sub Token(ByVal w As BinaryWriter, ByVal _Typ As Byte, ByVal ParamArray _Czesci As Byte()())
      Dim Tresc = _Czesci.SelectMany(Function(c) c).ToArray
      w.Write(_Typ) : w.Write(CUShort(Tresc.Length)) : w.Write(Tresc)
   End Sub

   Private Function BVarChar(ByVal _Tekst As String) As Byte()
      Return {CByte(_Tekst.Length)}.Concat(Encoding.Unicode.GetBytes(_Tekst)).ToArray
   End Function

   Private Sub Done(ByVal w As BinaryWriter, ByVal _Status As UShort, ByVal _Polecenie As UShort, ByVal _Wiersze As Long)
      w.Write(CByte(&HFD)) : w.Write(_Status) : w.Write(_Polecenie) : w.Write(_Wiersze)
   End Sub

   Private Sub Blad(ByVal w As BinaryWriter, ByVal _Numer As Integer, ByVal _Tekst As String)
      Token(w, &HAA, BitConverter.GetBytes(_Numer), {1, 16}, BitConverter.GetBytes(CUShort(_Tekst.Length)), Encoding.Unicode.GetBytes(_Tekst), BVarChar("SqlServer"), BVarChar(""), BitConverter.GetBytes(1))
      Done(w, 2, 0, 0)
   End Sub

   ''  Pakiety: 8 bajtow naglowka (typ, status - 1 = ostatni, dlugosc big-endian), do 4096 bajtow
   Private Function Czytaj(ByVal s As Stream, ByRef _Typ As Byte) As Byte()
      Dim Dane As New MemoryStream, Naglowek(7) As Byte
      Do
         Wczytaj(s, Naglowek)
         _Typ = Naglowek(0)
         Dim Tresc(Naglowek(2) * 256 + Naglowek(3) - 9) As Byte
         Wczytaj(s, Tresc)
         Dane.Write(Tresc, 0, Tresc.Length)
      Loop Until (Naglowek(1) And 1) = 1
      Return Dane.ToArray
   End Function

   Private Sub Wczytaj(ByVal s As Stream, ByVal _Bufor As Byte())
      Dim Ile = 0
      While Ile < _Bufor.Length
         Dim n = s.Read(_Bufor, Ile, _Bufor.Length - Ile)
         If n = 0 Then Throw New IOException("Koniec polaczenia")
         Ile += n
      End While
   End Sub

   Private Sub Wyslij(ByVal s As Stream, ByVal _Dane As Byte())
      Dim Poz = 0, Nr = 1
      Do
         Dim Ile = Math.Min(4088, _Dane.Length - Poz)
         s.Write(New Byte() {4, If(Poz + Ile = _Dane.Length, 1, 0), (Ile + 8) \ 256, (Ile + 8) Mod 256, 0, 0, Nr Mod 256, 0}, 0, 8)
         s.Write(_Dane, Poz, Ile)
         Poz += Ile : Nr += 1
      Loop While Poz < _Dane.Length
   End Sub
End Module
