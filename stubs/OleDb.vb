''  STAND-IN: zastepstwo sterownika tekstowego "Microsoft.ACE.OLEDB.12.0" (Text), ktorego Mono nie ma.
''  Tylko to, co wola Wczytaj_PLIK: Data Source to folder, tabela w [ ] to plik; HDR=Yes (pierwsza linia
''  to nazwy kolumn), CSVDelimited (przecinki, pola w "" z "" w srodku), IMEX=1 (wartosci jako tekst),
''  puste pole to DBNull, "SELECT TOP n *" bierze n pierwszych wierszy. Plik czytany w stronie kodowej
''  ANSI biezacej kultury (1250 dla pl-PL), jak czyta go sterownik. Kompilowany do programu poza Windows.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
   Public Class OleDbConnection
      Inherits ComponentModel.Component
      Friend Folder As String

      Public Sub New(ByVal connectionString As String)
         Folder = Regex.Match(connectionString, "Data Source=([^;]*)").Groups(1).Value
      End Sub

      Public Sub Open()
         If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException("Nie można otworzyć folderu: " & Folder)
      End Sub
   End Class

   Public Class OleDbCommand
      Inherits ComponentModel.Component
      Friend Polecenie As String, Polaczenie As OleDbConnection

      Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
         Polecenie = cmdText : Polaczenie = connection
      End Sub
   End Class

   Public Class OleDbDataAdapter
      Inherits ComponentModel.Component
      Private Komenda As OleDbCommand

      Public Sub New(ByVal selectCommand As OleDbCommand)
         Komenda = selectCommand
      End Sub

      Public Function Fill(ByVal dataTable As DataTable) As Integer
         Dim Zapytanie = Regex.Match(Komenda.Polecenie, "^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.+)\]\s*$", RegexOptions.IgnoreCase)
         If Not Zapytanie.Success Then Throw New InvalidOperationException("Nieobsługiwane zapytanie: " & Komenda.Polecenie)
         Dim Ile = If(Zapytanie.Groups(2).Success, CInt(Zapytanie.Groups(2).Value), Integer.MaxValue)
         Dim Kodowanie = Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
         Dim Wiersze = Pola(File.ReadAllText(Path.Combine(Komenda.Polaczenie.Folder, Zapytanie.Groups(3).Value), Kodowanie))
         If Wiersze.Count = 0 Then Throw New InvalidDataException("Plik nie ma nagłówka.")
         For i = 0 To Wiersze(0).Count - 1
            Dim Nazwa = Wiersze(0)(i).Trim
            dataTable.Columns.Add(If(Nazwa = "" Or dataTable.Columns.Contains(Nazwa), "F" & (i + 1), Nazwa), GetType(String))
         Next
         For Each Wiersz In Wiersze.Skip(1).Take(Ile)
            Dim Rekord = dataTable.NewRow
            For i = 0 To Math.Min(Wiersz.Count, dataTable.Columns.Count) - 1
               If Wiersz(i) <> "" Then Rekord(i) = Wiersz(i)
            Next
            dataTable.Rows.Add(Rekord)
         Next
         Return dataTable.Rows.Count
      End Function

      ''  Wiersze CSV: przecinki, pola w cudzyslowach (moga miec przecinki, "" i nowe linie)
      Private Shared Function Pola(ByVal _Tekst As String) As List(Of List(Of String))
         Dim Wynik As New List(Of List(Of String)), Wiersz As New List(Of String), Pole As New StringBuilder, Cudzyslow = False
         For i = 0 To _Tekst.Length
            Dim z = If(i < _Tekst.Length, _Tekst(i), vbLf)
            If Cudzyslow Then
               If z <> """"c Then
                  Pole.Append(z)
               ElseIf i + 1 < _Tekst.Length AndAlso _Tekst(i + 1) = """"c Then
                  Pole.Append(z) : i += 1
               Else
                  Cudzyslow = False
               End If
            ElseIf z = """"c Then
               Cudzyslow = True
            ElseIf z = ","c Then
               Wiersz.Add(Pole.ToString) : Pole.Clear()
            ElseIf z = vbLf Then
               Wiersz.Add(Pole.ToString) : Pole.Clear()
               If Wiersz.Count > 1 Or Wiersz(0) <> "" Then Wynik.Add(Wiersz)
               Wiersz = New List(Of String)
            ElseIf z <> vbCr Then
               Pole.Append(z)
            End If
         Next
         Return Wynik
      End Function
   End Class
End Namespace
