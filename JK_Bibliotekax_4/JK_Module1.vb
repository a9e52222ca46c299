Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.Win32

Public Module JK_Module1
   ''  Parametry dodatkowe programu: {tekst (klucz w rejestrze), wartosc domyslna}
   Public DGV_Par_Dodatkowe As New ArrayList
   Public _Wspolpraca_Z_Optima As Boolean = False
   Public _Sprawdzac_Wersje As Boolean = True
   ''  Licencja - stan bez licencji
   Public _Czy_Wersja_Demo As Boolean = True
   Public _Licencja_Wersja As String = "DEMO"
   ''' <summary>
   ''' JK_OPT_Wielofirmowosc lists every company only when this is above 1; at 1 it lists just the
   ''' App.config company.
   ''' </summary>
   Public _Licencja_WersjaNr As Integer = 1
   ''  Polaczenie z baza firmy (App.config)
   Public _Serwer, _Serwer_User, _Serwer_Haslo, _Baza As String
   Public _Serwer_Integrated_Security As Boolean
   ''' <summary>
   ''' Set only by a successful Ustal_Connection; Tabela_Select overwrites its CommandText on every
   ''' call, so Ustal_Connection must succeed before the first query.
   ''' </summary>
   Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand
   ''  Optima
   Public JK_OPT_Login As CDNBase.Login
   Public JK_OPT_Sesja As CDNBase.AdoSession
   ''  Okno opisu statusu
   Public Form_Status As Form
   Public RTB_Status As RichTextBox

   ''  ---------------------------------------------------------------------------------------------------
   Public Function Polaczenie_Tekst(ByVal _Katalog As String) As String
      ' Example: _Serwer "SRV", katalog "Firma", integrated security on gives "Data
      ' Source=SRV;Initial Catalog=Firma;Integrated Security=True"; with it off the tail is "user
      ' id=" and "password=" with _Serwer_User and _Serwer_Haslo.
      Return "Data Source=" & _Serwer & ";" & "Initial Catalog=" & _Katalog & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";" & "password=" & _Serwer_Haslo).ToString
   End Function

   ''' <summary>
   ''' Czyta App.config i otwiera polaczenie z baza firmy; _Form.Tag = True, a przy bledzie komunikat i False.
   ''' </summary>
   Public Sub Ustal_Connection(ByVal _Form As Form, ByVal _Komunikat As Boolean)
      Dim Ustawienia = ConfigurationManager.AppSettings
      _Serwer = Ustawienia("Serwer") : _Baza = Ustawienia("Baza")
      _Serwer_User = Ustawienia("Serwer_User") : _Serwer_Haslo = Ustawienia("Serwer_Haslo")
      ' This runs before the Try, so a setting CBool cannot convert throws to the caller and
      ' leaves _Form.Tag unchanged.
      _Serwer_Integrated_Security = CBool(Ustawienia("Serwer_Integrated_Security"))
      Try
         ' The connection is left open and is held by the shared command, so later Tabela_Select
         ' calls run on it without reopening.
         Dim _SqlConnection As New SqlConnection(Polaczenie_Tekst(_Baza))
         _SqlConnection.Open()
         Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {.Connection = _SqlConnection, .CommandType = CommandType.Text}
         ' The Sub returns nothing; the outcome is carried in _Form.Tag as a Boolean for the
         ' caller to test.
         _Form.Tag = True
      Catch ex As Exception
         ' With _Komunikat False the failure is silent, but Tag is still set to False.
         If _Komunikat Then JK_Komunikat(0, 1, "Błąd połączenia z bazą", ex.Message, "", 0, "", "", True, -1, DialogResult.OK)
         _Form.Tag = False
      End Try
   End Sub

   Public Function Tabela_Select(ByVal _Kolumny As String, ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Distinct As Boolean, ByVal _Timeout As Integer) As DataTable
      Dim Tabela As New DataTable
      ' The parts are joined verbatim, so callers must pass valid SQL. Example: ("Knt_Kod",
      ' "CDN.Kontrahenci", "Knt_Finalny=1", "Knt_Kod", True, 0) gives "SELECT DISTINCT Knt_Kod
      ' FROM CDN.Kontrahenci WHERE Knt_Finalny=1 ORDER BY Knt_Kod"; an empty condition or sort
      ' leaves out its clause.
      Tabela_WykonajPolecenie_Baza_Command.CommandText = "SELECT " & IIf(_Distinct, "DISTINCT ", "") & _Kolumny & " FROM " & _Tabela & IIf(_Warunek = "", "", " WHERE " & _Warunek) & IIf(_Sortowanie = "", "", " ORDER BY " & _Sortowanie)
      ' The command is shared, so a timeout set by one call stays in force for later calls that
      ' pass 0 or less.
      If _Timeout > 0 Then Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = _Timeout
      ' Fill leaves an already open connection open, so the shared connection survives each query.
      Using Adapter As New SqlDataAdapter(Tabela_WykonajPolecenie_Baza_Command)
         Adapter.Fill(Tabela)
      End Using
      Return Tabela
   End Function

   ''' <summary>
   ''' Firmy z CDN.Bazy (katalog CDN_KNF_Konfiguracja) jako "Baz_Nazwa;Baz_NazwaBazy" w ComboBox_Bazy_Wielofirmowosc:
   ''' wszystkie przy licencji powyzej 1, inaczej tylko firma z App.config; ta firma zaznaczona.
   ''' </summary>
   Public Sub JK_OPT_Wielofirmowosc(ByVal _Form As Form)
      ' Controls("...") looks only at the form's direct children, so the combo must sit directly
      ' on _Form.
      Dim Combo As ComboBox = _Form.Controls("ComboBox_Bazy_Wielofirmowosc")
      Dim Bazy As New DataTable
      ' A separate connection to the configuration catalog, with the same server and credentials;
      ' the adapter opens and closes it itself.
      Using Adapter As New SqlDataAdapter("SELECT Baz_Nazwa, Baz_NazwaBazy FROM CDN.Bazy ORDER BY Baz_Nazwa", Polaczenie_Tekst("CDN_KNF_Konfiguracja"))
         Adapter.Fill(Bazy)
      End Using
      Combo.Items.Clear()
      For Each Baza As DataRow In Bazy.Rows
         ' Example: licence 1, rows "A";"a_db" and "B";"b_db", _Baza "b_db" gives only "B;b_db" in
         ' the list.
         If _Licencja_WersjaNr > 1 Or Baza(1) = _Baza Then Combo.Items.Add(Baza(0) & ";" & Baza(1))
         ' Any row matching _Baza has just been added by the line above, so Count - 1 is its
         ' index; if none matches, SelectedIndex stays -1 after Clear.
         If Baza(1) = _Baza Then Combo.SelectedIndex = Combo.Items.Count - 1
      Next
   End Sub

   ''  ---------------------------------------------------------------------------------------------------
   ''  Rejestr: HKCU\Software\JK\<program>, albo wspolny klucz HKCU\Software\JK
   Private Function Rejestr_Klucz(ByVal _Wspolny As Boolean) As RegistryKey
      ' CreateSubKey opens the key for writing and creates it if missing; with _Wspolny False and
      ' product name "X" the path is Software\JK\X.
      Return Registry.CurrentUser.CreateSubKey("Software\JK" & IIf(_Wspolny, "", "\" & Application.ProductName))
   End Function

   Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As Object, ByVal _Wspolny As Boolean)
      Using Klucz = Rejestr_Klucz(_Wspolny)
         Klucz.SetValue(_Nazwa, _Wartosc)
      End Using
   End Sub

   ''' <summary>
   ''' Wartosc z rejestru, a gdy jej nie ma - domyslna wartosc parametru z DGV_Par_Dodatkowe (albo "").
   ''' </summary>
   Public Function Rejestr_Odczytaj(ByVal _Nazwa As String, ByVal _Wspolny As Boolean) As Object
      Dim Domyslna As Object = ""
      ' The loop does not stop at the first match, so with duplicate names the last entry's
      ' default wins.
      For Each Parametr As String() In DGV_Par_Dodatkowe
         If Parametr(0) = _Nazwa Then Domyslna = Parametr(1)
      Next
      Using Klucz = Rejestr_Klucz(_Wspolny)
         ' The default is returned only when the value name is absent; the Return inside Using
         ' still disposes the key.
         Return Klucz.GetValue(_Nazwa, Domyslna)
      End Using
   End Function

   ''  ---------------------------------------------------------------------------------------------------
   Public Function JK_Komunikat(ByVal _Typ As Integer, ByVal _Ikona As Integer, ByVal _Tytul As String, ByVal _Tekst As String,
                                ByVal _Tekst2 As String, ByVal _Par1 As Integer, ByVal _Par2 As String, ByVal _Par3 As String,
                                ByVal _Modalny As Boolean, ByVal _Czas As Integer, ByVal _Domyslny As DialogResult) As DialogResult
      ' The box always has a single OK button; _Ikona 1 gives the error icon and any other value
      ' the information icon.
      Return MessageBox.Show(_Tekst, _Tytul, MessageBoxButtons.OK, IIf(_Ikona = 1, MessageBoxIcon.Error, MessageBoxIcon.Information))
   End Function

   ''' <summary>
   ''' Dopisuje linie do okna statusu obok formatki: "#C" na czerwono, "#P" na niebiesko, "|" nowa linia.
   ''' </summary>
   Public Sub Form_Status_Dodaj_Opis(ByVal _Opis As String, ByVal _Wyczysc As Boolean)
      ' Closing a shown form disposes it, so the next call builds a new window with empty text.
      If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
         RTB_Status = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
         Form_Status = New Form With {.Text = "Status", .StartPosition = FormStartPosition.Manual, .Size = New Size(500, 400)}
         Form_Status.Controls.Add(RTB_Status)
         ' The window is placed against the right edge of the first form in OpenForms, level with
         ' its top.
         If Application.OpenForms.Count > 0 Then Form_Status.Location = New Point(Application.OpenForms(0).Right, Application.OpenForms(0).Top)
         Form_Status.Show()
      End If
      If _Wyczysc Then RTB_Status.Clear()
      ' Moving the caret to the end makes the colour and SelectedText below append instead of
      ' replacing a selection.
      RTB_Status.SelectionStart = RTB_Status.TextLength
      ' Example: "#CBłąd|linia" is written in red as "Błąd" and "linia" on two lines; the prefix
      ' match is case-sensitive.
      RTB_Status.SelectionColor = IIf(_Opis.StartsWith("#C"), Color.Red, IIf(_Opis.StartsWith("#P"), Color.Blue, Color.Black))
      If _Opis.StartsWith("#C") Or _Opis.StartsWith("#P") Then _Opis = _Opis.Substring(2)
      RTB_Status.SelectedText = _Opis.Replace("|", vbNewLine) & vbNewLine
      RTB_Status.ScrollToCaret()
   End Sub

   Public Sub JK_Progres_Pokaz_Center_Form(ByVal _Form As Form, ByVal _Progres As JK_Progres)
      ' Integer division centres the window: on an 800 wide form a 300 wide window is offset (800
      ' - 300) \ 2 = 250.
      _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
      ' Show with an owner keeps the window above the form without making it modal; Refresh paints
      ' it before the caller's work continues on the same thread.
      _Progres.Show(_Form)
      _Progres.Refresh()
   End Sub

   Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progres)
      ' Hide rather than Close, so the same JK_Progres can be shown again.
      _Progres.Hide()
   End Sub

   ''  ---------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Podswietla przyciski formatki (niebieska ramka FlatAppearance) gdy jest nad nimi mysz.
   ''' </summary>
   Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _Form As Form)
      ' Only direct children are scanned; each call adds another pair of handlers to every button.
      For Each Kontrolka As Control In _Form.Controls
         If TypeOf Kontrolka Is Button Then
            ' sender is Object, so FlatStyle is set by late binding on the button.
            AddHandler Kontrolka.MouseEnter, Sub(sender, e) sender.FlatStyle = FlatStyle.Flat
            AddHandler Kontrolka.MouseLeave, Sub(sender, e) sender.FlatStyle = FlatStyle.Standard
         End If
      Next
   End Sub

   ''  ---------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Logowanie do Optimy operatorem z App.config do firmy wybranej w _Combo ("Baz_Nazwa;Baz_NazwaBazy"),
   ''' z modulami z parametru (gdy pusty - z _Moduly); ustawia JK_OPT_Login.
   ''' </summary>
   Public Function JK_CDN_LogowanieAutomatyczne(ByVal _Moduly As String, ByVal _Combo As ComboBox) As Boolean
      ' The value name is the whole bracketed text, read from the program's key; its default comes
      ' from a DGV_Par_Dodatkowe entry of that name, else "", and whitespace alone counts as
      ' empty.
      Dim Moduly As String = Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False).ToString.Trim
      If Moduly = "" Then Moduly = _Moduly
      Try
         ' The company is the text before the first ";", e.g. "Firma A;firma_a" gives "Firma A";
         ' if the constructor throws, JK_OPT_Login keeps its previous value.
         JK_OPT_Login = New CDNBase.Login(ConfigurationManager.AppSettings("Operator"), ConfigurationManager.AppSettings("Operator_Haslo"), _Combo.Text.Split(";")(0), Moduly)
         Return True
      Catch ex As Exception
         JK_Komunikat(0, 1, "Błąd logowania do Optimy", ex.Message, "", 0, "", "", True, -1, DialogResult.OK)
         Return False
      End Try
   End Function

   Public Sub Wylogowanie()
      ' Only the two references are cleared; a later JK_CDN_LogowanieAutomatyczne sets
      ' JK_OPT_Login again.
      JK_OPT_Sesja = Nothing
      JK_OPT_Login = Nothing
   End Sub
End Module
