' Drives Form1 as a user does: opens it on a fresh copy of the shipped company and a new status
' log, answers its dialogs and reads the company file that the host stand-in wrote.
Module Pomoc
    ReadOnly Katalog As String = AppDomain.CurrentDomain.BaseDirectory

    Function Otworz_Form1() As Form1
        IO.Directory.CreateDirectory(IO.Path.Combine(Katalog, "DaneTestowe"))
        IO.File.Copy(IO.Path.Combine(Katalog, "Dane", "CDN_Demo.xml"), IO.Path.Combine(Katalog, "DaneTestowe", "CDN_Demo.xml"), True)
        JK_Bibliotekax_4.Module_Form_Status.Okno_Statusu?.Close()
        Dim f As New Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Runs the action; an Open dialog gets the file name typed in and Open pressed, a message is
    ' read and its button pressed. Returns the last message's title and text.
    Function Odpowiedz(Akcja As Action, Optional Plik As String = "") As String
        Dim komunikat As String = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim okno = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o.Modal)
                               If okno Is Nothing Then Return
                               Dim przyciski = okno.Controls.OfType(Of Button)()
                               If przyciski.Any(Function(b) b.Text = "Open") Then
                                   okno.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "*.txt").Text = Plik
                                   przyciski.First(Function(b) b.Text = "Open").PerformClick()
                               Else
                                   komunikat = okno.Text & ": " & String.Join(" ", okno.Controls.OfType(Of Label).Select(Function(l) l.Text))
                                   przyciski.First.PerformClick()
                               End If
                           End Sub
        t.Start()
        Akcja()
        t.Dispose()
        Return komunikat
    End Function

    ' A Patron export: a header line, a second line, then one line of 18 fields per row given as
    ' {F1 document, F5 name, F10 NIP, F11 net}; F2 and F3 are dates of March 2026, F12 is VAT.
    Function Wczytaj(f As Form1, ParamArray Wiersze As String()()) As String
        Dim plik = IO.Path.Combine(IO.Path.GetTempPath(), "patron_test.txt")
        Dim linie As New List(Of String) From {String.Join(vbTab, Enumerable.Range(0, 18).Select(Function(i) "F" & i)), "0"}
        For Each w In Wiersze
            linie.Add(String.Join(vbTab, {"1", w(0), "2026-03-20", "2026-03-15", "", w(1), "", "", "Ulica 1", "00-001 Miasto", w(2), w(3), "23.00", "", "", "", "", ""}))
        Next
        IO.File.WriteAllLines(plik, linie)
        Return Odpowiedz(Sub() f.Button_Wczytaj.PerformClick(), plik)
    End Function

    Function Firma() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(IO.Path.Combine(Katalog, "DaneTestowe", "CDN_Demo.xml"))
        Return ds
    End Function

    Function Status() As String
        Return JK_Bibliotekax_4.Module_Form_Status.Okno_Statusu.Controls(0).Text
    End Function
End Module
