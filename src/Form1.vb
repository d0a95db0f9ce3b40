Imports JK_Bibliotekax_4

''' <summary>
''' The main window: picks the workbook and imports its orders into the ERP.
''' </summary>
Public Class Form1

    Private Sub BT_Wybierz_Click(sender As Object, e As EventArgs) Handles BT_Wybierz.Click
        If OFD_Plik.ShowDialog(Me) = DialogResult.OK Then TB_Plik.Text = OFD_Plik.FileName
    End Sub

    Private Sub BT_Importuj_Click(sender As Object, e As EventArgs) Handles BT_Importuj.Click
        Importuj(TB_Plik.Text)
    End Sub

    ''' <summary>
    ''' Loads the workbook, logs in to the ERP once, and hands the orders to Obsluga_Danych with
    ''' the settings of the import.
    ''' </summary>
    Friend Sub Importuj(ByVal pPlik As String)
        Dim _Zamowienia As DataTable
        Try
            _Zamowienia = JK_ImportFA.Wczytaj_Plik(pPlik)
            If JK_OPT_Login Is Nothing Then JK_OPT_Login = New CDNBase.Application().Login(My.Settings.Operator, My.Settings.Haslo, My.Settings.Firma)
        Catch ex As Exception
            MessageBox.Show(Me, "Nie mogę rozpocząć importu z pliku " & pPlik & ":" & vbNewLine & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        pom_Towar_ID = My.Settings.Towar_ID
        pBufor = My.Settings.Bufor
        pFiskalizuj = My.Settings.Fiskalizuj
        pAtrIDZamowienia = My.Settings.AtrIDZamowienia
        pAtrIDFirmy = My.Settings.AtrIDFirmy
        pAtrIDDostawcy = My.Settings.AtrIDDostawcy
        ile = _Zamowienia.Rows.Count
        Obsluga_Danych(_Zamowienia.Select(), Me)
    End Sub

End Class
