' Stand-in for the ERP's COM API, namespace CDNHlmn (the ERP is a host program that can't be had
' here): a sales document and its lines, as Module1 fills them; AdoSession.Save writes them.

Namespace CDNHlmn

    Public Class DokumentHaMag
        Private ReadOnly _Sesja As CDNBase.AdoSession
        Private _OryginalID As Integer

        Friend Sub New(ByVal pSesja As CDNBase.AdoSession)
            _Sesja = pSesja
        End Sub

        Friend Property ID As Integer
        Public Property Rodzaj As Integer
        Public Property TypDokumentu As Integer
        Public Property Korekta As Integer
        Public Property Bufor As Integer
        Public Property TypNB As Integer
        Public Property NumerPelny As String
        Public Property NumerObcy As String
        Public Property PodNazwa1 As String
        Public Property OdbNazwa1 As String
        Public Property OdbEmail As String
        Public Property KategoriaOpis As String
        Public Property DataDok As Date?
        Public Property DataSprzedazy As Date?
        Public Property DataWys As Date?
        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public ReadOnly Property Elementy As New CDNBase.ClientCollectionClass(Function() New ElementHaMagClass)
        Public ReadOnly Property Atrybuty As New CDNBase.ClientCollectionClass(Function() New CDNTwrb1.DokAtrybutClass)

        ''' <summary>
        ''' The document that this one corrects; setting it copies the original's lines into
        ''' Elementy, with their Lp.
        ''' </summary>
        Public Property OryginalID As Integer
            Get
                Return _OryginalID
            End Get
            Set(ByVal value As Integer)
                _OryginalID = value
                For Each w As DataRow In _Sesja.Login.Dane.Tables("CDN.TraElem").Select("TrE_TrNId = " & value, "TrE_Lp")
                    CDNBase.Firma.Wczytaj(Elementy.AddNew(), w)
                Next
            End Set
        End Property

        ''' <summary>
        ''' Fiscal printer stand-in: marks the saved document fiscalised.
        ''' </summary>
        Public Sub Fiskalizuj()
            _Sesja.Login.Dane.Tables("CDN.TraNag").Select("TrN_TrNID = " & ID)(0)("TrN_Fiskalny") = 1
            _Sesja.Login.Zapisz_Plik()
        End Sub
    End Class

    Public Class DokumentHaMagClass
        Inherits DokumentHaMag

        Friend Sub New(ByVal pSesja As CDNBase.AdoSession)
            MyBase.New(pSesja)
        End Sub
    End Class

    Public Class ElementHaMag
        ''' <summary>
        ''' 0 until the document is saved.
        ''' </summary>
        Public Property Lp As Integer
        Public Property TypNB As Integer
        Public Property TowarKod As String
        Public Property TowarNazwa As String
        Public Property KategoriaOpis As String
        Public Property Waluta As String
        Public Property IloscJM As Decimal
        Public Property Stawka As Decimal
        Public Property Cena0 As Decimal
        Public Property CenaT As Decimal
        Public Property CenaW As Decimal

        Public Sub UstawNazweTowaru(ByVal pNazwa As String)
            TowarNazwa = pNazwa
        End Sub

        Public Sub UstawCenewWalucie(ByVal pCena As Decimal, ByVal pWaluta As String)
            Cena0 = pCena
            CenaT = pCena
            CenaW = pCena
            Waluta = pWaluta
        End Sub
    End Class

    Public Class ElementHaMagClass
        Inherits ElementHaMag
    End Class

End Namespace
