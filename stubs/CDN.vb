' STAND-IN for the host's object API (CDNBase, CDNHeal, CDNRVAT); there is no host and no COM here.
' Each company is one file <database>.xml (a DataSet) in the folder that the setting OPT_Dane of the
' program's .config names, relative to the program's folder. Only the members that src/ calls.

Namespace CDNBase

    Friend Interface IZapisywany
        Sub Zapisz(Baza As DataSet)
    End Interface

    Friend Module Magazyn
        Private ReadOnly Tabele As String() = {
            "Firma:Nazwa",
            "Kontrahenci:Knt_Id:Int32,Knt_Kod,Knt_Nip,Knt_Finalny:Int32,Knt_Nazwa1,Knt_Nazwa2,Knt_Nazwa3,Knt_Ulica,Knt_Adres2",
            "FormyPlatnosci:FPl_Id:Int32,FPl_Nazwa",
            "RejestryVat:VaN_Id:Int32,VaN_Rejestr,VaN_Dokument,VaN_Typ:Int32,VaN_JPK_FA:Int32,VaN_DataZap:DateTime,VaN_DataOpe:DateTime,VaN_DataWys:DateTime,VaN_FPlId:Int32,VaN_PodmiotId:Int32,VaN_NipE,VaN_Nazwa1,VaN_Nazwa2,VaN_Nazwa3,VaN_Ulica,VaN_Adres2",
            "RejestryVatElementy:VaE_VaNId:Int32,VaE_Stawka:Double,VaE_Odliczenia:Int32,VaE_RodzajZakupu:Int32,VaE_Netto:Double,VaE_VAT:Double"}

        Friend Function Katalog() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("OPT_Dane"), "Dane"))
        End Function

        Friend Function Plik(Baza As String) As String
            Return Path.Combine(Katalog(), Baza & ".xml")
        End Function

        ' "name;database" for each company file.
        Friend Function Firmy() As List(Of String)
            Dim lista As New List(Of String)
            If Directory.Exists(Katalog()) Then
                For Each p In Directory.GetFiles(Katalog(), "*.xml")
                    Dim baza = Path.GetFileNameWithoutExtension(p)
                    lista.Add(Wczytaj(baza).Tables("Firma").Rows(0)("Nazwa") & ";" & baza)
                Next
            End If
            Return lista
        End Function

        Friend Function Wczytaj(Baza As String) As DataSet
            Dim ds As New DataSet("Baza")
            For Each opis In Tabele
                Dim t = ds.Tables.Add(opis.Split(":"c)(0))
                For Each kolumna In opis.Substring(t.TableName.Length + 1).Split(","c)
                    Dim c = kolumna.Split(":"c)
                    t.Columns.Add(c(0), Type.GetType("System." & If(c.Length > 1, c(1), "String")))
                Next
            Next
            ds.ReadXml(Plik(Baza), XmlReadMode.IgnoreSchema)
            Return ds
        End Function

        Friend Function NoweId(Tabela As DataTable) As Integer
            Return If(Tabela.Rows.Count = 0, 1, CInt(Tabela.Compute("MAX(" & Tabela.Columns(0).ColumnName & ")", "")) + 1)
        End Function
    End Module

    Public Class Application
        ' Fails when the company (its database name) isn't there.
        Public Function Login(Nazwa_Operatora As String, Haslo As String, Baza As String, Moduly As String) As Login
            ' Here the operator name, password and module list are ignored, so the login fails
            ' only when the company file is missing. The host's own login also refuses an unknown
            ' operator or a wrong password.
            If Not File.Exists(Plik(Baza)) Then Throw New Exception("Firma '" & Baza & "' nie istnieje.")
            Return New Login With {.Baza = Baza}
        End Function
    End Class

    Public Class Login
        Friend Baza As String

        Public Function CreateSession() As AdoSession
            If Baza Is Nothing Then Throw New InvalidOperationException("Nie zalogowano do firmy.")
            Return New AdoSession With {.Baza = Baza}
        End Function

        Public Sub Logout()
            Baza = Nothing
        End Sub
    End Class

    Public Class AdoSession
        Friend Baza As String
        Private ReadOnly Obiekty As New List(Of IZapisywany)

        Public Function CreateObject(Nazwa As String) As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci" : Return New CDNHeal.Kontrahenci With {.Sesja = Me}
                Case "CDN.FormyPlatnosci" : Return New CDNHeal.FormyPlatnosci With {.Sesja = Me}
                Case "CDN.RejestryVat" : Return New CDNRVAT.RejestryVat With {.Sesja = Me}
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        Friend Function Wiersz(Tabela As String, Filtr As String) As DataRow
            Dim wiersze = Wczytaj(Baza).Tables(Tabela).Select(Filtr)
            If wiersze.Length = 0 Then Throw New Exception("Nie znaleziono: " & Filtr)
            Return wiersze(0)
        End Function

        Friend Function Dodaj(Of T As IZapisywany)(Obiekt As T) As T
            Obiekty.Add(Obiekt)
            Return Obiekt
        End Function

        ' Stores what was created or read through this session; nothing is written if one fails.
        Public Sub Save()
            Dim ds = Wczytaj(Baza)
            For Each o In Obiekty
                o.Zapisz(ds)
            Next
            ds.WriteXml(Plik(Baza))
        End Sub
    End Class

