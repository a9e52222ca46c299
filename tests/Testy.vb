Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports JK_Bibliotekax_4
Imports JK_ImportVAT_csv
Imports Xunit

''  Testy przez Form1 tak, jak dziala w programie, na stand-inie SQL Servera uruchomionym w tym procesie
Public Class Testy
   ''' <summary>
   ''' The shared constructor runs once, before the first test of the class. CDN_DANE is pointed at
   ''' a new temp folder named with a fresh GUID, and it is set before Program.Uruchom runs so the
   ''' variable is already in place when Uruchom reads the environment.
   ''' </summary>
   Shared Sub New()
      Environment.SetEnvironmentVariable("CDN_DANE", Path.Combine(Path.GetTempPath, "cdn_dane_" & Guid.NewGuid.ToString("N")))
      Program.Uruchom()
   End Sub

   ''  Form1: konstruktor i Show (Form1_Load), potem akcja testu - wszystko na jednym watku okien
   Private Sub Z_Form1(ByVal _Akcja As Action(Of Form1))
      ' An exception thrown on the window thread would not fail the test, so it is kept here and
      ' rethrown on the test thread after Join.
      Dim Blad As Exception = Nothing
      ' The form, its dialogs and the test action all run on one dedicated thread. IsBackground
      ' lets the process end even if this thread stays blocked after the Join timeout.
      Dim Watek As New Thread(Sub()
                                 Try
                                    Using f As New Form1
                                       f.Show()
                                       ' DoEvents lets messages queued by Show, including the Load
                                       ' handling, be processed before the test action starts.
                                       Application.DoEvents()
                                       _Akcja(f)
                                    End Using
                                 Catch ex As Exception
                                    Blad = ex
                                 Finally
                                    ' Form_Status is disposed in Finally, so this happens whether
                                    ' the action passed or threw.
                                    If Form_Status IsNot Nothing Then Form_Status.Dispose()
                                 End Try
                              End Sub) With {.IsBackground = True}
      ' The apartment state must be set before Start, because WinForms windows and file dialogs
      ' need an STA thread.
      Watek.SetApartmentState(ApartmentState.STA)
      Watek.Start()
      ' If a modal window opens and no Odpowiedz is there to close it, the thread never ends. This
      ' assertion then fails after 60 seconds instead of leaving the test run hanging.
      Assert.True(Watek.Join(60000), "Form1 czeka na nieoczekiwane okno (komunikat?)")
      ' ExceptionDispatchInfo rethrows the captured exception with its original stack trace from
      ' the window thread.
      If Blad IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Blad).Throw()
   End Sub

   ''  Okno modalne otwarte przez _Klik obsluguje _Odpowiedz (Timer dziala w petli okna modalnego)
   Private Sub Odpowiedz(ByVal _Klik As Action, ByVal _Odpowiedz As Action)
      ' A Windows.Forms.Timer ticks through the message loop of its thread. While _Klik is blocked
      ' in the modal window's own loop, that loop still delivers the tick. The 300 ms delay gives
      ' the window time to open.
      Dim Zegar As New Windows.Forms.Timer With {.Interval = 300}
      AddHandler Zegar.Tick, Sub()
                                ' The timer is stopped first, so the answer runs only once and
                                ' cannot fire again inside loops started by _Odpowiedz.
                                Zegar.Stop()
                                _Odpowiedz()
                             End Sub
      Zegar.Start()
      ' _Klik returns only after the modal window is closed, which is why the timer has to be
      ' started before it.
      _Klik()
   End Sub

   ''  Button_Wczytaj i odpowiedz w oknie wyboru pliku: plik albo Anuluj (Nothing)
   Private Sub Wczytaj(ByVal f As Form1, ByVal _Plik As String)
      ' OpenFileDialog1 is not public on Form1, so it is read by reflection as a non-public
      ' instance property.
      Dim Dialog = GetType(Form1).GetProperty("OpenFileDialog1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
      ' Pole reads a non-public instance field, declared on FileDialog, by name. Each name used
      ' below must exist on the FileDialog of the runtime in use.
      Dim Pole = Function(_Nazwa As String) GetType(FileDialog).GetField(_Nazwa, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialog)
      Odpowiedz(AddressOf f.Button_Wczytaj.PerformClick, Sub()
                                                            ' Passing Nothing presses Cancel. The loading test
                                                            ' uses this to check that a cancelled load disables
                                                            ' Button_Zapisz.
                                                            If _Plik Is Nothing Then
                                                               Pole("cancelButton").PerformClick()
                                                            Else
                                                               Pole("fileNameComboBox").Text = _Plik
                                                               Pole("openSaveButton").PerformClick()
                                                            End If
                                                         End Sub)
   End Sub

   ''  Znaki Mazovii zapisane w pliku czytanym w stronie 1250
   Private Function Mazovia(ByVal _Tekst As String) As String
      ' Polskie and Kody are parallel lists of 18 entries each: the letter at index i is replaced
      ' by byte Kody(i).
      Dim Polskie = "ĄĆĘŁŃÓŚŹŻąćęłńóśźż", Kody = {143, 149, 144, 156, 165, 163, 152, 160, 161, 134, 141, 145, 146, 164, 162, 158, 166, 167}
      ' Each listed letter becomes the character that its byte decodes to in code page 1250. When
      ' Plik writes the text back in code page 1250, the file holds exactly the Kody bytes. Other
      ' characters pass through unchanged, so in "Zakład" only ł is replaced.
      Return String.Concat(_Tekst.Select(Function(z) If(Polskie.Contains(z), Encoding.GetEncoding(1250).GetString({CByte(Kody(Polskie.IndexOf(z)))}), z.ToString)))
   End Function

   ''  Wiersz JPK_VAT (73 kolumny): dokument, nazwa (13, 14), NIP (18), rodzaj sprzedazy (23), forma platnosci (37), stawki
   Private Function Wiersz(ByVal _Dokument As String, ByVal _Nazwa As String, ByVal _Nazwa2 As String, ByVal _NIP As String, ByVal _Rodzaj As String, ByVal _Platnosc As String, ByVal ParamArray _Stawki As String()) As String
      ' Pola(72) declares 73 elements, indices 0 to 72, which match the header columns K0 to K72.
      Dim Pola(72) As String
      Pola(2) = "2026-11-30" : Pola(3) = "2026-12-01" : Pola(5) = _Dokument : Pola(8) = "0" : Pola(13) = Mazovia(_Nazwa) : Pola(14) = Mazovia(_Nazwa2)
      Pola(15) = Mazovia("Łąkowa 5") : Pola(16) = "00-001" : Pola(17) = "Łódź" : Pola(18) = _NIP : Pola(23) = Mazovia(_Rodzaj) : Pola(37) = _Platnosc : Pola(38) = "2026-12-15"
      ' The rates are copied starting at index 61. For example, "23", "100,00", "23,00" land in
      ' 61, 62 and 63, and the loading test reads "100,00" back from column 62. Six values fill 61
      ' to 66.
      _Stawki.CopyTo(Pola, 61)
      ' Fields left as Nothing compare equal to "" in VB and are written with no quotes. Non-empty
      ' fields are quoted, with inner quotes doubled. The loading test expects an empty column 14
      ' to come back as DBNull.
      Return String.Join(",", Pola.Select(Function(p) If(p = "", "", """" & p.Replace("""", """""") & """")))
   End Function

   Private Function Plik(ByVal ParamArray _Wiersze As String()) As String
      Dim Sciezka = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".csv")
      ' The header row K0 to K72 comes first, then the rows, all in code page 1250. Each call gets
      ' a new GUID file name.
      File.WriteAllLines(Sciezka, {String.Join(",", Enumerable.Range(0, 73).Select(Function(i) "K" & i))}.Concat(_Wiersze), Encoding.GetEncoding(1250))
      Return Sciezka
   End Function

   Private Function Tabela(ByVal _Nazwa As String) As DataRow()
      Return Tabela_Select("*", _Nazwa, "", "", False, 0).Rows.Cast(Of DataRow).ToArray
   End Function

   Private Function Zapis(ByVal _Dokument As String) As DataRow
      ' Single throws if zero rows or more than one row match, so every call to Zapis also checks
      ' that exactly one VAT record exists for the document.
      Return Tabela("CDN.VatNag").Single(Function(r) r("VaN_Dokument") = _Dokument)
   End Function

   ''  ---------------------------------------------------------------------------------------------------
   <Fact>
   Public Sub Start_pokazuje_firme_z_konfiguracji_i_rejestry_sprzedazy()
      Z_Form1(Sub(f)
                 Dim Rejestry As ComboBox = f.Controls("ComboBox_Rejestr")
                 Assert.Equal({"SPRZEDAŻ", "SPRZEDAŻ UE"}, Rejestry.Items.Cast(Of Object).Select(Function(i) Rejestry.GetItemText(i)))
                 Assert.Equal({"Demo;CDN_Demo"}, f.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
                 Assert.Equal("Demo;CDN_Demo", f.ComboBox_Bazy_Wielofirmowosc.Text)
                 Assert.Equal("Import VAT z csv [DEMO ver.1.0.0.0]", f.Text)
              End Sub)
   End Sub

   <Fact>
   Public Sub Wczytanie_bierze_10_wierszy_w_DEMO_a_anulowanie_blokuje_import()
      ' Twelve rows are written, but the test expects only 10 after loading.
      Dim Sciezka = Plik(Enumerable.Range(1, 12).Select(Function(i) Wiersz("FV/W" & i, "Zakład", "", "5260250274", "S", "1", "23", "100,00", "23,00")).ToArray)
      Z_Form1(Sub(f)
                 Wczytaj(f, Sciezka)
                 Assert.Equal(10, f._DataTable.Rows.Count)
                 Assert.Equal("K72", f._DataTable.Columns(72).ColumnName)
                 Assert.Equal("FV/W1", f._DataTable.Rows(0)(5))
                 Assert.Equal("100,00", f._DataTable.Rows(0)(62))
                 ' Column 13 holds the Mazovia bytes written by Wiersz, and converting them to
                 ' Windows1250 gives back the original name.
                 Assert.Equal("Zakład", f.JK_Konwertuj_Tekst(Form1.Standard_Znakow.Mazovia, Form1.Standard_Znakow.Windows1250, f._DataTable.Rows(0)(13)))
                 Assert.IsType(Of DBNull)(f._DataTable.Rows(0)(14))
                 Assert.True(f.Button_Zapisz.Enabled)
                 ' Cancelling the second load, after a successful first one, must disable saving
                 ' again.
                 Wczytaj(f, Nothing)
                 Assert.False(f.Button_Zapisz.Enabled)
              End Sub)
   End Sub

   <Fact>
   Public Sub Import_zaklada_kontrahentow_i_zapisy_VAT_a_drugi_import_wykrywa_duplikaty()
      ' The four rows cover a NIP with dashes for an existing contractor, a new valid NIP, an
      ' invalid NIP, and NIP 999-999-99 91.
      Dim Sciezka = Plik(Wiersz("FV/1", "Inna nazwa", "", "526-025-02 74", "S USŁ", "3", "23", "1000,50", "230,12", "8", "100,00", "8,00"),
                         Wiersz("FV/2", "Zakład Usług", "Nowak", "1234563218", "S", "1", "23", "200,00", "46,00"),
                         Wiersz("FV/3", "Błędny", "NIP", "1234567890", "S", "1", "23", "300,00", "69,00"),
                         Wiersz("FV/4", "Józef", "Żółw", "999-999-99 91", "S", "1", "23", "400,00", "92,00"))
      Z_Form1(Sub(f)
                 Wczytaj(f, Sciezka)
                 f.Button_Zapisz.PerformClick()
                 Dim Kontrahenci = Tabela("CDN.Kontrahenci")
                 ''  istniejacy kontrahent po NIP-ie z kreskami; przelew; "S USŁ" -> 4; dwie stawki
                 Dim FV1 = Zapis("FV/1")
                 Assert.Equal("Alfa Sp. z o.o.", FV1("VaN_KntNazwa"))
                 Assert.Equal("2", FV1("VaN_FPlId"))
                 Assert.Equal("2026-12-01", FV1("VaN_DataZap"))
                 Dim Elementy = Tabela("CDN.VatTab").Where(Function(r) r("VaT_VaNID") = FV1("VaN_VaNID")).ToArray
                 ' Net amounts are read back in invariant form, so "1000,50" from the file
                 ' compares as "1000.5".
                 Assert.Equal({"1000.5", "100"}, Elementy.Select(Function(r) r("VaT_Netto").ToString))
                 Assert.All(Elementy, Sub(r) Assert.Equal("4", r("VaT_RodzajZakupu")))
                 ''  nowy kontrahent z poprawnym NIP-em: akronim = NIP, nazwa z Mazovii
                 Dim Nowy = Kontrahenci.Single(Function(r) r("Knt_Kod") = "1234563218")
                 Assert.Equal({"Zakład Usług Nowak", "0"}, {Nowy("Knt_Nazwa1"), Nowy("Knt_Finalny")})
                 Assert.Equal(Nowy("Knt_KntId"), Zapis("FV/2")("VaN_PodID"))
                 ''  bledny NIP: finalny, akronim z Ticks, opis w logu
                 Dim Bledny = Kontrahenci.Single(Function(r) r("Knt_KntId") = Zapis("FV/3")("VaN_PodID"))
                 Assert.Equal({"Błędny NIP", "1"}, {Bledny("Knt_Nazwa1"), Bledny("Knt_Finalny")})
                 Assert.Matches("^\d+$", Bledny("Knt_Kod"))
                 Assert.Contains("Błędny NIP: 1234567890", RTB_Status.Text)
                 ''  NIP zastepczy: !NIEOKREŚLONY! z nazwa z wiersza na zapisie, sam kontrahent bez zmian
                 Dim FV4 = Zapis("FV/4")
                 Assert.Equal({"1", "Józef Żółw"}, {FV4("VaN_PodID"), FV4("VaN_KntNazwa")})
                 Assert.Equal("!NIEOKREŚLONY!", Kontrahenci.Single(Function(r) r("Knt_KntId") = "1")("Knt_Nazwa1"))
                 ''  drugi import tego samego pliku
                 Wczytaj(f, Sciezka)
                 f.Button_Zapisz.PerformClick()
                 ' After the second import, each of these documents must still have exactly one
                 ' record (checked by Single inside Zapis), and the log must name the duplicate.
                 For Each Dokument In {"FV/1", "FV/2", "FV/4"}
                    Zapis(Dokument)
                    Assert.Contains("duplikacja z dokumentem(ami): " & Dokument, RTB_Status.Text)
                 Next
              End Sub)
   End Sub

   <Fact>
   Public Sub Mapowanie_platnosci_z_opcji_dziala_w_imporcie_a_bledny_wiersz_nie_zatrzymuje_reszty()
      Dim Sciezka = Plik(Wiersz("FV/O1", "Alfa", "", "5260250274", "S", "3", "23", "10,00", "2,30"),
                         Wiersz("FV/O2", "Alfa", "", "5260250274", "S", "5", "23", "20,00", "4,60"),
                         Wiersz("FV/O3", "Alfa", "", "5260250274", "S", "3", "23", "30,00", "6,90"))
      Z_Form1(Sub(f)
                 Try
                    Odpowiedz(AddressOf f.TSB_Opcje.PerformClick, Sub()
                                                                     Dim Parametry = f._Form_Opcje.DGV_Parametry
                                                                     ' The mapping option is changed through the Options
                                                                     ' window. After saving, form 3 in FV/O1 and FV/O3
                                                                     ' gives FPlId 1. FV/O2, with form 5, produces an
                                                                     ' error and is not saved, yet FV/O3 after it is
                                                                     ' still imported.
                                                                     Parametry.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells(0).Value = "Mapowanie form płatności").Cells(1).Value = "3#gotówka;5#karta"
                                                                     f._Form_Opcje.Button_Zapisz.PerformClick()
                                                                  End Sub)
                    Wczytaj(f, Sciezka)
                    f.Button_Zapisz.PerformClick()
                    Assert.Equal("1", Zapis("FV/O1")("VaN_FPlId"))
                    Assert.DoesNotContain(Tabela("CDN.VatNag"), Function(r) r("VaN_Dokument") = "FV/O2")
                    Assert.Contains("Błąd generowania zapisu VAT!", RTB_Status.Text)
                    Assert.Equal("1", Zapis("FV/O3")("VaN_FPlId"))
                 Finally
                    ' Finally writes the mapping option back even when an assertion fails, because
                    ' the option outlives this test and other tests in the same process read it.
                    Rejestr_Zapisz("Mapowanie form płatności", "1#gotówka;3#przelew", False)
                 End Try
              End Sub)
   End Sub
End Class
