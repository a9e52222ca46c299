Imports JK_Bibliotekax_4

''' <summary>
''' Imports a CSV of invoices into a VAT register through the CDN COM objects. Wczytaj_PLIK reads
''' the whole file into _DataTable and enables the import button. Zapisz_PLIK logs in and calls
''' Dodaj_Vat, which turns each row into one saved VAT entry. For each entry it finds the
''' counterparty by name or NIP, or creates one with Dodaj_KNT, which can fall back to
''' Uzyj_KNT_Nieokreslony. Settings such as the placeholder NIP and the payment and sale-type
''' mappings come from Rejestr_Odczytaj, under keys registered in the constructor. Form1_Load must
''' run first, because it sets _Nip_Nieokreslony and fills the register list that every entry uses.
''' </summary>
Public Class Form1

#Region "Nowe mozliwosci obslugi blenden i znakow, konwersja (08.12.2013)"
   ''' <summary>
   ''' The values 0, 1 and 2 are what JK_Konwertuj_Tekst matches in its Case branches.
   ''' </summary>
   Enum Standard_Znakow
      ''' <summary>
      ''' The three arrays in JK_Konwertuj_Tekst follow this order, and each has 18 codes at aligned
      ''' positions, so index i in one array corresponds to index i in the others.
      ''' </summary>
      Windows1250 = 0
      LatinII = 1
      Mazovia = 2
   End Enum

   ''' <summary>
   ''' Konwertuje znaki z formatu wejsciowego na wyjsciowy
   ''' </summary>
   Public Function JK_Konwertuj_Tekst(ByVal format_we As Standard_Znakow, _
                                      ByVal format_wy As Standard_Znakow, _
                                      ByVal tekst As String) As String
      ''  ================================================================================================================

      ''  WINDOWS 1250
      Dim ASCII_Przeklad_Win_1250() As Integer = {165, 198, 202, 163, 209, 211, 140, 143, 175, 185, 230, 234, 179, 241, 243, 156, 159, 191}
      ''  LATIN II
      Dim ASCII_Przeklad_LatinII() As Integer = {164, 143, 168, 157, 227, 224, 151, 141, 189, 165, 134, 169, 136, 228, 162, 152, 171, 190}
      ''  MAZOVIA
      Dim ASCII_Przeklad_Mazovia() As Integer = {143, 149, 144, 156, 165, 163, 152, 160, 161, 134, 141, 145, 146, 164, 162, 158, 166, 167}
      ' When the input and output formats are equal, the text comes back untouched and no array is
      ' consulted.
      If format_we <> format_wy Then
         ' Of the nine format pairs, only Mazovia to Windows1250 changes any character; every
         ' other pair returns the input as it is.
         Select Case format_we
            Case 0 ''  win 1250 (standardowe)
               Select Case format_wy
                  Case 0 ''  win 1250 (standardowe)
                     Return tekst
                  Case 1 ''  LatinII
                     Return tekst
                  Case 2 ''  Mazovia
                     Return tekst
               End Select
            Case 1 ''  Latin II
               Select Case format_wy
                  Case 0 ''  win 1250 (standardowe)
                     Return tekst
                  Case 1 ''  LatinII
                     Return tekst
                  Case 2 ''  Mazovia
                     Return tekst
               End Select
            Case 2 ''  Mazovia
               Select Case format_wy
                  Case 0 ''  win 1250 (standardowe)
                     ' The result is built by string concatenation, one character at a time, so
                     ' its length always equals the input length.
                     Dim tmp_Zamiana_Tekst As String = ""
                     ' Characters whose code is not in the Mazovia array are copied unchanged.
                     For Each z In tekst.ToCharArray
                        ' Asc and Chr work in the current ANSI code page, so the codes compared
                        ' here depend on that setting. The first matching position wins.
                        If Array.IndexOf(ASCII_Przeklad_Mazovia, Asc(z)) > -1 Then
                           ' The Mazovia code's position picks the Windows1250 code. For example,
                           ' code 143 is at index 0 of the Mazovia array, and index 0 of the
                           ' Windows1250 array gives Chr(165).
                           tmp_Zamiana_Tekst &= Chr(ASCII_Przeklad_Win_1250(Array.IndexOf(ASCII_Przeklad_Mazovia, Asc(z))))
                        Else
                           tmp_Zamiana_Tekst &= z
                        End If
                     Next
                     Return tmp_Zamiana_Tekst
                  Case 1 ''  LatinII
                     Return tekst
                  Case 2 ''  Mazovia
                     Return tekst
               End Select
         End Select
      Else
         Return tekst
      End If
   End Function

   ''  ================================================================================================================
#End Region

   Public GenerujDokumenty_BLAD As Boolean = False
   Public JK_Progres As New JK_Bibliotekax_4.JK_Progres
   ''' <summary>
   ''' Holds every row read from the chosen CSV. Wczytaj_PLIK replaces it with a new table on each
   ''' load, and Dodaj_Vat walks its rows by column index.
   ''' </summary>
   Public _DataTable As New DataTable
   ''' <summary>
   ''' Declared without a type, so calls on it such as addNew are late-bound.
   ''' </summary>
   Private Podmioty
   ''' <summary>
   ''' Stays True until Form1_Load has finished filling the controls.
   ''' </summary>
   Public _load As Boolean = True

   ''' <summary>
   ''' Dodaj_KNT and Uzyj_KNT_Nieokreslony both overwrite this session on every call. The
   ''' counterparty object they return belongs to the session that was current when it was fetched.
   ''' </summary>
   Dim sesja_KNT As CDNBase.AdoSession
   ''' <summary>
   ''' Filled once in Form1_Load from the registry. Dodaj_KNT and Uzyj_KNT_Nieokreslony compare it
   ''' with each row's normalised column 18.
   ''' </summary>
   Private _Nip_Nieokreslony As String = ""
   Private tbl_Faktury As New ArrayList
   Private liczba_faktur As Integer = 0

   Public Sub New()
      '  ________________________________________________________________________________________________________
      ''  WYMAGANE !!!
      InitializeComponent()
      ' These texts are also the keys that Rejestr_Odczytaj uses later, so a text here must match
      ' the one used when reading it, character for character.
      JK_Module1.DGV_Par_Dodatkowe = New ArrayList
      ' Each entry is a {label, default value} pair. The default here is the placeholder NIP that
      ' routes a row to the !NIEOKREŚLONY! counterparty.
      JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", "9999999991"})
      ' Dodaj_Vat matches column 37 against the part before "#" and uses the part after it as the
      ' payment form name. With this default, "3" becomes "przelew".
      JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Mapowanie form płatności", "1#gotówka;3#przelew"})
      ' Mapping format is key#value;key#value, for example "S#1;S USŁ#4" turns sale type "S" into
      ' 1 and "S USŁ" into 4.
      JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Mapowanie rodzaju sprzedaży (1 - towary 2 - inne 3 - środki trwałe 4 - usługi 5 - środki transportu 6 - nieruchomości 7 - paliwo)", "S#1;S USŁ#4"})
      ' Zapisz_PLIK passes the literal "KB;KP" to the login call and does not read this setting.
      JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "KB;KP"})
      ' The two flags below are set before Ustal_Connection, which runs with them already in
      ' place.
      JK_Dodaj_Handler_MouseEnter_Leave(Me)
      _Wspolpraca_Z_Optima = True
      _Sprawdzac_Wersje = False
      ' Ustal_Connection reports its outcome through Me.Tag, which the next line checks.
      Ustal_Connection(Me, True)
      ' When Me.Tag is False after Ustal_Connection, End stops the whole application here.
      If Me.Tag = False Then End
      '  ________________________________________________________________________________________________
   End Sub

   Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ''  -------------------------------------------------
      JK_Status_Bar.Visible = True
      ' Writes a value built from the current time and 12345, passed twice through JK_Kr, under
      ' the key "Parametry2".
      Rejestr_Zapisz("Parametry2", Module_JK_Funkcje.JK_Kr(Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
      Me.Text = "Import VAT z csv [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"
      ''  -------------------------------------------------
      JK_OPT_Wielofirmowosc(Me)
      ''  -------------------------------------------------
      My.Application.DoEvents()
      ' Compared later with the stripped NIP from column 18, so the stored value should have no
      ' spaces or dashes.
      _Nip_Nieokreslony = Rejestr_Odczytaj("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", False).ToString.Trim
      ''  -------------------------------------------------
      ComboBox_Rejestr.DataSource = Tabela_Select("Gru_Nazwa", "CDN.Grupy", "(Gru_Typ = 2) AND (Gru_Flaga = 0 OR Gru_Flaga IS NULL)", "Gru_Nazwa", False, 0)
      ComboBox_Rejestr.DisplayMember = "Gru_Nazwa"
      ''  -------------------------------------------------
      _load = False
      TSL_Status.Visible = True
      ' The status label is cleared here and again at the end of Dodaj_Vat. Only Dodaj_Vat writes
      ' progress text into it.
      TSL_Status.Text = ""
      ''  -------------------------------------------------
   End Sub

   ''  -----------------------------------------------------------------------------------------------------------
   Public Function Dodaj_KNT(ByVal pom_tab_TraNag_row) As CDNHeal.Kontrahent
      ''  ------------------------------------------------------------------------------------
      Dim rKontrahent_KNT As CDNHeal.Kontrahent = Nothing
      ' The NIP is normalised by removing spaces and dashes, so "999-999-99 91" matches the
      ' default "9999999991".
      If RadioButton_Nieokreslony.Checked = True Or _Nip_Nieokreslony = JK_Null(pom_tab_TraNag_row(18), "").ToString.Replace(" ", "").Replace("-", "").Trim Then
         ' The placeholder path is taken either when the radio button forces it for every row, or
         ' when this row's NIP equals the configured placeholder NIP.
         Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False)
         rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
      Else
         ''  -------------------------------------------------------------------------------
         Dim tmp_NIP As String = JK_Null(pom_tab_TraNag_row(18), "").ToString.Replace(" ", "").Replace("-", "").Trim
         ''  -------------------------------------------------------------------------------
         Try

            ' A new session is opened for each created counterparty, so the Save below commits
            ' only this counterparty.
            sesja_KNT = JK_OPT_Login.CreateSession
            Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
            rKontrahent_KNT = Podmioty.addNew
            ''  -------------------------------------------------------------------
            If rKontrahent_KNT.NumerNIP.SprawdzNIP("", tmp_NIP) = 0 Then
               Form_Status_Dodaj_Opis("#PBłędny NIP: " & tmp_NIP & " !|Akronimem kontrahenta będzie: " & Now.Ticks, False)
               tmp_NIP = ""
            End If
            ''  -------------------------------------------------------------------
            If tmp_NIP <> "" Then
               rKontrahent_KNT.Akronim = tmp_NIP
               rKontrahent_KNT.NipE = tmp_NIP
               rKontrahent_KNT.Finalny = 0
            Else
               rKontrahent_KNT.Akronim = Now.Ticks
               rKontrahent_KNT.Finalny = 1
            End If
            ' The name is cut into three 50-character parts, so a 120-character name fills Nazwa1
            ' with 1-50, Nazwa2 with 51-100 and Nazwa3 with 101-120, and anything past 150
            ' characters is dropped.
            Dim tmp_Nazwa As String = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(13) & " " & pom_tab_TraNag_row(14) & "")
            ' Nazwa1 gets the same first 50 characters that Dodaj_Vat later compares with
            ' Knt_Nazwa1. This lets rows with the same name find this counterparty once it has
            ' been saved.
            rKontrahent_KNT.Nazwa1 = Mid(tmp_Nazwa, 1, 50)
            rKontrahent_KNT.Nazwa2 = Mid(tmp_Nazwa, 51, 50)
            rKontrahent_KNT.Nazwa3 = Mid(tmp_Nazwa, 101, 50)
            ''  -------------------------------------------------------------------
            rKontrahent_KNT.Adres.Ulica = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(15) & "")
            ' The postal code is copied without character conversion, unlike the street and city.
            rKontrahent_KNT.Adres.KodPocztowyZKreska = pom_tab_TraNag_row(16) & ""
            rKontrahent_KNT.Adres.Miasto = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(17) & "")
            ''  -------------------------------------------------------------------
            sesja_KNT.Save()
            Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & tmp_Nazwa & " , NIP: " & tmp_NIP, False)
            ''  -------------------------------------------------------------------
            rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & rKontrahent_KNT.Akronim & "'")
            ''  -------------------------------------------------------------------
         Catch ex As Exception
            Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(13)) & "" & " , NIP: " & tmp_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
         End Try
      End If
      ''  -------------------------------------------------------------------
      Return rKontrahent_KNT
      ''  -------------------------------------------------------------------
   End Function

   ''' <summary>
   ''' Loads the counterparty with code !NIEOKREŚLONY! and fills its name and address from the row;
   ''' this method does not call Save.
   ''' </summary>
   Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent
      sesja_KNT = JK_OPT_Login.CreateSession
      ' The rKontrahent_KNT passed in is replaced here, so its incoming value is never used.
      rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

      ''  ======================================================================
      Dim tmp_Nazwa As String
      ' NipE is only overwritten when the row's NIP differs from the configured placeholder NIP.
      If _Nip_Nieokreslony <> JK_Null(pom_tab_TraNag_row(18), "").ToString.Replace(" ", "").Replace("-", "").Trim Then rKontrahent_KNT.NipE = JK_Null(pom_tab_TraNag_row(18), "").ToString.Replace(" ", "").Replace("-", "").Trim
      ' The name, address and 50-character name split are the same as in Dodaj_KNT, so the
      ' placeholder shows this row's name and address.
      tmp_Nazwa = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(13) & " " & pom_tab_TraNag_row(14) & "")
      rKontrahent_KNT.Nazwa1 = Mid(tmp_Nazwa, 1, 50)
      rKontrahent_KNT.Nazwa2 = Mid(tmp_Nazwa, 51, 50)
      rKontrahent_KNT.Nazwa3 = Mid(tmp_Nazwa, 101, 50)
      ''  -------------------------------------------------------------------
      rKontrahent_KNT.Adres.Ulica = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(15) & "")
      ' As in Dodaj_KNT, the postal code is not converted.
      rKontrahent_KNT.Adres.KodPocztowyZKreska = pom_tab_TraNag_row(16) & ""
      rKontrahent_KNT.Adres.Miasto = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, pom_tab_TraNag_row(17) & "")
      Return rKontrahent_KNT
   End Function
   ''  -----------------------------------------------------------------------------------------------------------

   ''  ===========================================================================================================
   ''  Dodawanie VAT-OW
   Public Sub Dodaj_Vat()
      ' With no rows loaded nothing is posted and only the status label is reset.
      If _DataTable.Rows.Count > 0 Then
         ''  -----------------------------------------------------------------
         Form_Status_Dodaj_Opis(IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False)
         ''  -----------------------------------------------------------------
         Dim Form_Platnosci As String = Rejestr_Odczytaj("Mapowanie form płatności", False).ToString.Trim
         ''  -----------------------------------------------------------------
         Dim Form_tmp As String() = Form_Platnosci.Split(";") : Dim Mapowanie_Form_Platnosci As New ArrayList
         For Each tmp_tmp_Item As String In Form_tmp
            If tmp_tmp_Item.Contains("#") Then Mapowanie_Form_Platnosci.Add(New String() {tmp_tmp_Item.Split("#")(0), tmp_tmp_Item.Split("#")(1)})
         Next
         Dim Rodzaj_sprzedazy_dla_pozostalych As String = Rejestr_Odczytaj("Mapowanie rodzaju sprzedaży (1 - towary 2 - inne 3 - środki trwałe 4 - usługi 5 - środki transportu 6 - nieruchomości 7 - paliwo)", False).ToString.Trim
         ''  -----------------------------------------------------------------
         Dim Rodzaj_sprzedazy_dla_pozostalych_tmp As String() = Rodzaj_sprzedazy_dla_pozostalych.Split(";") : Dim Rodzaj_sprzedazy As New ArrayList
         For Each tmp_tmp_Item As String In Rodzaj_sprzedazy_dla_pozostalych_tmp
            ' Built the same way as the payment map. With the default "S#1;S USŁ#4", a row whose
            ' column 23 reads "S USŁ" gets sale type "4".
            If tmp_tmp_Item.Contains("#") Then Rodzaj_sprzedazy.Add(New String() {tmp_tmp_Item.Split("#")(0), tmp_tmp_Item.Split("#")(1)})
         Next
         ''  -----------------------------------------------------------------
         Dim Ile_licznik As Integer = 0
         Dim Ile As Integer = _DataTable.Rows.Count
         ' Each row has its own Try, so a failing document is logged and the loop goes on with the
         ' next one.
         For Each tmp_tmp_Item As DataRow In _DataTable.Rows
            Ile_licznik += 1
            Try
               ''  -----------------------------------
               Form_Status_Dodaj_Opis("(" & Ile_licznik & " z " & Ile & " ) Generuję zapisy vat dla kontrahenta: " & JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, tmp_tmp_Item(13)), False)
               TSL_Status.Text = "(" & Ile_licznik & " z " & Ile & " ) Generuję zapisy vat dla kontrahenta: " & JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, tmp_tmp_Item(13))
               ' DoEvents lets the form repaint between documents, because the loop runs on the UI
               ' thread.
               TS_Lewy.Refresh() : My.Application.DoEvents()
               ''  -----------------------------------
               JK_OPT_Sesja = JK_OPT_Login.CreateSession
               ''  --------------------------------------------------------------------
               Dim NewSLO As String
               Dim Element_VAT As CDNRVAT.VATElement
               ' The entry is created before the counterparty lookup. If the lookup and Dodaj_KNT
               ' both fail, the row's Catch logs the error and this entry is never saved.
               Dim vatEntry As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
               Dim tmp_Kontrahent As CDNHeal.Kontrahent
               ' Any exception from the lookup, including one for a counterparty that does not
               ' exist, leads to Dodaj_KNT. That call may create a new counterparty or return the
               ' placeholder.
               Try
                  '  -------------------------------------------------
                  If CheckBox1.Checked = False Then
                     ' Single quotes are doubled because the value is placed inside a quoted
                     ' filter literal.
                     tmp_Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nazwa1='" & Mid(JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, tmp_tmp_Item(13) & " " & tmp_tmp_Item(14) & ""), 1, 50).Replace("'", "''") & "'")
                  Else
                     ' With CheckBox1 checked, the lookup uses Knt_Nip, normalised the same way as
                     ' in Dodaj_KNT.
                     tmp_Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & JK_Null(tmp_tmp_Item(18), "").ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                  End If
               Catch ex As Exception
                  ''  Dodaj kontrahenta jesli nie ma
                  tmp_Kontrahent = Dodaj_KNT(tmp_tmp_Item)
               End Try
               '  -------------------------------------------------
               With vatEntry
                  .Podmiot = tmp_Kontrahent
                  ' NipE is copied from the counterparty, so a placeholder counterparty passes on
                  ' the NIP that Uzyj_KNT_Nieokreslony set from the row.
                  .NipE = tmp_Kontrahent.NipE
                  ' Column 5 supplies the document number, which is also part of what the
                  ' duplicate check below examines.
                  .Dokument = tmp_tmp_Item(5)
                  .Typ = 2
                  .Rejestr = ComboBox_Rejestr.Text
                  ''  -------------------------------------------------------------------------------------------
                  ' Column 3 feeds both DataZap and DataWys, column 2 feeds DataOpe; if one
                  ' assignment throws, the error goes on to the row's Catch and the entry is not
                  ' saved.
                  .DataZap = tmp_tmp_Item(3) : .DataOpe = tmp_tmp_Item(2) : .DataWys = tmp_tmp_Item(3)
                  ''  -------------------------------------------------------------------------------------------
                  ''  --  FORMA PLATNOSCI  ----------------------------------------------------------------------
                  Dim Tmp_Nazwa_Formy_Platnosci As String = "gotówka"
                  For Each Item As Object In Mapowanie_Form_Platnosci
                     ' The first pair whose key equals column 37 wins. Keys are compared as text,
                     ' without conversion or trimming.
                     If Item(0) = tmp_tmp_Item(37) Then
                        Tmp_Nazwa_Formy_Platnosci = Item(1)
                        Exit For
                     End If
                  Next
                  ' The mapped name must equal an FPl_Nazwa exactly. Otherwise Item throws, and
                  ' the row's Catch logs the error.
                  .FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Tmp_Nazwa_Formy_Platnosci & "'")
                  ''  -------------------------------------------------------------------------------------------
                  ''  --  TERMIN PLATNOSCI  ---------------------------------------------------------------------
                  ''  UWAGA:  Termin_Platnosci musi być większe od DataWys)
                  .Termin = tmp_tmp_Item(38)
                  ''  -------------------------------------------------------------------------------------------
                  ''  KOREKTA
                  .Korekta = tmp_tmp_Item(8)
                  ' KorektaDo (column 9) is only set when column 8 marks the document as a
                  ' correction.
                  If .Korekta = 1 Then .KorektaDo = tmp_tmp_Item(9)
                  ''  -------------------------------------------------------------------------------------------
                  ''  RODZAJ SPRZEDAZY DLA POZOSTALYCH
                  Dim Rodzaj_DlaPozostalych_tmp_tmp As String = 1
                  ''  ---------------------------------
                  Dim Rodzaj_DlaPozostalych As String = JK_Konwertuj_Tekst(Standard_Znakow.Mazovia, Standard_Znakow.Windows1250, tmp_tmp_Item(23))
                  For Each Item As Object In Rodzaj_sprzedazy
                     If Item(0) = Rodzaj_DlaPozostalych Then
                        Rodzaj_DlaPozostalych_tmp_tmp = Item(1)
                        Exit For
                     End If
                  Next
                  ''  -------------------------------------------------------------------------------------------
                  '' DLA POZOSTALYCH
                  If JK_Null(tmp_tmp_Item(62), 0) <> 0 Then
                     Element_VAT = .Elementy.AddNew()
                     Element_VAT.Stawka = tmp_tmp_Item(61)
                     Element_VAT.Odliczenia = 1
                     Element_VAT.RodzajZakupu = Rodzaj_DlaPozostalych_tmp_tmp
                     Element_VAT.Netto = tmp_tmp_Item(62)
                     Element_VAT.VAT = tmp_tmp_Item(63)
                  End If
                  If JK_Null(tmp_tmp_Item(65), 0) <> 0 Then
                     Element_VAT = .Elementy.AddNew()
                     Element_VAT.Stawka = tmp_tmp_Item(64)
                     Element_VAT.Odliczenia = 1
                     Element_VAT.RodzajZakupu = Rodzaj_DlaPozostalych_tmp_tmp
                     Element_VAT.Netto = tmp_tmp_Item(65)
                     Element_VAT.VAT = tmp_tmp_Item(66)
                  End If
                  If JK_Null(tmp_tmp_Item(68), 0) <> 0 Then
                     Element_VAT = .Elementy.AddNew()
                     Element_VAT.Stawka = tmp_tmp_Item(67)
                     Element_VAT.Odliczenia = 1
                     Element_VAT.RodzajZakupu = Rodzaj_DlaPozostalych_tmp_tmp
                     Element_VAT.Netto = tmp_tmp_Item(68)
                     Element_VAT.VAT = tmp_tmp_Item(69)
                  End If
                  If JK_Null(tmp_tmp_Item(71), 0) <> 0 Then
                     Element_VAT = .Elementy.AddNew()
                     Element_VAT.Stawka = tmp_tmp_Item(70)
                     Element_VAT.Odliczenia = 1
                     Element_VAT.RodzajZakupu = Rodzaj_DlaPozostalych_tmp_tmp
                     Element_VAT.Netto = tmp_tmp_Item(71)
                     Element_VAT.VAT = tmp_tmp_Item(72)
                  End If
                  ''  ----------------------------------------------------
                  NewSLO = vatEntry.SprawdzDuplikatVATEx(0)
                  ' A duplicate is logged and the entry is left unsaved. The loop still moves on
                  ' to the next row.
                  If NewSLO = "" Then JK_OPT_Sesja.Save() Else Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & NewSLO, False)
               End With
               ''  ===========================================================================================================
            Catch ex As Exception
               ' The inner exception's message is appended when present, since COM errors may
               ' carry the useful text there.
               If IsNothing(ex.InnerException) = False Then
                  Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
               Else
                  Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False)
               End If
            End Try
         Next
         ' The demo limit itself is applied when reading the file (TOP 10). This line only reports
         ' it.
         If _Czy_Wersja_Demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False)
         ' Called once after all rows, not per document.
         Wylogowanie()
         ''  -----------------------------------------------------------------------------------------------------------
         My.Application.DoEvents()
      End If
      TSL_Status.Visible = True : TSL_Status.Text = ""
   End Sub

#Region "Pomocnicze funkcje"
   Private Sub Wczytaj_PLIK()
      ''  ---------------------------------------------------------------------------
      Button_Zapisz.Text = "Rozpocznij import"
      ' Clearing the table and disabling the button first means a cancelled or failed load leaves
      ' nothing to import.
      _DataTable = New DataTable
      Button_Zapisz.Enabled = False
      OpenFileDialog1.Filter = "Plik CSV|*.csv"
      ' The file name is set to "*.csv" before the dialog opens. If the user cancels, the name
      ' stays "*.csv" and the If below skips loading.
      OpenFileDialog1.FileName = "*.csv"
      OpenFileDialog1.ShowDialog()
      Me.Refresh()
      tbl_Faktury = New ArrayList
      ''  -------------------------------------------------
      If Me.OpenFileDialog1.FileName <> "*.csv" Then
         JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
         Try
            ''  ------------------------------------------------------------------------
            Dim JetConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;" &
                  "Data Source=" & OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""Text;" &
                  "HDR=Yes;IMEX=1;" &
                  "FORMAT=CSVDelimited"""
            ''  ------------------------------------------------------------------------
            Using JetConn As New System.Data.OleDb.OleDbConnection(JetConnStr)
               JetConn.Open()
               ''  ------------------------------------------------------------------------
               Dim Polecenie = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & OpenFileDialog1.SafeFileName & "]"
               ''  ------------------------------------------------------------------------
               Using JetComm As New System.Data.OleDb.OleDbCommand(Polecenie, JetConn), JetDA As New System.Data.OleDb.OleDbDataAdapter(JetComm)
                  ' Dodaj_Vat reads columns by position, so the column order in the CSV matters
                  ' more than the header names.
                  JetDA.Fill(_DataTable)
               End Using
            End Using
            ' The import button is only enabled after a successful read.
            Button_Zapisz.Enabled = True
         Catch ex As Exception
            JK_Progres_Ukryj(JK_Progres)
            JK_Komunikat(0, 1, "Błąd", ex.Message, "", 0, "", "", True, -1, DialogResult.OK)
         End Try
         JK_Progres_Ukryj(JK_Progres)
      End If
   End Sub

   Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
      Wczytaj_PLIK()
   End Sub

   Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
      Zapisz_PLIK()
   End Sub

   Private Sub Zapisz_PLIK()
      ' Posting runs only after a successful login requiring modules KB and KP; the button is then
      ' disabled until a file is loaded again.
      If JK_CDN_LogowanieAutomatyczne("KB;KP", ComboBox_Bazy_Wielofirmowosc) Then
         Dodaj_Vat()
         ' The button is disabled even when some rows failed, so a second run needs the file to be
         ' loaded again.
         Button_Zapisz.Enabled = False
      End If
   End Sub
#End Region

   ''' <summary>
   ''' With a licence version above 1, choosing a company reconnects to the database named after the
   ''' first ";" in the combo text and reloads the register list, so "Firma;CDN_Firma" opens catalog
   ''' CDN_Firma; text without ";" makes dim_tmp(1) throw.
   ''' </summary>
   Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
      ''  ------------------------------------------------
      If _Licencja_WersjaNr > 1 Then
         ''  ------------------------------------------------------------------------------------------------------------------
         Dim dim_tmp As String() = ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
         ''  ------------------------------------------------------------------------
         Dim _SqlConnection As New System.Data.SqlClient.SqlConnection("Data Source=" & _Serwer & ";" & "Initial Catalog=" & dim_tmp(1) & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";" & "password=" & _Serwer_Haslo).ToString)
         ''  ------------------------------------------------------------------------
         _SqlConnection.Open()
         ' Closes the connection behind the shared command before a new command bound to the new
         ' connection replaces it.
         Tabela_WykonajPolecenie_Baza_Command.Connection.Close()
         Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand
         Tabela_WykonajPolecenie_Baza_Command.Connection = _SqlConnection
         ' Timeout is in seconds.
         Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
         Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
         ''  ------------------------------------------------------------------------
         My.Application.DoEvents()
         ' The register list is rebuilt after the command has been rebound to the new connection.
         ComboBox_Rejestr.DataSource = Tabela_Select("Gru_Nazwa", "CDN.Grupy", "(Gru_Typ = 2) AND (Gru_Flaga = 0 OR Gru_Flaga IS NULL)", "Gru_Nazwa", False, 0)
         ComboBox_Rejestr.DisplayMember = "Gru_Nazwa"
         ''  ------------------------------------------------------------------------
         My.Application.DoEvents()
         ''  ------------------------------------------------------------------------
      End If
   End Sub
End Class