End Namespace

Namespace CDNHeal

    Public Class Adres
        Public Ulica As String
    End Class

    Public Class NumerNIP
        ' 0 for an invalid Polish NIP: ten digits, the last a weighted check digit.
        Public Function SprawdzNIP(Kraj As String, NIP As String) As Integer
            If Not System.Text.RegularExpressions.Regex.IsMatch(NIP, "^[0-9]{10}$") Then Return 0
            Dim wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}, suma = 0
            For i = 0 To 8
                suma += wagi(i) * Val(NIP(i))
            Next
            Return If(suma Mod 11 = Val(NIP(9)), 1, 0)
        End Function
    End Class

    Public Class Kontrahent
        Implements CDNBase.IZapisywany
        Friend Id As Integer
        Public Akronim, NipE, Nazwa1, Nazwa2, Nazwa3, Adres2 As String
        Public Finalny As Integer
        Public ReadOnly Adres As New Adres
        Public ReadOnly NumerNIP As New NumerNIP

        Friend Sub Wczytaj(w As DataRow)
            Id = w("Knt_Id") : Akronim = w("Knt_Kod") & "" : NipE = w("Knt_Nip") & "" : Finalny = JK_Bibliotekax_4.JK_Null(w("Knt_Finalny"), 0)
            Nazwa1 = w("Knt_Nazwa1") & "" : Nazwa2 = w("Knt_Nazwa2") & "" : Nazwa3 = w("Knt_Nazwa3") & ""
            Adres.Ulica = w("Knt_Ulica") & "" : Adres2 = w("Knt_Adres2") & ""
        End Sub

        ' The code (Akronim) is required and unique in a company.
        Friend Sub Zapisz(Baza As DataSet) Implements CDNBase.IZapisywany.Zapisz
            Dim t = Baza.Tables("Kontrahenci")
            If Akronim & "" = "" OrElse t.AsEnumerable.Any(Function(r) r("Knt_Kod") = Akronim And r("Knt_Id") <> Id) Then
                Throw New Exception("Akronim kontrahenta '" & Akronim & "' jest pusty lub już istnieje.")
            End If
            Dim w = t.AsEnumerable.FirstOrDefault(Function(r) r("Knt_Id") = Id)
            If w Is Nothing Then
                Id = CDNBase.NoweId(t)
                w = t.Rows.Add(Id)
            End If
            w.ItemArray = {Id, Akronim, NipE, Finalny, Nazwa1, Nazwa2, Nazwa3, Adres.Ulica, Adres2}
        End Sub
    End Class

    Public Class Kontrahenci
        Friend Sesja As CDNBase.AdoSession

        Public Function Item(Filtr As String) As Kontrahent
            Dim w = Sesja.Wiersz("Kontrahenci", Filtr)
            Dim k = Sesja.Dodaj(New Kontrahent)
            k.Wczytaj(w)
            Return k
        End Function

        Public Function AddNew() As Kontrahent
            Return Sesja.Dodaj(New Kontrahent)
        End Function
    End Class

    Public Class FormaPlatnosci
        Public Id As Integer
        Public Nazwa As String
    End Class

    Public Class FormyPlatnosci
        Friend Sesja As CDNBase.AdoSession

        Public Function Item(Filtr As String) As FormaPlatnosci
            Dim w = Sesja.Wiersz("FormyPlatnosci", Filtr)
            Return New FormaPlatnosci With {.Id = w("FPl_Id"), .Nazwa = w("FPl_Nazwa")}
        End Function
    End Class

