' STAND-IN for the maker's library JK_Bibliotekax_4, which no registry serves. It holds only the
' members that src/ calls, written from those callers. Arguments that the stand-in has no use for
' are accepted and ignored. The licence here always answers demo.

Namespace JK_Bibliotekax_4

    Public Class Form_Pusta
        Inherits Form
        Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
        Public SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom}
        Public TSL_Status As New ToolStripStatusLabel
        Public _Form_Opcje As New Control With {.Visible = False}

        Public Sub New()
            SS_Dolny.Items.Add(TSL_Status)
            Controls.AddRange({SS_Gorny, SS_Dolny, _Form_Opcje})
        End Sub
    End Class

    Public Class JK_Progress
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(300, 30)
            Controls.Add(New ProgressBar With {.Dock = DockStyle.Fill, .Style = ProgressBarStyle.Marquee})
        End Sub
    End Class

    Public Module module_jk_progres
        Public Sub JK_Progres_Pokaz_Center_Form(Forma As Form, Progres As JK_Progress)
            Progres.Location = New Point(Forma.Left + (Forma.Width - Progres.Width) \ 2, Forma.Top + (Forma.Height - Progres.Height) \ 2)
            Progres.Show(Forma)
            Progres.Refresh()
        End Sub

        Public Sub JK_Progres_Ukryj(Progres As JK_Progress)
            Progres.Hide()
        End Sub
    End Module

    Namespace JK_Struktury
        Public Class MyApp_Par_Dodatkowe_Class
            Public Class Par_Dodatkowy
                Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                    JK_CheckedListBox
                End Enum
                Public Nazwa, Wartosc, Opis As String
                Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Public Wartosci As String()
            End Class

            Public ReadOnly Parametry As New List(Of Par_Dodatkowy)

            Public Sub AddNew(Nazwa As String, Wartosc As String, Opis As String, Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow, Wartosci As String())
                Parametry.Add(New Par_Dodatkowy With {.Nazwa = Nazwa, .Wartosc = Wartosc, .Opis = Opis, .Typ = Typ, .Wartosci = Wartosci})
            End Sub
        End Class
    End Namespace

    Public Module JK_Module1
        Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class
    End Module

    Public Module JK_Funkcje_Graficzne
        Public Enum _Tlo
            JK_Blad
        End Enum
        Public Enum _Ikona
            JK_IKasowanie
        End Enum
        Public Enum _Button_Ikona
            JK_Brak
            JK_OK
        End Enum

        ' Buttons turn blue while the mouse is over them.
        Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Rodzic As Control)
            For Each c As Control In Rodzic.Controls
                If TypeOf c Is Button Then
                    Dim b As Button = c, kolor As Color = c.ForeColor
                    AddHandler b.MouseEnter, Sub() b.ForeColor = Color.Blue
                    AddHandler b.MouseLeave, Sub() b.ForeColor = kolor
                End If
                JK_Dodaj_Handler_MouseEnter_Leave(c)
            Next
        End Sub
    End Module

    Public Module Module_JK_Tabele
        Public _Wspolpraca_Z_Optima As Boolean
        Public _Sprawdzac_Wersje As Boolean
        Public _Serwer As String
        Public _Serwer_Integrated_Security As Boolean
        Public _Serwer_User As String
        Public _Serwer_Haslo As String
        Public Tabela_WykonajPolecenie_Baza_Command As System.Data.SqlClient.SqlCommand

        ' Reads the connection settings from the program's .config file; with cooperation on, the
        ' host must list a company. Forma.Tag tells the caller whether it may go on.
        Public Sub Ustal_Connection(Forma As Form, Pokaz_Komunikat As Boolean, Moduly As String, Wymagane As Boolean)
            Dim ustawienia = ConfigurationManager.AppSettings
            _Serwer = ustawienia("Serwer")
            _Serwer_Integrated_Security = ustawienia("Serwer_Integrated_Security") = "True"
            _Serwer_User = ustawienia("Serwer_User")
            _Serwer_Haslo = ustawienia("Serwer_Haslo")
            Dim ok As Boolean = Not _Wspolpraca_Z_Optima OrElse CDNBase.Magazyn.Firmy().Count > 0
            If Not ok And Pokaz_Komunikat Then
                JK_Komunikat(_Tlo.JK_Blad, _Ikona.JK_IKasowanie, "Błąd", "Brak połączenia z Optimą: nie znaleziono firm w katalogu " & CDNBase.Magazyn.Katalog())
            End If
            Forma.Tag = ok OrElse Not Wymagane
        End Sub
    End Module

    ' Licence stand-in: always refuses, so the program runs as a demo, level 1.
    Public Module Module_JK_Licencja
        Public ReadOnly Property _Czy_Wersja_Demo As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property _Licencja_Wersja As String
            Get
                Return "DEMO"
            End Get
        End Property
        Public ReadOnly Property _Licencja_WersjaNr As Integer
            Get
                Return 1
            End Get
        End Property
    End Module

    Public Module JK_Rejestry
        Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String, Optional Opcja As Boolean = False)
            Using klucz = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
                klucz.SetValue(Nazwa, Wartosc)
            End Using
        End Sub
    End Module

    Public Module Module_JK_Funkcje
        ' Encodes only; the stand-in has no decoder.
        Public Function JK_Kr(Tekst As String, Optional Koduj As Boolean = True, Optional Klucz As String = "") As String
            Dim bajty = Text.Encoding.UTF8.GetBytes(Klucz & Tekst)
            Array.Reverse(bajty)
            Return Convert.ToBase64String(bajty)
        End Function

        Public Sub oo()
        End Sub

        Public Function JK_Null(Wartosc As Object, Domyslna As Object) As Object
            Return If(Wartosc Is Nothing OrElse IsDBNull(Wartosc), Domyslna, Wartosc)
        End Function
    End Module

    Public Module JK_Wielofirmowosc_Module
        Public Sub JK_OPT_Wielofirmowosc(Forma As Form, Optional Opcja As Boolean = False)
            Dim lista As ComboBox = Forma.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
            lista.Items.Clear()
            lista.Items.AddRange(CDNBase.Magazyn.Firmy().ToArray)
            If lista.Items.Count > 0 Then lista.SelectedIndex = 0
        End Sub
    End Module

    ' The status log: a window shown when its first line comes. "#C" marks an error (red), "#S" a
    ' detail (grey), "#P" a plain line; "|" starts a new line.
    Public Module Module_Form_Status
        Public Okno_Statusu As Form
        Private Log As RichTextBox

        Public Sub Form_Status_Dodaj_Opis(Opis As String, Optional Opcja1 As Boolean = False, Optional Opcja2 As String = "", Optional Opcja3 As Boolean = False, Optional Opcja4 As Boolean = False)
            If Okno_Statusu Is Nothing OrElse Okno_Statusu.IsDisposed Then
                Okno_Statusu = New Form With {.Text = "Status", .Size = New Size(600, 400)}
                Log = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
                Okno_Statusu.Controls.Add(Log)
                Okno_Statusu.Show()
            End If
            Dim kod = If(Opis.StartsWith("#"), Left(Opis, 2), "")
            Log.SelectionStart = Log.TextLength
            Log.SelectionColor = If(kod = "#C", Color.Red, If(kod = "#S", Color.Gray, Color.Black))
            Log.AppendText(Mid(Opis, kod.Length + 1).Replace("|", vbLf) & vbLf)
            Okno_Statusu.Refresh()
        End Sub
    End Module

    Public Module Module_Komunikat
        Public Function JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Tytul As String, Tresc As String, Optional Przycisk1_Tekst As String = "", Optional Przycisk1 As _Button_Ikona = _Button_Ikona.JK_OK, Optional Przycisk2_Tekst As String = "", Optional Przycisk2 As _Button_Ikona = _Button_Ikona.JK_Brak, Optional Opcja1 As Boolean = True, Optional Opcja2 As Integer = -1, Optional Wynik As DialogResult = DialogResult.OK, Optional Opcja3 As Integer = -1, Optional Przycisk3_Tekst As String = "", Optional Przycisk3 As _Button_Ikona = _Button_Ikona.JK_Brak, Optional Opcja4 As Object = Nothing) As DialogResult
            Using okno As New Form With {.Text = Tytul, .Size = New Size(400, 180), .StartPosition = FormStartPosition.CenterScreen, .BackColor = Color.MistyRose}
                Dim ok As New Button With {.Text = If(Przycisk1_Tekst = "", "OK", Przycisk1_Tekst), .DialogResult = Wynik, .Dock = DockStyle.Bottom}
                okno.Controls.Add(New Label With {.Text = Tresc, .Dock = DockStyle.Fill})
                okno.Controls.Add(ok)
                okno.AcceptButton = ok
                Return okno.ShowDialog()
            End Using
        End Function
    End Module

End Namespace
