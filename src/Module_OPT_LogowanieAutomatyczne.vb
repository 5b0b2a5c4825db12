Module Module_OPT_LogowanieAutomatyczne
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ' Logs in to the company chosen in the combo ("name;database") as the operator named in the
    ' program's .config file. When the host refuses, the user is told why and False is returned.
    Public Function JK_CDN_LogowanieAutomatyczne(Moduly As String, ComboBox_Firma As ComboBox) As Boolean
        Dim Firma() As String = Split(ComboBox_Firma.Text, ";")
        Try
            JK_OPT_Login = New CDNBase.Application().Login(ConfigurationManager.AppSettings("OPT_Operator"), ConfigurationManager.AppSettings("OPT_Haslo"), Firma(1), Moduly)
            Return True
        Catch ex As Exception
            JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.JK_Blad, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.JK_IKasowanie, "Błąd logowania do Optimy", "Nie można zalogować do firmy " & ComboBox_Firma.Text & ": " & ex.Message, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_OK, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.JK_Brak, Nothing)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie()
        JK_OPT_Sesja = Nothing
        JK_OPT_Login.Logout()
    End Sub
End Module