End Namespace

Namespace CDNRVAT

    Public Class RejestryVat
        Friend Sesja As CDNBase.AdoSession

        Public Function AddNew() As VATClass
            Return Sesja.Dodaj(New VATClass With {.Sesja = Sesja})
        End Function
    End Class

    Public Class VATElement
        Public Stawka, Netto, VAT As Double
        Public Odliczenia, RodzajZakupu As Integer
    End Class

    Public Class VATElementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim e As New VATElement
            Add(e)
            Return e
        End Function
    End Class

    Public Class VATClass
        Implements CDNBase.IZapisywany
        Friend Sesja As CDNBase.AdoSession
        Private Id As Integer
        Private _Podmiot As CDNHeal.Kontrahent
        Private Nazwa1, Nazwa2, Nazwa3, Ulica, Adres2 As String
        Public NipE, Dokument, Rejestr As String
        Public JPK_FA, Typ As Integer
        Public DataZap, DataOpe, DataWys As Date
        Public FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public ReadOnly Elementy As New VATElementy

        ' The entry keeps the contractor's names, NIP and address as they stand when it is set.
        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return _Podmiot
            End Get
            Set(k As CDNHeal.Kontrahent)
                _Podmiot = k
                NipE = k.NipE : Nazwa1 = k.Nazwa1 : Nazwa2 = k.Nazwa2 : Nazwa3 = k.Nazwa3 : Ulica = k.Adres.Ulica : Adres2 = k.Adres2
            End Set
        End Property

        ' "" when no saved entry of this register has the same document and contractor.
        Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
            Return String.Join(", ", CDNBase.Wczytaj(Sesja.Baza).Tables("RejestryVat").AsEnumerable.
                Where(Function(r) r("VaN_Rejestr") = Rejestr And r("VaN_Dokument") = Dokument And r("VaN_PodmiotId") = _Podmiot.Id).
                Select(Function(r) r("VaN_Dokument") & " (" & Format(r("VaN_DataZap"), "yyyy-MM-dd") & ")"))
        End Function

        Friend Sub Zapisz(Baza As DataSet) Implements CDNBase.IZapisywany.Zapisz
            If Id <> 0 Then Return
            Dim t = Baza.Tables("RejestryVat")
            Id = CDNBase.NoweId(t)
            t.Rows.Add(Id, Rejestr, Dokument, Typ, JPK_FA, DataZap, DataOpe, DataWys, FormaPlatnosci.Id, _Podmiot.Id, NipE, Nazwa1, Nazwa2, Nazwa3, Ulica, Adres2)
            For Each e In Elementy
                Baza.Tables("RejestryVatElementy").Rows.Add(Id, e.Stawka, e.Odliczenia, e.RodzajZakupu, e.Netto, e.VAT)
            Next
        End Sub
    End Class

End Namespace
