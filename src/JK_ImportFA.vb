''' <summary>
''' The workbook of orders: its lines (sheet Pozycje), which Module1 reads, and the reading of it.
''' </summary>
Module JK_ImportFA

    Public _DataTable_Poz As DataTable

    ''' <summary>
    ''' Reads every sheet of the workbook, the first row as the header. Columns are String, named
    ''' as the Excel OLE DB driver names them ("." becomes "#"); empty cells are DBNull. Fills
    ''' _DataTable_Poz from sheet Pozycje and returns sheet Zamówienia, one row per order.
    ''' </summary>
    Public Function Wczytaj_Plik(ByVal pPlik As String) As DataTable
        Dim _Arkusze As New Dictionary(Of String, DataTable)
        Using _Strumien = File.Open(pPlik, FileMode.Open, FileAccess.Read), _Czytnik = ExcelReaderFactory.CreateReader(_Strumien)
            Do
                Dim _Tabela As New DataTable(_Czytnik.Name)
                Do While _Czytnik.Read()
                    If _Tabela.Columns.Count = 0 Then
                        For i = 0 To _Czytnik.FieldCount - 1
                            _Tabela.Columns.Add((_Czytnik.GetValue(i) & "").Replace(".", "#"), GetType(String))
                        Next
                    Else
                        Dim _Wiersz = _Tabela.NewRow()
                        For i = 0 To _Tabela.Columns.Count - 1
                            Dim _Wartosc = _Czytnik.GetValue(i) & ""
                            If _Wartosc <> "" Then _Wiersz(i) = _Wartosc
                        Next
                        _Tabela.Rows.Add(_Wiersz)
                    End If
                Loop
                _Arkusze(_Czytnik.Name) = _Tabela
            Loop While _Czytnik.NextResult()
        End Using
        _DataTable_Poz = _Arkusze("Pozycje")
        Return _Arkusze("Zamówienia")
    End Function

End Module
