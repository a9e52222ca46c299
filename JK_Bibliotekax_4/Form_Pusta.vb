''' <summary>
''' Formatka bazowa programow: pasek statusu z etykieta TSL_Status i przyciskiem opcji (_Form_Opcje).
''' </summary>
Public Class Form_Pusta
   Inherits Form

   ''' <summary>
   ''' The bar starts hidden, so the options button and status label stay out of view until
   ''' something sets JK_Status_Bar.Visible to True.
   ''' </summary>
   Public JK_Status_Bar As New Panel With {.Dock = DockStyle.Bottom, .Height = 25, .Visible = False}
   Public TS_Lewy As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden}
   Public TSB_Opcje As New ToolStripButton("Opcje")
   Public TSL_Status As New ToolStripLabel
   ''' <summary>
   ''' One options window is created with each form and reused: every click calls Pokaz on this same
   ''' instance, which refills its grid before showing it.
   ''' </summary>
   Public _Form_Opcje As New Form_Opcje

   Public Sub New()
      TS_Lewy.Items.AddRange({TSB_Opcje, TSL_Status})
      JK_Status_Bar.Controls.Add(TS_Lewy)
      Controls.Add(JK_Status_Bar)
      ' The lambda passes Me as owner, so the options window opens modal over this form.
      AddHandler TSB_Opcje.Click, Sub() _Form_Opcje.Pokaz(Me)
   End Sub
End Class

''' <summary>
''' Opcje: parametry z DGV_Par_Dodatkowe z wartosciami z rejestru; Zapisz zapisuje je do rejestru.
''' </summary>
Public Class Form_Opcje
   Inherits Form

   ''' <summary>
   ''' With no user-added rows the grid holds only the rows Pokaz puts in, so Zapisz walks parameter
   ''' rows and nothing else.
   ''' </summary>
   Public DGV_Parametry As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
   Public Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}

   Public Sub New()
      Text = "Opcje"
      StartPosition = FormStartPosition.Manual
      Size = New Size(700, 250)
      DGV_Parametry.Columns.Add("Parametr", "Parametr")
      DGV_Parametry.Columns.Add("Wartosc", "Wartość")
      ' The first cell is the registry value name that Zapisz writes back under, so it must not be
      ' edited.
      DGV_Parametry.Columns(0).ReadOnly = True
      Controls.Add(DGV_Parametry)
      Controls.Add(Button_Zapisz)
      AddHandler Button_Zapisz.Click, AddressOf Zapisz
   End Sub

   Public Sub Pokaz(ByVal _Wlasciciel As Form)
      ' Rows are cleared and reread from the registry on each opening, so edits closed without
      ' Zapisz are dropped and repeated openings don't duplicate rows.
      DGV_Parametry.Rows.Clear()
      For Each Parametr As String() In DGV_Par_Dodatkowe
         DGV_Parametry.Rows.Add(Parametr(0), Rejestr_Odczytaj(Parametr(0), False))
      Next
      ShowDialog(_Wlasciciel)
   End Sub

   Private Sub Zapisz(ByVal sender As Object, ByVal e As EventArgs)
      ' EndEdit commits a cell still in edit mode; without it the text last typed would not be in
      ' Cells(1).Value yet.
      DGV_Parametry.EndEdit()
      For Each Wiersz As DataGridViewRow In DGV_Parametry.Rows
         ' Appending "" turns an emptied cell (Nothing) into an empty string; every row is written
         ' to the program's own key, changed or not.
         Rejestr_Zapisz(Wiersz.Cells(0).Value, Wiersz.Cells(1).Value & "", False)
      Next
      Close()
   End Sub
End Class

''' <summary>
''' Okienko postepu pokazywane na srodku formatki podczas dlugiej pracy.
''' </summary>
Public Class JK_Progres
   Inherits Form

   ''' <summary>
   ''' JK_Progres_Pokaz_Center_Form sets the position, hence Manual; the marquee style animates
   ''' without any progress value.
   ''' </summary>
   Public Sub New()
      Text = "Proszę czekać..."
      FormBorderStyle = FormBorderStyle.FixedToolWindow
      StartPosition = FormStartPosition.Manual
      ShowInTaskbar = False
      ClientSize = New Size(300, 30)
      Controls.Add(New ProgressBar With {.Dock = DockStyle.Fill, .Style = ProgressBarStyle.Marquee})
   End Sub
End Class
