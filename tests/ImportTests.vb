''' <summary>
''' The import's jobs, through Module1.Obsluga_Danych as Form1 calls it, on a fresh copy of the
''' sample company, with order and line tables as the workbook gives them.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Each test builds the workbook's order and line tables by hand, runs the import through
    ''' Module1.Obsluga_Danych once or more, and reads the company's tables back through
    ''' Tabela_Select. Module1's settings and JK_OPT_Login are module-level, so the constructor
    ''' resets them for every test. The company is a copy of DEMO.xml in a new random temp folder,
    ''' so every save goes to that copy. The last test instead goes through Form1.Importuj with a
    ''' real workbook and the settings.
    ''' </summary>
    Private ReadOnly _Firma As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "DEMO")
    Private ReadOnly _Zamowienia As New DataTable
    Private ReadOnly _Form As New Form1

    Public Sub New()
        ' File.Copy needs the folder to exist first. Because _Firma is rooted, Path.Combine in
        ' Login keeps it as it is instead of joining it to the program's folder.
        Directory.CreateDirectory(Path.GetDirectoryName(_Firma))
        File.Copy("DEMO.xml", _Firma & ".xml")
        JK_OPT_Login = New CDNBase.Application().Login("ADMIN", "", _Firma)
        Module1.licznik = 0
        Module1.pom_Towar_ID = 1
        Module1.pBufor = 0
        Module1.pFiskalizuj = False
        Module1.pAtrIDZamowienia = 1
        Module1.pAtrIDFirmy = 2
        Module1.pAtrIDDostawcy = 3
        ' These column names contain "#" where the workbook has ".", matching how Wczytaj_Plik
        ' renames the header cells.
        For Each k In {"Nr zamówienia", "Data zamówienia", "Status zamówienia", "Czy edytowane", "Rodzaj m# dostawy", "ID Firma", "ID restauracji"}
            _Zamowienia.Columns.Add(k, GetType(String))
        Next
        JK_ImportFA._DataTable_Poz = New DataTable
        For Each k In {"Nr zamówienia", "Imię", "Nazwisko", "E-mail", "Nr telefonu", "Nazwa firmy", "Nazwa posiłku", "Nazwa wariantu", "Stawka VAT", "Cena jedn# brutto sprzedaży", "Nazwa dostawcy", "Czy zmienione?"}
            JK_ImportFA._DataTable_Poz.Columns.Add(k, GetType(String))
        Next
    End Sub

    Private Function Zamowienie(ByVal pNr As String, Optional ByVal pStatus As String = "Nowe", Optional ByVal pEdytowane As String = "Nie") As DataRow
        Return _Zamowienia.Rows.Add(pNr, "2026-12-01 12:30", pStatus, pEdytowane, "Kurier", "F" & pNr, "R" & pNr)
    End Function

    ''' <summary>
    ''' A Nothing change or variant leaves the cell at DBNull, like an empty cell in the workbook.
    ''' </summary>
    Private Function Pozycja(ByVal pNr As String, ByVal pPosilek As String, ByVal pStawka As String, ByVal pCena As String, Optional ByVal pZmiana As String = Nothing, Optional ByVal pWariant As String = Nothing) As DataRow
        Return JK_ImportFA._DataTable_Poz.Rows.Add(pNr, "Jan", "Nowak", "jan@example.com", "600100200", "Firma A", pPosilek, pWariant, pStawka, pCena, "Bar " & pPosilek, pZmiana)
    End Function

    Private Sub Importuj()
        ' The culture is fixed before every import, so results don't depend on the machine's
        ' settings.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pl-PL")
        Module1.Obsluga_Danych(_Zamowienia.Select(), _Form)
    End Sub

    Private Shared Function Tabela(ByVal pTabela As String, Optional ByVal pWarunek As String = "") As DataTable
        Return Module_JK_Tabele.Tabela_Select("*", pTabela, pWarunek, "", False, 0)
    End Function

    Private Shared Function Linie(ByVal pTrNID As Integer) As String()
        ' Each line becomes its name and CenaT to two places, in invariant format. For example,
        ' 10/3 appears as "3.33".
        Return Tabela("CDN.TraElem", "TrE_TrNId = " & pTrNID).Rows.Cast(Of DataRow).Select(Function(w) CStr(w("TrE_TowarNazwa") & " " & CDec(w("TrE_CenaT")).ToString("0.00", CultureInfo.InvariantCulture))).ToArray()
    End Function

    <Fact>
    Public Sub Nowe_zamowienie_daje_fakture_z_dostawa_rozlozona_na_stawki()
        Module1.pFiskalizuj = True
        Zamowienie("Z1")
        Pozycja("Z1", "Pizza", "0.23", "32.50", pWariant:="duża")
        Pozycja("Z1", "Zupa", "0.08", "12")
        Pozycja("Z1", "Sok", "0.05", "5")
        Pozycja("Z1", "Frytki", "0.08", "9", "usunięte")
        Pozycja("Z1", " dostawa ", "0.23", "10")
        Importuj()

        Dim _Nag = Tabela("CDN.TraNag").Rows.Cast(Of DataRow).Single()
        ' TrN_Fiskalny is 1 only because pFiskalizuj is True; Fiskalizuj sets that column after
        ' the save.
        Assert.Equal({302000, 302, 0, 1, 2, 1}, {_Nag("TrN_Rodzaj"), _Nag("TrN_TypDokumentu"), _Nag("TrN_Bufor"), _Nag("TrN_PodmiotID"), _Nag("TrN_FPlId"), _Nag("TrN_Fiskalny")})
        Assert.Equal("Z1", _Nag("TrN_NumerObcy"))
        ' The Frytki line is marked "usunięte" and is left out. The 10.00 delivery is split over
        ' three lines, 3.33 + 3.33 + 3.34 = 10.00.
        Assert.Equal({"23Pizza [duża] 32.50", "Zupa 12.00", "5Sok 5.00", "23Dostawa 3.33", "Dostawa 3.33", "5Dostawa 3.34"}, Linie(_Nag("TrN_TrNID")))
        ' The attribute IDs 1, 2 and 3 are the pAtrID settings from the constructor. Their values
        ' are the order number and the order's "ID Firma" and "ID restauracji" cells.
        Assert.Equal({"1 Z1", "2 FZ1", "3 RZ1"}, Tabela("CDN.DokAtrybuty").Rows.Cast(Of DataRow).Select(Function(w) w("DAt_DeAID") & " " & w("DAt_Wartosc")))
    End Sub

    <Fact>
    Public Sub Edytowane_zamowienie_daje_korekte_z_dodanymi_pozycjami()
        Dim _Nr = Zamowienie("Z1")
        Pozycja("Z1", "Zupa", "0.08", "12")
        Dim _Kotlet = Pozycja("Z1", "Kotlet", "0.08", "20")
        Importuj()
        ' Changing the same DataRow between imports makes the second import see an edited order
        ' that already has an invoice.
        _Nr("Czy edytowane") = "Tak"
        _Kotlet("Czy zmienione?") = "usunięte"
        Pozycja("Z1", "Pierogi", "0.08", "25", "dodane")
        Pozycja("Z1", "Sok", "0.08", "15", "dodane")
        Importuj()

        Dim _Kor = Tabela("CDN.TraNag", "TrN_Rodzaj = 302001").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Kotlet 20.00", "Pierogi 15.00", "Sok 5.00"}, Linie(_Kor("TrN_TrNID")))
        Dim _Rel = Tabela("CDN.TraNagRelacje").Rows.Cast(Of DataRow).Single()
        ' Save writes the relation as the correction's ID and kind, followed by the original's ID
        ' (1) and kind (302000).
        Assert.Equal({_Kor("TrN_TrNID"), 302001, 1, 302000}, _Rel.ItemArray)
    End Sub

    <Fact>
    Public Sub Anulowane_zamowienie_z_faktura_daje_korekte_do_zera()
        Dim _Nr = Zamowienie("Z1")
        Pozycja("Z1", "Zupa", "0.08", "12")
        Importuj()
        _Nr("Status zamówienia") = "anulowane"
        Importuj()

        ' Save numbers headers as Rows.Count + 1, so the correction is document 2.
        Dim _Kor = Tabela("CDN.TraNag", "TrN_TrNID = 2").Rows(0)
        Assert.Equal({302001, 302, 1}, {_Kor("TrN_Rodzaj"), _Kor("TrN_TypDokumentu"), _Kor("TrN_Korekta")})
        Assert.Equal({2, 302001, 1, 302000}, Tabela("CDN.TraNagRelacje").Rows(0).ItemArray)
        ' The correction keeps the original's one line, with its quantity set to zero.
        Assert.Equal({0D}, Tabela("CDN.TraElem", "TrE_TrNId = 2").Rows.Cast(Of DataRow).Select(Function(w) CDec(w("TrE_IloscJM"))))
    End Sub

    <Fact>
    Public Sub Faktura_w_buforze_nie_jest_dodawana_ponownie_ani_korygowana()
        ' With pBufor = 1 the invoice stays in the buffer. The second import then adds no document
        ' and reports the reason in TSL_Status.
        Module1.pBufor = 1
        Dim _Nr = Zamowienie("Z1")
        Pozycja("Z1", "Zupa", "0.08", "12")
        Importuj()
        _Nr("Czy edytowane") = "Tak"
        Importuj()
        Assert.Equal(1, Tabela("CDN.TraNag").Rows.Count)
        Assert.Contains("jest w buforze", _Form.TSL_Status.Text)
    End Sub

    <Fact>
    Public Sub Pomija_niezmienione_skorygowane_i_nowe_anulowane()
        Zamowienie("Z1")
        Zamowienie("Z2", pEdytowane:="Tak")
        Zamowienie("Z3", "Anulowane")
        For Each _Nr In {"Z1", "Z2", "Z3"}
            Pozycja(_Nr, "Zupa", "0.08", "12")
        Next
        Importuj()
        Assert.Equal({"Z1", "Z2"}, Tabela("CDN.TraNag").Rows.Cast(Of DataRow).Select(Function(w) w("TrN_NumerObcy")))
        Importuj()
        Importuj()
        ' Across the two extra imports, only one correction is added, for Z2, and Z1 is skipped.
        Assert.Equal({302000, 302000, 302001}, Tabela("CDN.TraNag").Rows.Cast(Of DataRow).Select(Function(w) w("TrN_Rodzaj")))
    End Sub

    <Fact>
    Public Sub Blad_w_zamowieniu_nie_przerywa_importu()
        Zamowienie("Z1")
        Zamowienie("Z2")
        ' A missing VAT rate makes Z1 fail, and the import still goes on to Z2.
        Pozycja("Z1", "Zupa", Nothing, "12")
        Pozycja("Z2", "Zupa", "0.08", "12")
        Importuj()
        Assert.Equal({"Z2"}, Tabela("CDN.TraNag").Rows.Cast(Of DataRow).Select(Function(w) w("TrN_NumerObcy")))
    End Sub

    <Fact>
    Public Sub Wersja_demo_konczy_import_po_jedenastu_zamowieniach()
        For i = 1 To 12
            Zamowienie("Z" & i)
            Pozycja("Z" & i, "Zupa", "0.08", "12")
        Next
        Importuj()
        ' _Czy_Wersja_Demo always returns True, so 12 orders give 11 documents.
        Assert.Equal(11, Tabela("CDN.TraNag").Rows.Count)
    End Sub

    <Fact>
    Public Sub Form1_importuje_zamowienia_ze_skoroszytu()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pl-PL")
        ' Clearing the login makes Importuj log in again, using the Firma setting set on the next
        ' line.
        JK_OPT_Login = Nothing
        Global.JK_Import_FA.My.MySettings.Default("Firma") = _Firma
        _Form.Importuj("Zamowienia.xlsx")

        Assert.Equal({"Z-1", "Z-2"}, Tabela("CDN.TraNag").Rows.Cast(Of DataRow).Select(Function(w) w("TrN_NumerObcy")))
        Assert.Equal({"23Pizza [duża] 32.50", "Zupa 12.00", "23Dostawa 3.50", "Dostawa 3.50"}, Linie(1))
        ' The status bar shows the last order handled, the third of three.
        Assert.Equal("(3/3)Pomijam dokument Z-3 - jest anulowany.", _Form.TSL_Status.Text)
    End Sub

End Class
