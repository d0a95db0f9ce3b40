' Turns imported order rows into sales documents of type 302 in the ERP session and logs progress
' to the status window and status bar. Obsluga_Danych checks each order row against existing
' documents by foreign number and dispatches it: new orders go to Dodaj, edited ones to Koryguj,
' cancelled ones to KorygujDoZera, and all others are skipped. All three writers read position
' rows from JK_ImportFA._DataTable_Poz and open a new session through JK_OPT_Login.CreateSession
' for each document. They rely on the module fields (product ID, buffer flag, fiscalization flag,
' attribute definition IDs) being set before the first call. The shared counter licznik is raised
' once per processed row and is never reset here, so it keeps counting across calls.
Imports JK_Bibliotekax_4

Module Module1

    ''' <summary>
    ''' Product ID used for every line the writers create. Lines are told apart only by the name set
    ''' with UstawNazweTowaru.
    ''' </summary>
    Public pom_Towar_ID As Integer
    ''' <summary>
    ''' Written to Bufor on each new document and correction just before it is saved.
    ''' </summary>
    Public pBufor As Integer
    ''' <summary>
    ''' When True, Dodaj fiscalizes the invoice after saving it. The corrections never read this
    ''' flag.
    ''' </summary>
    Public pFiskalizuj As Boolean
    ''' <summary>
    ''' Shown as the total in Dodaj's "(n z ile)" progress text. It is not the local row count that
    ''' Obsluga_Danych shows.
    ''' </summary>
    Public ile As Integer
    ''' <summary>
    ''' Attribute definition ID (DeA_DeAId) whose value is the order number. Together with the next
    ''' two fields, it is attached to every document and correction.
    ''' </summary>
    Public pAtrIDZamowienia As Integer
    Public pAtrIDFirmy As Integer
    Public pAtrIDDostawcy As Integer

    ''' <summary>
    ''' Module-wide count of processed rows, checked against the demo limit. Every branch below
    ''' raises it exactly once per row: the skip branches directly, and Dodaj, Koryguj and
    ''' KorygujDoZera at their start.
    ''' </summary>
    Public licznik As Integer = 0

    ''' <summary>
    ''' Entry point for a batch of order header rows. Each row must carry "Nr zamówienia", "Status
    ''' zamówienia" and "Czy edytowane". _Form receives status-bar updates.
    ''' </summary>
    Sub Obsluga_Danych(ByVal pom_row() As DataRow, ByVal _Form As Object)
        Dim _DataTable_Tranag As DataTable


        Dim _DataTable_TraNagRelacje As DataTable

        ' Local position within this batch, used only for the "(n/total)" progress text. It is
        ' separate from the module counter licznik.
        Dim _licznik = 0
        Dim _ile As Integer = pom_row.Length

        ' Rows are handled strictly in order, and each is finished, including any save, before the
        ' next is examined.
        For Each _DataRow_Temp As DataRow In pom_row
            _licznik = _licznik + 1


            'Sprawdzam czy jest odznaczony limit na liczbę dokumentów
            If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True Then
                ' Demo limit: with licznik starting at 0, rows 1 to 11 are processed and the sub
                ' returns when it reaches the twelfth. The rest of the batch is dropped without a
                ' message.
                If licznik > 10 Then
                    Exit Sub
                End If
            End If

            '-- Sprawdzam czy już był dokument dodany ----------
            _DataTable_Tranag = Module_JK_Tabele.Tabela_Select("trn_Numerobcy, trn_trnid, trn_Bufor, Trn_NumerPelny", "cdn.tranag", "Trn_TypDokumentu = 302 and trn_Numerobcy = '" & _DataRow_Temp("Nr zamówienia").ToString.Replace("'", "''") & "' ", "", False, 0)
            '----------------------------------------------------------

            If _DataTable_Tranag.Rows.Count > 0 Then
                ' An existing document was found by matching trn_Numerobcy to the order number,
                ' which Dodaj stores in NumerObcy. Only the first matching row is used from here
                ' on. The status comparisons are case-insensitive because both sides are
                ' upper-cased.
                If Not _DataRow_Temp("Status zamówienia").ToString.ToUpper = "Anulowane".ToUpper Then
                    ' An existing document of a non-cancelled order is corrected only when the
                    ' order is flagged as edited ("Tak"). Otherwise it is skipped.
                    If _DataRow_Temp("Czy edytowane").ToString.ToUpper = "Tak".ToUpper Then

                        ' sprawdzam czy był skorygowany
                        _DataTable_TraNagRelacje = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "CDN.TraNagRelacje", "((TrR_FaId  = " & _DataTable_Tranag.Rows(0)("trn_trnid") & ") and ( (TrR_TrNTyp = 302001) or (TrR_TrNTyp = 302002) )) or ((TrR_TrNId = " & _DataTable_Tranag.Rows(0)("trn_trnid") & ") and ( (TrR_FaTyp  = 302001) OR (TrR_FaTyp  = 302002) ))", "", False, 0)
                        ' The relation query looks both ways for a link between this document and
                        ' a type 302001 or 302002 document. An empty result leads to Koryguj. Any
                        ' hit means the order was already corrected and is skipped.
                        If _DataTable_TraNagRelacje.Rows.Count = 0 Then
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Koryguję dokument " & _DataRow_Temp("Nr zamówienia") & " bo został zmieniony.", False, "", False, False)
                            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "(" & _licznik & "/" & _ile & ")" & "Koryguję dokument " & _DataRow_Temp("Nr zamówienia") & " bo został zmieniony.", False, False)
                            '---Koryguję dokument 
                            Koryguj(_DataRow_Temp, _DataTable_Tranag, _Form)
                        Else
                            '-- Muszę zwiększyć liczbę licznik aby nie został pokazany komunikat że nie można odjąć
                            JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                            ' Skipped rows still count, so the demo limit covers every row
                            ' examined and not only the documents written.
                            licznik = licznik + 1
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#NPomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - był już skorygowany.", False, "", False, False)
                            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "(" & _licznik & "/" & _ile & ")" & "Pomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - był już skorygowany.", False, False)
                            '-- Pomijam dokument - był już skorygowany.
                        End If
                    Else
                        '-- Muszę zwiększyć liczbę licznik aby nie został pokazany komunikat że nie można odjąć
                        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                        ' Same counting rule as the other skip branches: this edited-flag skip
                        ' raises licznik once.
                        licznik = licznik + 1
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#SPomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - nie był edytowany.", False, "", False, False)
                        JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "(" & _licznik & "/" & _ile & ")" & "Pomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - nie był edytowany.", False, False)
                    End If
                Else
                    '-- Mamy skorygować dokument do Zera
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Koryguję dokument " & _DataRow_Temp("Nr zamówienia") & " bo został anulowany.", False, "", False, False)
                    JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "Koryguję dokument " & _DataRow_Temp("Nr zamówienia") & " bo został anulowany.", False, False)
                    ' A cancelled order with an existing document is corrected to zero.
                    ' KorygujDoZera raises licznik itself, so this branch does not.
                    KorygujDoZera(_DataRow_Temp, _DataTable_Tranag, _Form)
                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                End If
            Else
                ' No document exists yet, so a non-cancelled order creates a new one. A cancelled
                ' order is only logged and counted.
                If Not _DataRow_Temp("Status zamówienia").ToString.ToUpper = "Anulowane".ToUpper Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Dodaję dokument " & _DataRow_Temp("Nr zamówienia"), False, "", False, False)
                    JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "(" & _licznik & "/" & _ile & ")" & "Dodaję dokument " & _DataRow_Temp("Nr zamówienia"), False, False)
                    Dodaj(_DataRow_Temp, _Form)

                Else

                    '-- Muszę zwiększyć liczbę licznik aby nie został pokazany komunikat że nie można odjąć
                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                    licznik = licznik + 1


                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#SPomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - jest anulowany.", False, "", False, False)
                    JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Uwaga_16x16, "(" & _licznik & "/" & _ile & ")" & "Pomijam dokument " & _DataRow_Temp("Nr zamówienia") & " - jest anulowany.", False, False)

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds and saves one new type 302 document for an order. Its lines come from the position
    ''' rows of that order: one line per non-deleted meal, plus delivery lines split by VAT rate.
    ''' </summary>
    Private Sub Dodaj(ByVal pRowNag As DataRow, ByVal _Form As Object)
        Dim _row() As DataRow


        Dim _RodzajDostawy As String

        ' Running total of gross delivery ("Dostawa") amounts for the order. As a Double it starts
        ' at 0.
        Dim pRozd_Vat As Double

        ' licznik is raised before anything else, so the row counts even if no positions exist or
        ' saving fails. The position rows are then taken for this order number, with quotes
        ' doubled for the filter, and sorted by "Stawka VAT" descending. That order decides the
        ' order of rates in _listaVat.
        Try
            '--------------------------------------------------
            '-- Mogę zwiększyć liczbę licznik przy dodawaniu dokumentu
            licznik = licznik + 1


            '------------------------------------------------------------------------------------
            _row = JK_ImportFA._DataTable_Poz.Select(" [Nr zamówienia] = '" & pRowNag("Nr zamówienia").ToString.Replace("'", "''") & "' ", "[Stawka VAT] desc")
            '-----------------------------------------------------------------------------------


            If _row.Length > 0 Then
                ' If the order has no position rows, none of this runs, and no document or session
                ' is created.
                Module_Form_Status.Form_Status_Dodaj_Opis("(" & licznik & " z " & ile & ") Generuję zapisy FA dla Kontrahenta: " & _row(0)("Imię") & " " & _row(0)("Nazwisko"), False, "", False, False)
                Module_Form_StatusTree.Form_StatusTree_Opis_AddNew(0, "(" & licznik & " z " & ile & ") Generuję zapisy FA dla Kontrahenta: " & _row(0)("Imię") & " " & _row(0)("Nazwisko"), 0, -1, 14, False, 0, 0)
                Form1.TSL_Status.Text = "(" & licznik & " z " & ile & ") Generuję zapisy FA dla Kontrahenta: " & _row(0)("Imię") & " " & _row(0)("Nazwisko")
                My.Application.DoEvents()

                ' A new session is opened per document. The created document belongs to it, and
                ' JK_OPT_Sesja.Save commits it.
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Dim DokHaMag As CDNHlmn.DokumentHaMag
                DokHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                DokHaMag.Rodzaj = 302000
                DokHaMag.TypDokumentu = 302


                '-- SZukam kontrahenta 
                Dim dokhamag_Podmiot As CDNHeal.Kontrahent


                _RodzajDostawy = pRowNag("Rodzaj m# dostawy")



                ' The contractor is always the record with Knt_KntID = 1. The actual buyer appears
                ' only as name text taken from the first position row.
                dokhamag_Podmiot = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                DokHaMag.Podmiot = dokhamag_Podmiot
                DokHaMag.TypNB = 2
                DokHaMag.PodNazwa1 = _row(0)("Imię") & " " & _row(0)("Nazwisko")
                DokHaMag.OdbNazwa1 = _row(0)("Imię") & " " & _row(0)("Nazwisko")
                ' If the e-mail is blank after trimming, the phone number is stored in OdbEmail
                ' instead. Concatenating with "" turns DBNull into an empty string.
                DokHaMag.OdbEmail = IIf((_row(0)("E-mail") & "").ToString.Trim <> "", _row(0)("E-mail") & "", _row(0)("Nr telefonu") & "")
                ' Only the first ten characters of the order date are parsed, so any time part is
                ' dropped. The same date is used for the document, sale and issue dates.
                DokHaMag.DataDok = CDate(Format(CDate(Mid(pRowNag("Data zamówienia").ToString, 1, 10)), "yyyy-MM-dd"))
                DokHaMag.DataSprzedazy = CDate(Format(CDate(Mid(pRowNag("Data zamówienia").ToString, 1, 10)), "yyyy-MM-dd"))
                DokHaMag.DataWys = CDate(Format(CDate(Mid(pRowNag("Data zamówienia").ToString, 1, 10)), "yyyy-MM-dd"))
                ' This foreign number is what Obsluga_Danych searches for later to detect that the
                ' order already has a document.
                DokHaMag.NumerObcy = pRowNag("Nr zamówienia")

                '-- formy płatności
                DokHaMag.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                Dim dokHaMag_Atrybuty As CDNTwrb1.DokAtrybutClass
                Dim dokHaMag_Atrybuty_Opis As CDNTwrb1.DokAtrybutClass
                Dim dokHaMag_Atrybuty_Dostawca As CDNTwrb1.DokAtrybutClass


                Dim pAtrybutNazwa As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutOpis As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutDostawca As CDNTwrb1.DefAtrybutClass



                '------- Dodanie Atrybutu ------------------------------------------------
                'Dodaję Atrybut ---- Nr FS -----
                Try
                    ' All three attributes sit in one Try block. A failure at any step leaves the
                    ' remaining attributes unset, and the document is still built and saved.
                    dokHaMag_Atrybuty = DokHaMag.Atrybuty.AddNew
                    pAtrybutNazwa = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDZamowienia)
                    dokHaMag_Atrybuty.DeAID = pAtrybutNazwa.ID

                    dokHaMag_Atrybuty.Wartosc = pRowNag("Nr zamówienia").ToString

                    dokHaMag_Atrybuty_Opis = DokHaMag.Atrybuty.AddNew
                    pAtrybutOpis = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDFirmy)
                    dokHaMag_Atrybuty_Opis.DeAID = pAtrybutOpis.ID
                    dokHaMag_Atrybuty_Opis.Wartosc = pRowNag("ID Firma").ToString

                    dokHaMag_Atrybuty_Dostawca = DokHaMag.Atrybuty.AddNew
                    pAtrybutDostawca = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDDostawcy)
                    dokHaMag_Atrybuty_Dostawca.DeAID = pAtrybutDostawca.ID
                    dokHaMag_Atrybuty_Dostawca.Wartosc = pRowNag("ID restauracji").ToString

                Catch ex As Exception

                    Module_JK_Funkcje.oo()
                End Try

                ' The document category text is the company name from the first position row.
                DokHaMag.KategoriaOpis = (_row(0)("Nazwa firmy") & "").ToString
                '--------------------------------------------------------------------------------------
                'Dodaję sumujące elementy wg stawek
                Dim _listaVat As New ArrayList
                ' _listaVat, _listaWartosci and _listaKategorie are index-aligned: entry i of each
                ' belongs to the i-th distinct rate seen.
                Dim _listaWartosci As New ArrayList
                Dim _listaKategorie As New ArrayList


                ' Rows marked "usunięte" are ignored. Rows whose meal name is "Dostawa" add to the
                ' delivery total instead of becoming lines. Both checks trim or upper-case before
                ' comparing.
                For Each pRow As DataRow In _row
                    If Not (pRow("Czy zmienione?") & "").ToString.ToUpper = "usunięte".ToUpper Then
                        If Not (pRow("Nazwa posiłku") & "").ToString.Trim.ToUpper = "Dostawa".ToUpper Then
                            Dim _ElementHMag As CDNHlmn.ElementHaMag
                            _ElementHMag = DokHaMag.Elementy.AddNew
                            Dim _Twr As CDNTwrb1.TowarClass
                            _Twr = JK_OPT_Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & pom_Towar_ID & " ")
                            ' Each position becomes one line with quantity 1 at its gross unit
                            ' price, so repeated meals appear as separate lines.
                            _ElementHMag.IloscJM = 1
                            _ElementHMag.TowarKod = _Twr.Kod
                            ' The rate text has its dot replaced by a comma before the implicit
                            ' conversion, which uses the current culture. For example, "0.23"
                            ' becomes "0,23" and then 23.
                            _ElementHMag.Stawka = (pRow("Stawka VAT") & "").ToString.Replace(".", ",") * 100

                            ' ArrayList.IndexOf compares by Equals on the boxed rate. The first
                            ' row with a given rate fixes that rate's supplier name, which later
                            ' labels its delivery line.
                            Dim w As Integer = _listaVat.IndexOf(_ElementHMag.Stawka)
                            If w = -1 Then
                                _listaVat.Add(_ElementHMag.Stawka)
                                _listaWartosci.Add(CDbl((pRow("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")))
                                _listaKategorie.Add((pRow("Nazwa dostawcy") & "").ToString)
                            Else
                                'pozycja znaleziona
                                _listaWartosci.Item(w) += CDbl((pRow("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ","))
                            End If

                            ' Names for rate 8 are the bare meal name. Other rates get the
                            ' whole-number rate as a prefix, for example "23Pizza". When the
                            ' variant column exists and is non-blank, " [variant]" is appended,
                            ' giving for example "23Pizza [Large]".
                            If JK_ImportFA._DataTable_Poz.Columns.Contains("Nazwa wariantu") Then
                                Select Case _ElementHMag.Stawka
                                    Case 8
                                        _ElementHMag.UstawNazweTowaru(((pRow("Nazwa posiłku") & "") & IIf(Not (pRow("Nazwa wariantu") & "").ToString.Trim = "", " [" & (pRow("Nazwa wariantu") & "") & "]", "")).ToString.Trim)
                                    Case Else
                                        _ElementHMag.UstawNazweTowaru(((Convert.ToInt32(_ElementHMag.Stawka) & pRow("Nazwa posiłku") & "") & IIf(Not (pRow("Nazwa wariantu") & "").ToString.Trim = "", " [" & (pRow("Nazwa wariantu") & "") & "]", "")).ToString.Trim)
                                End Select
                            Else
                                Select Case _ElementHMag.Stawka
                                    Case 8
                                        _ElementHMag.UstawNazweTowaru((pRow("Nazwa posiłku") & ""))
                                    Case Else
                                        _ElementHMag.UstawNazweTowaru((Convert.ToInt32(_ElementHMag.Stawka) & pRow("Nazwa posiłku") & ""))
                                End Select
                            End If


                            ' The gross unit price is parsed with the same dot-to-comma conversion
                            ' and set in PLN. The line category is the supplier name.
                            _ElementHMag.UstawCenewWalucie(CDbl((pRow("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")), "PLN")
                            _ElementHMag.KategoriaOpis = (pRow("Nazwa dostawcy") & "").ToString

                        Else
                            ' dodaję do wartości dostawy wartość przesłaną od zamawiającego
                            pRozd_Vat = pRozd_Vat + ((pRow("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ","))

                        End If
                    End If
                Next

                ''-- Dodaję dostawę do sumy w zależności od wartości VAT
                If pRozd_Vat > 0 Then
                    ' The delivery total is spread over one "Dostawa" line per distinct meal rate.
                    ' If no meal lines were added, _listaVat is empty and no delivery line is
                    ' created.
                    Dim _suma_poz As Double = 0
                    For i As Integer = 0 To _listaVat.Count - 1
                        ' Each rate's share is the plain quotient. Rounding happens only when the
                        ' price is set below.
                        Dim _kwota_dostawy As Double = pRozd_Vat / _listaVat.Count

                        Dim _ElementHMag As CDNHlmn.ElementHaMag
                        _ElementHMag = DokHaMag.Elementy.AddNew
                        Dim _Twr As CDNTwrb1.TowarClass
                        _Twr = JK_OPT_Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & pom_Towar_ID & " ")
                        _ElementHMag.IloscJM = 1
                        _ElementHMag.TowarKod = _Twr.Kod
                        ' Delivery lines reuse the product and the rate of the meals. Their name
                        ' follows the same rule: the bare name for rate 8, otherwise the rate as a
                        ' prefix.
                        _ElementHMag.Stawka = _listaVat.Item(i)

                        Select Case _listaVat.Item(i)
                            Case 8
                                _ElementHMag.UstawNazweTowaru("Dostawa")
                            Case Else
                                _ElementHMag.UstawNazweTowaru(CInt(_listaVat.Item(i)) & "Dostawa")
                        End Select


                        ' Every rate except the last gets its share rounded to 2 places away from
                        ' zero, and the last gets the remainder, so the lines add up to the total.
                        ' Example: 10.00 over three rates gives 3.33, 3.33 and 3.34.
                        If _listaVat.Count > 1 Then
                            If i < _listaVat.Count - 1 Then
                                _ElementHMag.UstawCenewWalucie(Math.Round(_kwota_dostawy, 2, MidpointRounding.AwayFromZero), "PLN")
                                _suma_poz = _suma_poz + Math.Round(_kwota_dostawy, 2, MidpointRounding.AwayFromZero)
                            Else
                                _ElementHMag.UstawCenewWalucie(pRozd_Vat - _suma_poz, "PLN")
                            End If
                        Else
                            _ElementHMag.UstawCenewWalucie(pRozd_Vat, "PLN")
                        End If
                        ' The delivery line carries the supplier name recorded for that rate.
                        _ElementHMag.KategoriaOpis = _listaKategorie.Item(i)

                    Next
                End If

                ''-- BUFOR
                DokHaMag.Bufor = pBufor
                ' The buffer flag must be set before the save. Save commits the whole document
                ' built above.
                JK_OPT_Sesja.Save(True)

                ''-- Fiskalizacja
                If pFiskalizuj = True Then
                    ' Fiscalization runs on the saved document and only when pFiskalizuj is set.
                    DokHaMag.Fiskalizuj()
                End If

                ' Marks the status-tree entry added above as finished.
                Module_Form_StatusTree.Form_StatusTree_Opis_Zmien(0, Nothing, 2, -1, 1, False, 0)


            Else
                '-- MUszę zwiększyć liczbę licznik aby nie został pokazany komunikat że nie można dodać
                Module_JK_Funkcje.oo()
            End If

        Catch ex As Exception
            ' Any failure from the position select to fiscalization lands here. It is logged, the
            ' status bar shows the message, and the batch goes on with the next row.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd generowania zapisu! ", ex, 1, 20)
            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Uwaga_16x16_czerwone, "Błąd generowania zapisu! " & vbNewLine & ex.Message, False, False)
        End Try
        ' Keeps the UI responsive between documents.
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds a correction (Rodzaj 302001) of an existing document for an edited order. Unchanged
    ''' lines are removed from it, "dodane" rows are added as new lines, and the "usunięte" value is
    ''' offset against the added prices.
    ''' </summary>
    Private Sub Koryguj(ByVal pRowNag As DataRow, ByVal pTab As DataTable, ByVal _Form As Object)
        Try
            '-- Mogę zwiększyć liczbę licznik przy korekcie dokumentu
            licznik = licznik + 1

            ' A correction is only attempted when the found document has trn_Bufor = 0. Otherwise
            ' only a message is written, naming it as buffered (1) or cancelled (any other value).
            If pTab.Rows(0)("trn_Bufor") = 0 Then
                '-- Muszę pooznaczyć Id pozycjie usunięte tak by nie wywalić ich źle 


                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Dim DokHaMag As CDNHlmn.DokumentHaMagClass
                DokHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                DokHaMag.Rodzaj = 302001
                DokHaMag.TypDokumentu = 302

                ' The loops below read DokHaMag.Elementy right after OryginalID is set. They rely
                ' on it holding the lines of the document being corrected.
                DokHaMag.Korekta = 1

                DokHaMag.OryginalID = pTab.Rows(0)("Trn_TrnID")

                Dim dokhamag_Atrybuty As CDNTwrb1.DokAtrybutClass
                Dim dokhamag_Atrybuty_Opis As CDNTwrb1.DokAtrybutClass
                Dim dokhamag_Atrybuty_Dostawca As CDNTwrb1.DokAtrybutClass


                Dim pAtrybutNazwa As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutOpis As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutDostawca As CDNTwrb1.DefAtrybutClass


                '------- Dodanie Atrybutu ------------------------------------------------
                'Dodaję Atrybut ---- Nr FS -----
                Try
                    ' Same three attributes as in Dodaj, with the same all-or-nothing Try block. A
                    ' failure does not stop the correction.
                    dokhamag_Atrybuty = DokHaMag.Atrybuty.AddNew
                    pAtrybutNazwa = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDZamowienia)
                    dokhamag_Atrybuty.DeAID = pAtrybutNazwa.ID

                    dokhamag_Atrybuty.Wartosc = pRowNag("Nr zamówienia").ToString

                    dokhamag_Atrybuty_Opis = DokHaMag.Atrybuty.AddNew
                    pAtrybutOpis = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDFirmy)
                    dokhamag_Atrybuty_Opis.DeAID = pAtrybutOpis.ID
                    dokhamag_Atrybuty_Opis.Wartosc = pRowNag("ID Firma").ToString

                    dokhamag_Atrybuty_Dostawca = DokHaMag.Atrybuty.AddNew
                    pAtrybutDostawca = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDDostawcy)
                    dokhamag_Atrybuty_Dostawca.DeAID = pAtrybutDostawca.ID
                    dokhamag_Atrybuty_Dostawca.Wartosc = pRowNag("ID restauracji").ToString
                Catch ex As Exception
                    Module_JK_Funkcje.oo()
                End Try


                ' Holds Lp values of copied lines to remove. It is filled from unchanged rows and
                ' emptied into deletions near the end.
                Dim pListContainDeleted As New ArrayList

                '--------------------------------------------------------------------------------------------------
                Dim _row_tow() As DataRow
                '-- Muszę skorygować ilości 
                '-- dodać pozycje
                '-- kasować tych co nie podeszli
                '--------------------------------------------------------------------------------------------------


                '-- Najpierw tylko te które nie są usunięte  
                _row_tow = JK_ImportFA._DataTable_Poz.Select("([Czy zmienione?] is null or [Czy zmienione?] = '' ) and  [Nr zamówienia] = '" & pRowNag("Nr zamówienia").ToString.Replace("'", "''") & "' ", "[Czy zmienione?] desc")


                ' pListContainDeleted collects the Lp of elements whose name matches an unchanged
                ' row. Those elements are deleted from the correction below, so it keeps only the
                ' other lines. The scan starts from the last element each time and stops at the
                ' first match. Two unchanged rows with the same meal name therefore mark the same
                ' element twice, not two elements.
                For i As Integer = 0 To _row_tow.Length - 1
                    Dim _elementy As CDNBase.ClientCollectionClass = DokHaMag.Elementy
                    For j As Integer = _elementy.Count - 1 To 0 Step -1
                        Dim t As CDNHlmn.ElementHaMagClass = _elementy(j)
                        ' Names are compared trimmed and upper-cased against the bare meal name. A
                        ' copied line that Dodaj named with a rate prefix or variant, such as
                        ' "23Pizza", does not match the row "Pizza" and stays in the correction.
                        If t.TowarNazwa.ToUpper.Trim = _row_tow(i)("Nazwa posiłku").ToString.ToUpper.Trim Then
                            pListContainDeleted.Add(t.Lp)
                            Exit For
                        End If
                    Next
                Next


                '-- Teraz te dodane i usunięte
                Dim cenaUsuniete As Double
                ' Sums the gross prices of rows marked "usunięte" for this order, using the same
                ' dot-to-comma conversion. These rows add no lines.
                cenaUsuniete = 0
                _row_tow = JK_ImportFA._DataTable_Poz.Select("([Czy zmienione?] = 'usunięte' ) and  [Nr zamówienia] = '" & pRowNag("Nr zamówienia").ToString.Replace("'", "''") & "' ", "[Czy zmienione?] desc")
                For i As Integer = 0 To _row_tow.Length - 1  ' obliczam cenę pozycji usuniętap
                    cenaUsuniete = cenaUsuniete + (_row_tow(i)("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")
                Next

                Dim cenaDodane As Double
                ' Each "dodane" row becomes a new line. The price adjustment below tells these
                ' lines apart from the copied ones by Lp = 0.
                cenaDodane = 0
                _row_tow = JK_ImportFA._DataTable_Poz.Select("[Czy zmienione?] = 'dodane' and  [Nr zamówienia] = '" & pRowNag("Nr zamówienia").ToString.Replace("'", "''") & "' ", "[Czy zmienione?] desc")
                For i As Integer = 0 To _row_tow.Length - 1
                    ' dodanie elementu 
                    Dim _ElementHMag As CDNHlmn.ElementHaMagClass
                    _ElementHMag = DokHaMag.Elementy.AddNew

                    Dim pTwr As CDNTwrb1.TowarClass
                    pTwr = JK_OPT_Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & pom_Towar_ID & " ")


                    ' Quantity is not set on added lines, unlike in Dodaj.
                    _ElementHMag.TypNB = 2
                    _ElementHMag.TowarKod = pTwr.Kod
                    If JK_ImportFA._DataTable_Poz.Columns.Contains("Nazwa wariantu") Then
                        _ElementHMag.UstawNazweTowaru(((_row_tow(i)("Nazwa posiłku") & "") & IIf(Not (_row_tow(i)("Nazwa wariantu") & "").ToString.Trim = "", " [" & (_row_tow(i)("Nazwa wariantu") & "") & "]", "")).ToString.Trim)
                    Else
                        _ElementHMag.UstawNazweTowaru((_row_tow(i)("Nazwa posiłku") & ""))
                    End If
                    ' Added lines get the meal name without a rate prefix, and the same rate
                    ' conversion as in Dodaj.
                    _ElementHMag.Stawka = (_row_tow(i)("Stawka VAT") & "").ToString.Replace(".", ",") * 100


                    ' Cena0, CenaT and CenaW all get the gross price rounded to 2 places away from
                    ' zero. The same rounded value feeds cenaDodane.
                    _ElementHMag.Cena0 = Math.Round(CDbl((_row_tow(i)("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)
                    _ElementHMag.CenaT = Math.Round(CDbl((_row_tow(i)("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)
                    _ElementHMag.CenaW = Math.Round(CDbl((_row_tow(i)("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)
                    cenaDodane = cenaDodane + Math.Round(CDbl((_row_tow(i)("Cena jedn# brutto sprzedaży") & "").ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)

                    _ElementHMag.KategoriaOpis = (_row_tow(i)("Nazwa dostawcy") & "").ToString
                Next


                ' With removed value equal to or above added value, the added lines keep their
                ' prices unchanged.
                If cenaUsuniete < cenaDodane Then
                    ' Spreads the excess of added over removed value evenly over the added rows.
                    ' _row_tow was last set to the "dodane" rows, so its length is their count.
                    ' Example: added 30.00, removed 10.00, two added rows gives 10.00 off each
                    ' line, leaving 10.00 in total. With three added rows the share is 6.67, so
                    ' 20.01 comes off and 9.99 is left.
                    Dim modyfikacja = Math.Round((cenaDodane - cenaUsuniete) / _row_tow.Length, 2, MidpointRounding.ToEven)
                    Dim cenaNowa As Double = 0
                    ' Only the newly added lines (Lp = 0) are reduced. The status text shows the
                    ' old and new CenaT with the "### ##0.00" format. cenaNowa collects the new
                    ' prices.
                    For Each _ElementHMag As CDNHlmn.ElementHaMagClass In DokHaMag.Elementy
                        If _ElementHMag.Lp = 0 Then
                            Module_Form_Status.Form_Status_Dodaj_Opis("Modyfikuję cenę towaru (" & _ElementHMag.TowarNazwa & ") z " & Format(_ElementHMag.CenaT, "### ##0.00") & " na " & Format(_ElementHMag.CenaT - IIf(modyfikacja > 0, modyfikacja, modyfikacja * -1), "### ##0.00"), False, "", False, False)
                            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "Modyfikuję cenę towaru (" & _ElementHMag.TowarNazwa & ") z " & Format(_ElementHMag.CenaT, "### ##0.00") & " na " & Format(_ElementHMag.CenaT - IIf(modyfikacja > 0, modyfikacja, modyfikacja * -1), "### ##0.00"), False, False)
                            _ElementHMag.CenaT = _ElementHMag.CenaT - IIf(modyfikacja > 0, modyfikacja, modyfikacja * -1)
                            cenaNowa = cenaNowa + _ElementHMag.CenaT
                        End If
                    Next
                End If


                ' The walk runs backwards so that deleting an element does not shift the indexes
                ' still to be visited.
                Dim _elementy_kasuj As CDNBase.ClientCollectionClass = DokHaMag.Elementy
                For i2 As Integer = _elementy_kasuj.Count - 1 To 0 Step -1
                    Dim Element As CDNHlmn.ElementHaMagClass = _elementy_kasuj(i2)
                    If pListContainDeleted.IndexOf(Element.Lp) > -1 Then
                        _elementy_kasuj.Delete(_elementy_kasuj(i2))
                    End If
                Next
                Module_JK_Funkcje.oo()

                ' The correction is saved with the module buffer flag. Unlike Dodaj, no
                ' fiscalization follows.
                DokHaMag.Bufor = pBufor
                JK_OPT_Sesja.Save(True)
                Module_JK_Funkcje.oo()
            Else

                ' Trn_Bufor = 1 is reported as "buforze", and any other non-zero value as
                ' "anulowany".
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CDokument " & pTab.Rows(0)("Trn_NumerPelny") & " jest w " & IIf(pTab.Rows(0)("Trn_Bufor") = 1, "buforze", "anulowany") & ", nie mogę go skorygować!", False, "", False, False)
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Uwaga_16x16_czerwone, "Dokument " & pTab.Rows(0)("Trn_NumerPelny") & vbNewLine & " jest w " & IIf(pTab.Rows(0)("Trn_Bufor") = 1, "buforze", "anulowany") & ", nie mogę go skorygować!", False, False)

            End If

        Catch ex As Exception

            ' Errors are logged and shown on the status bar, and processing continues with the
            ' next order row.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd generowania zapisu! ", ex, 1, 20)
            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Uwaga_16x16_czerwone, "Błąd generowania zapisu! " & vbNewLine & ex.Message, False, False)
        End Try
        ' Yields to the UI after each correction attempt.
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates a correction of the existing invoice for a cancelled order: every copied element
    ''' gets quantity 0.
    ''' </summary>
    Private Sub KorygujDoZera(ByVal pRowNag As DataRow, ByVal pTab As DataTable, ByVal _Form As Object)
        ' licznik is raised inside the Try block first, so the row counts even when the correction
        ' fails or is refused.
        Try
            '-- Mogę zwiększyć liczbę licznik przy korekcie dokumentu
            licznik = licznik + 1

            ' As in Koryguj, only a document with trn_Bufor = 0 is corrected. Otherwise a message
            ' explains why not.
            If pTab.Rows(0)("trn_Bufor") = 0 Then
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Dim oDokHaMagKor_doZera = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                oDokHaMagKor_doZera.Rodzaj = 302001
                oDokHaMagKor_doZera.TypDokumentu = 302
                oDokHaMagKor_doZera.Korekta = 1
                ' Here the buffer flag is set before the lines are touched, rather than just
                ' before saving as in the other writers.
                oDokHaMagKor_doZera.Bufor = pBufor
                oDokHaMagKor_doZera.OryginalID = pTab.Rows(0)("Trn_TrnID")
                ' Every line in Elementy after OryginalID is set gets quantity 0, so the saved
                ' correction brings the document to zero.
                For Each _ElementHMag As CDNHlmn.ElementHaMagClass In oDokHaMagKor_doZera.Elementy
                    _ElementHMag.IloscJM = 0
                Next


                Dim dokhamag_Atrybuty As CDNTwrb1.DokAtrybutClass
                Dim dokhamag_Atrybuty_Opis As CDNTwrb1.DokAtrybutClass
                Dim dokhamag_Atrybuty_Dostawca As CDNTwrb1.DokAtrybutClass


                Dim pAtrybutNazwa As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutOpis As CDNTwrb1.DefAtrybutClass
                Dim pAtrybutDostawca As CDNTwrb1.DefAtrybutClass


                '------- Dodanie Atrybutu ------------------------------------------------
                'Dodaję Atrybut ---- Nr FS -----
                Try
                    ' Same attribute block as in the other writers. A failure leaves some
                    ' attributes unset and the save still runs.
                    dokhamag_Atrybuty = oDokHaMagKor_doZera.Atrybuty.AddNew
                    pAtrybutNazwa = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDZamowienia)
                    dokhamag_Atrybuty.DeAID = pAtrybutNazwa.ID

                    dokhamag_Atrybuty.Wartosc = pRowNag("Nr zamówienia").ToString

                    dokhamag_Atrybuty_Opis = oDokHaMagKor_doZera.Atrybuty.AddNew
                    pAtrybutOpis = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDFirmy)
                    dokhamag_Atrybuty_Opis.DeAID = pAtrybutOpis.ID
                    dokhamag_Atrybuty_Opis.Wartosc = pRowNag("ID Firma").ToString

                    dokhamag_Atrybuty_Dostawca = oDokHaMagKor_doZera.Atrybuty.AddNew
                    pAtrybutDostawca = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & pAtrIDDostawcy)
                    dokhamag_Atrybuty_Dostawca.DeAID = pAtrybutDostawca.ID
                    dokhamag_Atrybuty_Dostawca.Wartosc = pRowNag("ID restauracji").ToString
                Catch ex As Exception
                    Module_JK_Funkcje.oo()
                End Try

                ' Saves the zero correction. There is no fiscalization and no status-tree update.
                JK_OPT_Sesja.Save(True)
            Else
                ' Same refusal message as in Koryguj, chosen by the Trn_Bufor value.
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CDokument " & pTab.Rows(0)("Trn_NumerPelny") & " jest w " & IIf(pTab.Rows(0)("Trn_Bufor") = 1, "buforze", "anulowany") & ", nie mogę go skorygować!", False, "", False, False)
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Uwaga_16x16_czerwone, "Dokument " & pTab.Rows(0)("Trn_NumerPelny") & vbNewLine & " jest w " & IIf(pTab.Rows(0)("Trn_Bufor") = 1, "buforze", "anulowany") & ", nie mogę go skorygować!", False, False)
            End If

        Catch ex As Exception
            ' Errors are only logged here. Unlike Dodaj and Koryguj, the status bar is not
            ' updated.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd generowania zapisu! ", ex, 1, 20)
        End Try

        ' Yields to the UI before Obsluga_Danych moves to the next row.
        My.Application.DoEvents()
    End Sub

End Module
