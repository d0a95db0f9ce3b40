' Stand-in for the ERP's COM API, namespaces CDNHeal and CDNTwrb1 (the ERP is a host program that
' can't be had here): the dictionary entries and attributes that Module1 reads and sets.

Namespace CDNHeal

    Public Class Kontrahent
        Public Property ID As Integer
    End Class

    Public Class FormaPlatnosci
        Public Property ID As Integer
    End Class

End Namespace

Namespace CDNTwrb1

    Public Class TowarClass
        Public Property Kod As String
    End Class

    Public Class DefAtrybutClass
        Public Property ID As Integer
    End Class

    Public Class DokAtrybutClass
        Public Property DeAID As Integer
        Public Property Wartosc As String
    End Class

End Namespace
