' Stand-in for the ERP's COM API, namespace CDNBase (the ERP is a host program that can't be had
' here). A company is a DataSet kept in <Firma>.xml: its tables are defined below, the file is read
' at login and written after each save.

Namespace CDNBase

    ''' <summary>
    ''' The ERP itself: logs an operator into a company.
    ''' </summary>
    Public Class Application
        ''' <summary>
        ''' Opens the company file; the stand-in keeps no operators, so the operator and password
        ''' are not checked.
        ''' </summary>
        Public Function Login(ByVal pOperator As String, ByVal pHaslo As String, ByVal pFirma As String) As Login
            Return New Login(pFirma)
        End Function
    End Class

    ''' <summary>
    ''' A logged-in company: its tables and the file they are kept in. A relative company name is
    ''' resolved against the program's folder, a rooted one is used as it is.
    ''' </summary>
    Public Class Login
        Friend ReadOnly Dane As DataSet = Firma.Nowa()
        Private ReadOnly _Plik As String

        Friend Sub New(ByVal pFirma As String)
            _Plik = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pFirma & ".xml")
            Dane.ReadXml(_Plik, XmlReadMode.IgnoreSchema)
        End Sub

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Me)
        End Function

        Friend Sub Zapisz_Plik()
            Dane.WriteXml(_Plik)
        End Sub
    End Class

    ''' <summary>
    ''' A session: hands out the ERP's collections and saves the documents added in it.
    ''' </summary>
    Public Class AdoSession
        Friend ReadOnly Login As Login
        Private ReadOnly _Dokumenty As ClientCollectionClass

        Friend Sub New(ByVal pLogin As Login)
            Login = pLogin
            _Dokumenty = New ClientCollectionClass(Function() New CDNHlmn.DokumentHaMagClass(Me))
        End Sub

        Public Function CreateObject(ByVal pNazwa As String) As Object
            Select Case pNazwa
                Case "CDN.DokumentyHaMag"
                    Return _Dokumenty
                Case "CDN.Kontrahenci"
                    Return Slownik(pNazwa, Function(w) New CDNHeal.Kontrahent With {.ID = w("Knt_KntID")})
                Case "CDN.Towary"
                    Return Slownik(pNazwa, Function(w) New CDNTwrb1.TowarClass With {.Kod = w("Twr_Kod")})
                Case "CDN.DefAtrybuty"
                    Return Slownik(pNazwa, Function(w) New CDNTwrb1.DefAtrybutClass With {.ID = w("DeA_DeAId")})
                Case "CDN.FormyPlatnosci"
                    Return Slownik(pNazwa, Function(w) New CDNHeal.FormaPlatnosci With {.ID = w("FPl_FPlId")})
            End Select
            Throw New ArgumentException("Nieznany obiekt " & pNazwa)
        End Function

        Private Function Slownik(ByVal pTabela As String, ByVal pOpakuj As Func(Of DataRow, Object)) As ClientCollectionClass
            Return New ClientCollectionClass(Nothing, Login.Dane.Tables(pTabela), pOpakuj)
        End Function

        ''' <summary>
        ''' Writes the session's new documents: header with its number, lines (new lines get the
        ''' next Lp), attributes and, for a correction, the relation to the original; then the file.
        ''' </summary>
        Public Sub Save(Optional ByVal pParametr As Object = Nothing)
            Dim _Nag = Login.Dane.Tables("CDN.TraNag")
            Dim _Elem = Login.Dane.Tables("CDN.TraElem")
            For Each d As CDNHlmn.DokumentHaMagClass In _Dokumenty
                If d.ID <> 0 Then Continue For
                d.ID = _Nag.Rows.Count + 1
                d.NumerPelny = "FA/" & d.ID & "/" & Today.Year
                Dim _Wiersz = _Nag.NewRow()
                Firma.Przepisz(d, _Wiersz)
                _Wiersz("TrN_TrNID") = d.ID
                If d.Podmiot IsNot Nothing Then _Wiersz("TrN_PodmiotID") = d.Podmiot.ID
                If d.FormaPlatnosci IsNot Nothing Then _Wiersz("TrN_FPlId") = d.FormaPlatnosci.ID
                _Nag.Rows.Add(_Wiersz)

                Dim _Lp = 0
                For Each e As CDNHlmn.ElementHaMag In d.Elementy
                    _Lp = Math.Max(_Lp, e.Lp)
                Next
                For Each e As CDNHlmn.ElementHaMag In d.Elementy
                    If e.Lp = 0 Then _Lp += 1 : e.Lp = _Lp
                    Dim _Element = _Elem.NewRow()
                    Firma.Przepisz(e, _Element)
                    _Element("TrE_TrNId") = d.ID
                    _Elem.Rows.Add(_Element)
                Next
                For Each a As CDNTwrb1.DokAtrybutClass In d.Atrybuty
                    Login.Dane.Tables("CDN.DokAtrybuty").Rows.Add(d.ID, a.DeAID, a.Wartosc)
                Next
                If d.OryginalID <> 0 Then
                    Login.Dane.Tables("CDN.TraNagRelacje").Rows.Add(d.ID, d.Rodzaj, d.OryginalID, _Nag.Select("TrN_TrNID = " & d.OryginalID)(0)("TrN_Rodzaj"))
                End If
            Next
            Login.Zapisz_Plik()
        End Sub
    End Class

    ''' <summary>
    ''' A collection of the ERP: items added with AddNew, or, for a dictionary of the company, the
    ''' first row that a filter finds (Item("Knt_KntID = 1")).
    ''' </summary>
    Public Class ClientCollectionClass
        Implements IEnumerable

        Private ReadOnly _Lista As New ArrayList
        Private ReadOnly _Nowy As Func(Of Object)
        Private ReadOnly _Tabela As DataTable
        Private ReadOnly _Opakuj As Func(Of DataRow, Object)

        Friend Sub New(ByVal pNowy As Func(Of Object), Optional ByVal pTabela As DataTable = Nothing, Optional ByVal pOpakuj As Func(Of DataRow, Object) = Nothing)
            _Nowy = pNowy
            _Tabela = pTabela
            _Opakuj = pOpakuj
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Lista.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                If Not TypeOf index Is String Then Return _Lista(index)
                Dim _Wiersze = _Tabela.Select(index)
                If _Wiersze.Length = 0 Then Throw New KeyNotFoundException("Nie znaleziono " & _Tabela.TableName & ": " & index)
                Return _Opakuj(_Wiersze(0))
            End Get
        End Property

        Public Function AddNew() As Object
            Dim _Obiekt = _Nowy()
            _Lista.Add(_Obiekt)
            Return _Obiekt
        End Function

        Public Sub Delete(ByVal pObiekt As Object)
            _Lista.Remove(pObiekt)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Lista.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The company's tables, and the copying of an object's values to and from a row: a column
    ''' takes the property named as the column after its prefix (TrN_Rodzaj: Rodzaj).
    ''' </summary>
    Friend Module Firma
        Friend Function Nowa() As DataSet
            Dim _Dane As New DataSet("Firma")
            Tabela(_Dane, "CDN.Kontrahenci", "Knt_KntID", "Knt_Kod Knt_Nazwa1")
            Tabela(_Dane, "CDN.Towary", "Twr_TwrID", "Twr_Kod Twr_Nazwa")
            Tabela(_Dane, "CDN.DefAtrybuty", "DeA_DeAId", "DeA_Kod")
            Tabela(_Dane, "CDN.FormyPlatnosci", "FPl_FPlId", "FPl_Nazwa")
            Tabela(_Dane, "CDN.TraNag", "TrN_TrNID TrN_Rodzaj TrN_TypDokumentu TrN_Bufor TrN_Korekta TrN_TypNB TrN_PodmiotID TrN_FPlId TrN_Fiskalny",
                   "TrN_NumerPelny TrN_NumerObcy TrN_PodNazwa1 TrN_OdbNazwa1 TrN_OdbEmail TrN_KategoriaOpis", "", "TrN_DataDok TrN_DataSprzedazy TrN_DataWys")
            Tabela(_Dane, "CDN.TraElem", "TrE_TrNId TrE_Lp TrE_TypNB", "TrE_TowarKod TrE_TowarNazwa TrE_Waluta TrE_KategoriaOpis", "TrE_IloscJM TrE_Stawka TrE_Cena0 TrE_CenaT TrE_CenaW")
            Tabela(_Dane, "CDN.DokAtrybuty", "DAt_TrNID DAt_DeAID", "DAt_Wartosc")
            Tabela(_Dane, "CDN.TraNagRelacje", "TrR_TrNId TrR_TrNTyp TrR_FaId TrR_FaTyp", "")
            Return _Dane
        End Function

        Private Sub Tabela(ByVal pDane As DataSet, ByVal pNazwa As String, ByVal pLiczby As String, ByVal pTeksty As String, Optional ByVal pKwoty As String = "", Optional ByVal pDaty As String = "")
            Dim _Tabela = pDane.Tables.Add(pNazwa)
            Dim _Typy = {GetType(Integer), GetType(String), GetType(Decimal), GetType(Date)}
            Dim _Kolumny = {pLiczby, pTeksty, pKwoty, pDaty}
            For i = 0 To 3
                For Each k In _Kolumny(i).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    _Tabela.Columns.Add(k, _Typy(i))
                Next
            Next
        End Sub

        Friend Sub Przepisz(ByVal pObiekt As Object, ByVal pWiersz As DataRow)
            For Each c As DataColumn In pWiersz.Table.Columns
                Dim p = pObiekt.GetType().GetProperty(c.ColumnName.Substring(4))
                If p IsNot Nothing Then pWiersz(c) = If(p.GetValue(pObiekt), DBNull.Value)
            Next
        End Sub

        Friend Sub Wczytaj(ByVal pObiekt As Object, ByVal pWiersz As DataRow)
            For Each c As DataColumn In pWiersz.Table.Columns
                Dim p = pObiekt.GetType().GetProperty(c.ColumnName.Substring(4))
                If p IsNot Nothing AndAlso Not IsDBNull(pWiersz(c)) Then p.SetValue(pObiekt, pWiersz(c))
            Next
        End Sub
    End Module

End Namespace
