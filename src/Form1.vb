''' <summary>
''' Loads a tab-delimited text file of sales documents into _DataTable and turns its rows into sales
''' VAT register entries through the CDN session objects. Wczytaj_PLIK fills the table and enables
''' Button_Zapisz. Zapisz_PLIK then logs in and runs Dodaj_Vat, which writes one entry per row that
''' carries a NIP. It next runs Dodaj_VatPA, which writes one combined entry for all remaining rows;
''' both methods share one counter for the demo limit. Both methods get their customer from
''' Dodaj_KNT, which either creates it from the row or falls back to the !NIEOKREŚLONY! placeholder
''' through Uzyj_KNT_Nieokreslony. Picking a company in ComboBox_Bazy_Wielofirmowosc repoints the
''' library's shared SQL command at that company's database.
''' </summary>
Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Holds the loaded rows as 25 string columns, F0 to F24. It is replaced each time a file is
    ''' read, and both Dodaj methods select from it.
    ''' </summary>
    Public _DataTable As New DataTable
    Dim Podmioty
    ''' <summary>
    ''' Set in Form1_Load from the license flag. Dodaj_Vat and Dodaj_VatPA read the library flag
    ''' directly, not this field.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' True until Form1_Load has finished its setup, and False afterwards.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' Replaced by a new session on each call to Dodaj_KNT or Uzyj_KNT_Nieokreslony, so the
    ''' customer those methods return belongs to the most recent one.
    ''' </summary>
    Dim sesja_KNT As CDNBase.AdoSession
    Dim WartosciParagonów
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Grupuj paragony (zapisy bez NIP-u) do jednego zapisu <Tak/Nie>", "Tak", "", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.JK_CheckedListBox, {"Tak", "Nie"})
        ' Setup order matters here. The extra parameter is registered, with "Tak" as its default
        ' and Tak/Nie as its choices, before the connection is established for the KB;KP modules.
        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)

        ' If the form's Tag evaluates to False after the connection setup, End stops the whole
        ' process before the form is ever shown.
        If Me.Tag = False Then
            End
        End If
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        ' The demo flag is read once the form loads. The title bar combines the license version
        ' with the assembly version.
        demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
        Me.Text = "Import VAT z Patron [" & JK_Bibliotekax_4.Module_JK_Licencja._Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"
        JK_Bibliotekax_4.JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, False)
        My.Application.DoEvents()
        ' Cleared only after the company setup and DoEvents have run, so _load marks the whole
        ' loading phase.
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub
    ''' <summary>
    ''' Returns the customer for a row: either the placeholder, when RadioButton_Nieokreslony is
    ''' checked, or a newly created customer built from columns f5 to f10. Any failure while
    ''' creating the customer also falls back to the placeholder, so callers always get an object
    ''' back.
    ''' </summary>
    Function Dodaj_KNT(pom_tab_TraNag_row) As CDNHeal.Kontrahent
        Dim rKontrahent_KNT As CDNHeal.Kontrahent
        rKontrahent_KNT = Nothing

        If RadioButton_Nieokreslony.Checked Then
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
        Else
            ' Strips spaces and hyphens from the NIP, so "123-456 78 90" becomes "1234567890".
            ' Appending "" turns a DBNull cell into an empty string.
            Dim pom_NIP_KNT As String = (pom_tab_TraNag_row("f10") & "").ToString.Replace(" ", "").Replace("-", "").Trim
            sesja_KNT = JK_OPT_Login.CreateSession
            Try
                sesja_KNT = JK_OPT_Login.CreateSession
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
                rKontrahent_KNT = Podmioty.addNew
                ' A result of 0 from SprawdzNIP is handled as a rejected NIP. The NIP is then
                ' blanked, so the customer's code is taken from the name instead.
                If rKontrahent_KNT.NumerNIP.SprawdzNIP("", pom_NIP_KNT) = 0 Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & pom_NIP_KNT & " !|" & "Akronimem kontrahenta będzie: " & (pom_tab_TraNag_row("f5") & "").ToString, False, "", False, False)
                    pom_NIP_KNT = ""
                End If
                ' ustalamy kod kontrahenta
                If pom_NIP_KNT <> "" Then
                    rKontrahent_KNT.Akronim = pom_NIP_KNT
                    rKontrahent_KNT.NipE = pom_NIP_KNT
                    rKontrahent_KNT.Finalny = 0
                Else
                    rKontrahent_KNT.Akronim = Mid((pom_tab_TraNag_row("f5") & "").ToString.Replace(" ", "").Replace("-", "").Trim, 1, 20)
                    rKontrahent_KNT.Finalny = 1
                End If
                'ustalamy nazwy kontrahenta
                rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString.Trim, 1, 50)
                rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString.Trim, 51, 50)
                rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString.Trim, 101, 50)
                rKontrahent_KNT.Adres2 = (pom_tab_TraNag_row("f8") & "" & " " & pom_tab_TraNag_row("f9") & "").ToString
                ' The customer has to be saved before it can be looked up by its code. A duplicate
                ' code or any other save error goes to the Catch block and the placeholder.
                sesja_KNT.Save()
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row("f5") & "").ToString.Trim & " , NIP: " & pom_NIP_KNT, False, "", False, False)
                ' Re-reads the saved customer by its code, with quotes doubled so an apostrophe in
                ' the name cannot break the filter.
                rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(rKontrahent_KNT.Akronim, "'", "''") & "'")
            Catch ex As Exception
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row("f5") & "").ToString & " , NIP: " & pom_NIP_KNT & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)

            End Try
        End If
        Return rKontrahent_KNT
    End Function
    ''' <summary>
    ''' Loads the !NIEOKREŚLONY! customer in a fresh session and overwrites its NIP, names and
    ''' address in memory with the row's data; nothing is saved here. The incoming rKontrahent_KNT
    ''' value is never read, only replaced.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(rKontrahent_KNT As CDNHeal.Kontrahent, pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent
        sesja_KNT = JK_OPT_Login.CreateSession
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        rKontrahent_KNT.NipE = pom_tab_TraNag_row("f10").ToString.Replace(" ", "").Replace("-", "").Trim
        'ustalamy nazwy kontrahenta
        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row("f5") & "" & " " & pom_tab_TraNag_row("f6") & "" & " " & pom_tab_TraNag_row("f7") & "").ToString, 101, 50)
        ' The street field receives the raw f10 value, with its spaces and hyphens kept.
        rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row("f10") & "").ToString & ""
        rKontrahent_KNT.Adres2 = (pom_tab_TraNag_row("f8") & "" & " " & pom_tab_TraNag_row("f9") & "").ToString
        Uzyj_KNT_Nieokreslony = rKontrahent_KNT
    End Function
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_PLIK()
    End Sub
    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub
    Private Sub Zapisz_PLIK()
        ' Nothing runs unless the automatic login for the KB;KP modules succeeds. In that case the
        ' button stays enabled, so the import can be retried.
        If Module_OPT_LogowanieAutomatyczne.JK_CDN_LogowanieAutomatyczne("KB;KP", ComboBox_Bazy_Wielofirmowosc) Then
            Dim licznik As Integer = 0
            ' Invoices come first and receipts second. licznik carries over between them, so the
            ' numbering continues and the demo limit of 10 covers both groups together.
            Dodaj_Vat(licznik)
            Dodaj_VatPA(licznik)
            Module_OPT_LogowanieAutomatyczne.Wylogowanie()
            ' Disabled after a run so the same loaded table cannot be imported twice; loading a
            ' file enables the button again.
            Button_Zapisz.Enabled = False
        End If
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' Only license version numbers above 1 switch databases here.
        If JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            Dim Firm() As String
            ' The combo text is split on ";", and its second part is used as the database name, so
            ' "A;B" opens database B. Text without a ";" has no second part and raises an error.
            Firm = Split(ComboBox_Bazy_Wielofirmowosc.Text, ";")
            Dim connetionString As String
            Dim sqlCnn As System.Data.SqlClient.SqlConnection
            ' Uses Windows authentication when the library's integrated-security flag is set, and
            ' otherwise the stored user and password.
            connetionString = "Data Source=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer & ";Initial Catalog=" & Firm(1) & ";" & IIf(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Integrated_Security, "Integrated Security=True", "user id=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_User & ";password=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo).ToString
            sqlCnn = New System.Data.SqlClient.SqlConnection(connetionString)
            sqlCnn.Open()

            ' This shared command object is set in the library module. Commands run through it
            ' time out after 15 seconds. The connection of the company chosen before is released.
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command?.Connection?.Dispose()
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection = sqlCnn
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
        End If
    End Sub
    Private Sub Wczytaj_PLIK()
        'Tu wczytywane sa dane do Faktur VAT
        Button_Zapisz.Text = "Rozpocznij import"
        _DataTable = New DataTable()
        ' The button stays disabled until a file has loaded without error, so a cancelled or
        ' failed load cannot start an import.
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik txt|*.txt"
        OpenFileDialog1.FileName = "*.txt"
        OpenFileDialog1.ShowDialog()
        Refresh()
        ' If the file name still equals the preset pattern, no file was chosen, and the method
        ' leaves before the progress display is shown.
        If OpenFileDialog1.FileName = "*.txt" Then Exit Sub
        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Try
            ' Column names are upper-case F0–F24. The lower-case "f10" used elsewhere still
            ' resolves, because DataTable looks up column names and expression columns
            ' case-insensitively when there is no case-only clash.
            For i As Integer = 0 To 24
                _DataTable.Columns.Add("F" & i, System.Type.GetType("System.String"))

            Next
            'Parse the text file
            Dim line As Integer = 0
            ' Encoding.Default with detectEncoding set to True reads the file in the system code
            ' page unless a byte-order mark says otherwise.
            Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(OpenFileDialog1.FileName, System.Text.Encoding.Default, True)
                myReader.TextFieldType = FileIO.FieldType.Delimited
                myReader.SetDelimiters(vbTab)
                myReader.HasFieldsEnclosedInQuotes = False
                Dim currentRow As String()
                ' Both of the first two lines are read and thrown away, so data rows start at the
                ' third line of the file.
                currentRow = myReader.ReadFields 'Wczytanie opisu kolumn

                currentRow = myReader.ReadFields ''Wczytanie 2 linii tabeli - zerowy NIP
                'Loop until we reach the end of the file.
                Do Until myReader.EndOfData
                    Try
                        ' The counter goes up before the read, so a malformed line still uses up a
                        ' number, and F23 may skip values.
                        line += 1
                        'Read the fields of the current row
                        currentRow = myReader.ReadFields
                        ' The row is added before its fields are copied. A line with fewer than 18
                        ' fields raises an error that the inner Catch does not handle. Loading
                        ' then stops with that partly filled row already in the table, and the
                        ' button stays disabled.
                        _DataTable.Rows.Add()
                        ' Only fields 0–17 are copied; F18–F24 stay empty, apart from F23.
                        For p As Integer = 0 To 17
                            'Add the field value to the DataTable
                            _DataTable.Rows(_DataTable.Rows.Count - 1).Item(p) = currentRow(p)
                        Next
                        _DataTable.Rows(_DataTable.Rows.Count - 1).Item(23) = Format(line, "000000")
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        'Add any error handling for lines that don't have the
                        'correct number of fields.
                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                    End Try
                Loop
            End Using

            Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count
            Button_Zapisz.Refresh()
            Button_Zapisz.Enabled = True
            My.Application.DoEvents()


        Catch ex As Exception
            ' On failure the progress display is hidden here and again after End Try; the button
            ' text is reset without a count.
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
            JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.JK_Blad, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.JK_IKasowanie, "Błąd", ex.Message, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_OK, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_Brak, Nothing)
            Button_Zapisz.Text = "Rozpocznij import"
        End Try
        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)


    End Sub

    ''' <summary>
    ''' Writes one sales VAT entry per row that has a NIP, each in its own new session. A failing
    ''' row is logged, and the loop moves on to the next one. licznik is passed by reference, so
    ''' Dodaj_VatPA continues from the final count.
    ''' </summary>
    Public Sub Dodaj_Vat(ByRef licznik As Integer)

        If _DataTable.Rows.Count > 0 Then
            Dim ileDok As Integer = _DataTable.Rows.Count
            ' ileDok counts every loaded row, receipts included, so the "x z y" progress total
            ' covers both passes.
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & ileDok & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False, "", False, False)
            Dim pom_Select() As DataRow
            ' Invoices are the rows with a NIP in F10 (the loaded file gives an empty F10 as "",
            ' not null). They are sorted by F23, the padded line number, so entries are created in
            ' file order.
            pom_Select = _DataTable.Select("trim(isnull(f10, '')) <> ''", "f23")
            'Faktury
            For Each wiersz As DataRow In pom_Select
                licznik += 1
                Try
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & CStr(licznik) & " z " & CStr(ileDok) & " ) " & "Generuję zapisy vat dla kontrahenta: " & IIf(JK_Bibliotekax_4.JK_Null(wiersz("f5"), "").ToString.Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(wiersz("f5"), "")), False, "", False, False)
                    TSL_Status.Text = "(" & CStr(licznik) & " z " & CStr(ileDok) & " ) " & "Generuję zapisy vat dla kontrahenta: " & IIf(JK_Bibliotekax_4.JK_Null(wiersz("f5"), "").ToString.Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(wiersz("f5"), ""))
                    My.Application.DoEvents()
                    ' A fresh session for each invoice keeps one failed save from affecting the
                    ' entries that follow.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession()
                    Dim rVat As CDNRVAT.VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    'uzupełnianie nagłówka
                    Dim rKontrahent_KNT As CDNHeal.Kontrahent
                    Try
                        ' A blank F10 would be looked up as "Paragon", but the filter above leaves
                        ' such rows to Dodaj_VatPA. Any exception from this lookup leads to
                        ' Dodaj_KNT, which either creates the customer or falls back to
                        ' !NIEOKREŚLONY!.
                        rKontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & IIf(JK_Bibliotekax_4.JK_Null(wiersz("f10"), "").ToString.Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(wiersz("f10"), "")).ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                    Catch ex As Exception
                        rKontrahent_KNT = Dodaj_KNT(wiersz)
                    End Try
                    ' If the customer came from Dodaj_KNT, it belongs to that method's session,
                    ' not to JK_OPT_Sesja.
                    rVat.Podmiot = rKontrahent_KNT
                    rVat.NipE = rKontrahent_KNT.NipE
                    rVat.Dokument = wiersz("f1")
                    ' The header is fixed for every invoice: Typ 2, register SPRZEDAŻ, JPK_FA set
                    ' to 1, and payment form "przelew", looked up by name. The row supplies only
                    ' the number, the dates and the amounts.
                    rVat.JPK_FA = 1
                    rVat.Typ = 2
                    rVat.Rejestr = "SPRZEDAŻ"
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & rVat.Rejestr, False, "", False, False)
                    ' The entry and operation dates come from f3, and the issue date from f2. Each
                    ' is parsed with CDate under the current culture and written back as
                    ' yyyy-MM-dd.
                    rVat.DataZap = Format$(CDate(wiersz("f3")), "yyyy-MM-dd")
                    rVat.DataOpe = Format$(CDate(wiersz("f3")), "yyyy-MM-dd")
                    rVat.DataWys = Format$(CDate(wiersz("f2")), "yyyy-MM-dd")
                    rVat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                    Dim rNewElm As CDNRVAT.VATElement
                    rNewElm = rVat.Elementy.addNew
                    ' Each invoice gets a single element at a 23 rate, with Odliczenia 1 and
                    ' RodzajZakupu 4, whatever the file contains.
                    rNewElm.Stawka = 23
                    rNewElm.Odliczenia = 1
                    rNewElm.RodzajZakupu = 4

                    ' The dot is swapped for a comma before CDbl, which parses with the current
                    ' culture, so under a culture that uses a decimal comma, "1234.56" is read as
                    ' 1234.56. A non-numeric amount throws and is logged by the outer Catch, and
                    ' that invoice is skipped.
                    rNewElm.Netto = CDbl(((wiersz("f11") & "").ToString).Replace(".", ","))
                    rNewElm.VAT = CDbl(((wiersz("f12") & "").ToString).Replace(".", ","))
                    ' An empty result means no duplicate was found. Otherwise the entry is not
                    ' saved and the matching documents are logged.
                    Dim sRes As String = rVat.SprawdzDuplikatVATEx(0)
                    If sRes = "" Then
                        'sprawdzanie duplikacji zapisu VAT

                        JK_OPT_Sesja.Save()
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & sRes, False, "", False, False)
                    End If
                Catch ex As Exception
                    ' The inner exception's message is added when there is one, because the CDN
                    ' objects can wrap their real error inside it.
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message, False, "", False, False)
                    End If
                End Try
                ' licznik is checked after the row has been handled. The loop exits once it
                ' reaches 10.
                If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo And licznik >= 10 Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
                    Exit For
                End If
            Next
            My.Application.DoEvents()

        End If

        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Sums the amounts of all rows without a NIP into one combined sales VAT entry, dated to the
    ''' end of the month of the first receipt. The whole pass runs inside one Try, so any failure
    ''' writes no receipt entry at all.
    ''' </summary>
    Public Sub Dodaj_VatPA(ByRef licznik As Integer)

        If _DataTable.Rows.Count > 0 Then
            Dim ileDok As Integer = _DataTable.Rows.Count
            ' Local totals start at zero on each call, so a second import does not carry over
            ' earlier sums.
            Dim pom_WartoscNetto As Double
            Dim pom_WartoscVAT As Double
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & ileDok & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False, "", False, False)
            Dim pom_Select() As DataRow
            ' Receipts are the rows with no NIP: F10 null, empty or blank. Together with the filter
            ' in Dodaj_Vat, every loaded row falls into exactly one of the two groups.
            pom_Select = _DataTable.Select("trim(isnull(f10, '')) = ''", "f23")
            ' With no receipt rows, no session is opened and no customer is created.
            If pom_Select.Length > 0 Then
                'Paragony
                Try
                    For Each wiersz As DataRow In pom_Select
                        licznik += 1
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("(" & CStr(licznik) & " z " & CStr(ileDok) & " ) " & "Generuję zapisy vat dla kontrahenta: " & IIf(JK_Bibliotekax_4.JK_Null(wiersz("f5"), "").ToString.Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(wiersz("f5"), "")), False, "", False, False)
                        TSL_Status.Text = "(" & CStr(licznik) & " z " & CStr(ileDok) & " ) " & "Generuję zapisy vat dla kontrahenta: " & IIf(JK_Bibliotekax_4.JK_Null(wiersz("f5"), "").ToString.Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(wiersz("f5"), ""))
                        My.Application.DoEvents()
                        ' Adding a string to a Double converts it with the current culture, so the
                        ' same comma rule applies. "10.50" plus "4.25" gives a net total of 14.75. An
                        ' amount that is no number, an empty one too, is logged as an error below and
                        ' no receipt entry is written.
                        pom_WartoscNetto += (wiersz("f11") & "").ToString.Replace(".", ",")
                        pom_WartoscVAT += (wiersz("f12") & "").ToString.Replace(".", ",")
                        ' When the invoice pass has already brought licznik to 10, the first
                        ' receipt raises it to 11. The loop then stops after one receipt, and an
                        ' entry holding only that receipt's amounts is still written.
                        If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo And licznik >= 10 Then
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
                            Exit For
                        End If
                    Next
                    ' The combined entry is created only after the loop, in a single new session.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession()
                    Dim rVat As CDNRVAT.VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    'uzupełnianie nagłówka
                    Dim rKontrahent_KNT As CDNHeal.Kontrahent
                    ' The customer comes from the first receipt row. Its names and address are
                    ' then overwritten in memory with the "Paragony z" title before the entry uses
                    ' it.
                    rKontrahent_KNT = Dodaj_KNT(pom_Select(0))
                    ' The month in the title comes from F3 of the first receipt in file order.
                    rKontrahent_KNT.Nazwa1 = "Paragony z " & Format(CDate(Format(CDate(pom_Select(0)("f3")), "yyyy-MM-01")).AddMonths(1).AddDays(-1), "yyyy-MM")
                    rKontrahent_KNT.Nazwa2 = ""
                    rKontrahent_KNT.Nazwa3 = ""
                    rKontrahent_KNT.Adres2 = ""
                    rVat.Podmiot = rKontrahent_KNT
                    rVat.NipE = rKontrahent_KNT.NipE
                    ' The count in parentheses is the number of receipt rows selected, even if the
                    ' demo limit stopped the summing earlier.
                    rVat.Dokument = "Paragony z " & Format(CDate(Format(CDate(pom_Select(0)("f3")), "yyyy-MM-01")).AddMonths(1).AddDays(-1), "yyyy-MM") & " (" & pom_Select.Length & ")"
                    rVat.JPK_FA = 1
                    rVat.Typ = 2
                    rVat.Rejestr = "SPRZEDAŻ"
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & rVat.Rejestr, False, "", False, False)
                    ' Taking the first of the month, adding one month and going back one day gives
                    ' that month's last day, whether the month has 28, 29, 30 or 31 days. The
                    ' issue date does the same with f2.
                    rVat.DataZap = CDate(Format(CDate(pom_Select(0)("f3")), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    rVat.DataOpe = CDate(Format(CDate(pom_Select(0)("f3")), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    rVat.DataWys = CDate(Format(CDate(pom_Select(0)("f2")), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                    rVat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                    Dim rNewElm As CDNRVAT.VATElement
                    rNewElm = rVat.Elementy.addNew
                    rNewElm.Stawka = 23
                    rNewElm.Odliczenia = 1
                    rNewElm.RodzajZakupu = 4

                    ' These are the totals built up in the loop, so one element holds the net and
                    ' VAT amounts of all the receipts that were summed.
                    rNewElm.Netto = pom_WartoscNetto
                    rNewElm.VAT = pom_WartoscVAT
                    ' Unlike Dodaj_Vat, no duplicate check runs before this save.
                    JK_OPT_Sesja.Save()
                Catch ex As Exception
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message, False, "", False, False)
                    End If
                End Try
                ' In demo mode this notice is logged once the receipt pass ends, whether or not
                ' the limit was actually reached.
                If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)

                End If
                My.Application.DoEvents()
            End If
        End If

        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub


End Class
