''' <summary>
''' Each fact gets its own Form1, because xUnit builds a new instance of the class for every test
''' and the field initializer opens the form on a fresh copy of the company file; Dispose closes the
''' form afterwards. A test loads a Patron export through Pomoc.Wczytaj, presses the import button
''' through Odpowiedz so that its dialogs are answered, and then checks the form, the status log and
''' the company file. Zapisy and Element reread that file on each call, so they see what the last
''' Save wrote. The file is read without a schema, so every value comes back as text and the asserts
''' compare strings.
''' </summary>
Public Class Testy_Form1
    Implements IDisposable
    Private ReadOnly f As Form1 = Otworz_Form1()

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    Private Function Zapisy() As DataRow()
        Return Firma().Tables("RejestryVat").Select("", "VaN_Id")
    End Function

    Private Function Element(Zapis As DataRow) As DataRow
        ' Single fails the test unless the entry has exactly one element row.
        Return Firma().Tables("RejestryVatElementy").Select("VaE_VaNId=" & Zapis("VaN_Id")).Single
    End Function

    <Fact>
    Public Sub Start_PokazujeFirmyILicencje()
        Assert.StartsWith("Import VAT z Patron [DEMO ver.", f.Text)
        Assert.Equal("Firma Demo;CDN_Demo", f.ComboBox_Bazy_Wielofirmowosc.Text)
        Assert.False(f.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Wczytanie_WypelniaTabele()
        Wczytaj(f, {"FV/1", "Alfa", "5260250274", "10"}, {"FV/2", "Beta", "7740001454", "20"})
        Assert.Equal(2, f._DataTable.Rows.Count)
        Assert.True(f.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import, liczba faktur + paragonów: 2", f.Button_Zapisz.Text)
    End Sub

    <Fact>
    Public Sub Wczytanie_ZaKrotkiWierszKonczyKomunikatem()
        Dim plik = IO.Path.Combine(IO.Path.GetTempPath(), "patron_krotki.txt")
        ' The third line has two fields where a row needs 18, so loading must stop with a message
        ' and leave the import button disabled and without a count.
        IO.File.WriteAllLines(plik, {"naglowek", "0", "1" & vbTab & "FV/1"})
        Dim komunikat = Odpowiedz(Sub() f.Button_Wczytaj.PerformClick(), plik)
        Assert.StartsWith("Błąd: ", komunikat)
        Assert.False(f.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import", f.Button_Zapisz.Text)
    End Sub

    <Fact>
    Public Sub Import_FakturyZakladajaKontrahentow()
        ' 5260250274 passes the NIP check: its weighted sum is 169, and 169 mod 11 = 4, which is
        ' the last digit. FV/1 writes it with dashes and a space and still becomes that code.
        ' "123" fails the check, so Beta's code is built from its name without spaces.
        Wczytaj(f, {"FV/1", "Alfa", "526-025-02 74", "100.50"}, {"FV/2", "Beta Sp", "123", "20"}, {"FV/3", "", "0", "30"}, {"FV/4", "Alfa", "5260250274", "x"})
        Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Assert.Contains("Błąd generowania zapisu VAT!", Status)
        Dim knt = Firma().Tables("Kontrahenci")
        Dim alfa = knt.Select("Knt_Kod='5260250274'").Single, beta = knt.Select("Knt_Kod='BetaSp'").Single
        Assert.Equal({"5260250274", "0"}, {alfa("Knt_Nip"), alfa("Knt_Finalny")})
        Assert.Equal({"Beta Sp", "1"}, {beta("Knt_Nazwa1"), beta("Knt_Finalny")})
        Assert.Contains("Akronimem kontrahenta będzie: Beta Sp", Status)
        Dim z = Zapisy()
        Assert.Equal({"FV/1", "FV/2", "FV/3"}, z.Select(Function(r) r("VaN_Dokument")))
        ' FV/3: an invalid NIP and no name, so its contractor can't be saved and !NIEOKREŚLONY! (id 1) is used;
        ' FV/4's amount is no number, so it is logged and skipped.
        Assert.Equal({alfa("Knt_Id"), beta("Knt_Id"), "1"}, z.Select(Function(r) r("VaN_PodmiotId")))
        ' DataZap is expected from F3, the second date field, not from F2.
        Assert.Equal({"SPRZEDAŻ", "2026-03-15"}, {z(0)("VaN_Rejestr"), Left(z(0)("VaN_DataZap"), 10)})
        Dim e = Element(z(0))
        ' VAT is expected as F12 gives it, not computed from the net amount.
        Assert.Equal({"100.5", "23"}, {e("VaE_Netto"), e("VaE_VAT")})
    End Sub

    <Fact>
    Public Sub Import_PonownyZnajdujeKontrahentaBezDuplikatu()
        ' The second run must find Alfa by NIP and be refused as a duplicate of the first entry.
        For i = 1 To 2
            Wczytaj(f, {"FV/1", "Alfa", "5260250274", "10"})
            Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Next
        Assert.Single(Zapisy())
        Assert.Single(Firma().Tables("Kontrahenci").Select("Knt_Nip='5260250274'"))
        Assert.Contains("duplikacja z dokumentem(ami): FV/1", Status)
    End Sub

    <Fact>
    Public Sub Import_NieokreslonyDlaBrakujacych()
        f.RadioButton_Nieokreslony.Checked = True
        Wczytaj(f, {"FV/1", "Alfa", "5260250274", "10"})
        Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Dim z = Zapisy().Single
        ' With this option no contractor is created; the entry points to id 1 yet keeps the file's
        ' NIP and a name with two trailing spaces.
        Assert.Equal({"1", "5260250274", "Alfa  "}, {z("VaN_PodmiotId"), z("VaN_NipE"), z("VaN_Nazwa1")})
        Assert.Single(Firma().Tables("Kontrahenci").Rows)
    End Sub

    <Fact>
    Public Sub Import_DemoPrzenosiDziesiec()
        ' Ten of the twelve rows are expected to pass under the demo licence.
        Wczytaj(f, Enumerable.Range(1, 12).Select(Function(i) {"FV/" & i, "Alfa", "5260250274", "10"}).ToArray)
        Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Assert.Equal(10, Zapisy().Length)
        Assert.False(f.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Paragony_JedenZapisMiesieczny()
        ' The two receipts without a NIP are expected to merge into one entry for their month,
        ' named with their count. Its net is 1.50 + 2.25 = 3.75 and its VAT is 23 + 23 = 46, and
        ' it is dated on the month's last day.
        Wczytaj(f, {"FV/1", "Alfa", "5260250274", "10"}, {"PA/1", "Klient", "", "1.50"}, {"PA/2", "Klient", "", "2.25"})
        Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Dim z = Zapisy()
        Assert.Equal({"FV/1", "Paragony z 2026-03 (2)"}, z.Select(Function(r) r("VaN_Dokument")))
        Assert.Equal({"Paragony z 2026-03", "2026-03-31"}, {z(1)("VaN_Nazwa1"), Left(z(1)("VaN_DataZap"), 10)})
        Dim e = Element(z(1))
        Assert.Equal({"3.75", "46"}, {e("VaE_Netto"), e("VaE_VAT")})
        ' A receipt with an empty amount: the error is logged, no entry is written, the run ends.
        Wczytaj(f, {"PA/3", "Klient", "", ""})
        Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Assert.Contains("Błąd generowania zapisu VAT!", Status)
        Assert.Equal(2, Zapisy().Length)
        Assert.False(f.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Logowanie_OdmawiaNieznanejFirmy()
        Wczytaj(f, {"FV/1", "Alfa", "5260250274", "10"})
        ' Items.Add returns the new index, so the company that has no file is selected. Login must
        ' then fail, leave the file untouched and keep the import button enabled.
        f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = f.ComboBox_Bazy_Wielofirmowosc.Items.Add("Nieznana;CDN_Brak")
        Dim komunikat = Odpowiedz(Sub() f.Button_Zapisz.PerformClick())
        Assert.Contains("Nieznana;CDN_Brak", komunikat)
        Assert.Null(Firma().Tables("RejestryVat"))
        Assert.True(f.Button_Zapisz.Enabled)
    End Sub
End Class
