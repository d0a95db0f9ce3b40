' Stand-in for JK_Bibliotekax_4, the maker's own library (not to be had here): the ERP login and
' session, the licence check, queries on the logged-in company, the status log window and the
' status bar.

Namespace JK_Bibliotekax_4

    Public Module Module_JK_OPT
        Public JK_OPT_Login As CDNBase.Login
        Public JK_OPT_Sesja As CDNBase.AdoSession
    End Module

    Public Module Module_JK_Licencja
        ''' <summary>
        ''' There is no licence server here, so the check always refuses: demo mode.
        ''' </summary>
        Public ReadOnly Property _Czy_Wersja_Demo As Boolean
            Get
                Return True
            End Get
        End Property
    End Module

    Public Module Module_JK_Funkcje
        ''' <summary>
        ''' The library's empty statement.
        ''' </summary>
        Public Sub oo()
        End Sub
    End Module

    Public Module Module_JK_Tabele
        ''' <summary>
        ''' Runs the query on the logged-in company: "*" or a list of columns, names in any case.
        ''' The stand-in does not use the last two arguments.
        ''' </summary>
        Public Function Tabela_Select(ByVal pKolumny As String, ByVal pTabela As String, ByVal pWarunek As String, ByVal pSortowanie As String, ByVal pFlaga As Boolean, ByVal pLiczba As Integer) As DataTable
            Dim _Widok As New DataView(JK_OPT_Login.Dane.Tables(pTabela), pWarunek, pSortowanie, DataViewRowState.CurrentRows)
            If pKolumny.Trim = "*" Then Return _Widok.ToTable()
            Return _Widok.ToTable(False, pKolumny.Split(","c).Select(Function(k) k.Trim).ToArray())
        End Function
    End Module

    ''' <summary>
    ''' The status log window: a line for each status text, a tree node for each step. Each line
    ''' also goes to standard output.
    ''' </summary>
    Public Class Form_Status
        Inherits Form

        Private Shared _Okno As Form_Status
        Friend ReadOnly LB_Opisy As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Friend ReadOnly TV_Opisy As New TreeView With {.Dock = DockStyle.Bottom, .Height = 150}

        Public Sub New()
            Text = "Status"
            Size = New Size(600, 450)
            Controls.Add(LB_Opisy)
            Controls.Add(TV_Opisy)
        End Sub

        Friend Shared Function Okno() As Form_Status
            If _Okno Is Nothing OrElse _Okno.IsDisposed Then
                _Okno = New Form_Status
                _Okno.Show()
            End If
            Return _Okno
        End Function
    End Class

    Public Module Module_Form_Status
        ''' <summary>
        ''' Adds a status line. The stand-in does not use the other arguments.
        ''' </summary>
        Public Sub Form_Status_Dodaj_Opis(ByVal pOpis As String, ByVal p2 As Boolean, ByVal p3 As String, ByVal p4 As Boolean, ByVal p5 As Boolean)
            Console.WriteLine(pOpis)
            Form_Status.Okno().LB_Opisy.Items.Add(pOpis)
        End Sub
    End Module

    Public Module Module_Form_StatusTree
        ''' <summary>
        ''' Adds a node to the status tree. The stand-in does not use the other arguments.
        ''' </summary>
        Public Sub Form_StatusTree_Opis_AddNew(ByVal p1 As Integer, ByVal pOpis As String, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Boolean, ByVal p7 As Integer, ByVal p8 As Integer)
            Console.WriteLine(pOpis)
            Form_Status.Okno().TV_Opisy.Nodes.Add(pOpis)
        End Sub

        ''' <summary>
        ''' Changes the last node: its text where one is given, and its image index. The stand-in
        ''' does not use the other arguments.
        ''' </summary>
        Public Sub Form_StatusTree_Opis_Zmien(ByVal p1 As Integer, ByVal pOpis As String, ByVal pIkona As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Boolean, ByVal p7 As Integer)
            Dim _Wezly = Form_Status.Okno().TV_Opisy.Nodes
            If _Wezly.Count = 0 Then Return
            If pOpis IsNot Nothing Then _Wezly(_Wezly.Count - 1).Text = pOpis
            _Wezly(_Wezly.Count - 1).ImageIndex = pIkona
        End Sub
    End Module

    Public Module Form_Pusta_Module
        ''' <summary>
        ''' Sets the form's status label (TSL_Status): its icon and text.
        ''' </summary>
        Public Sub TSL_Status_Ustaw_IkoneTekst(ByVal pForm As Object, ByVal pIkona As Image, ByVal pTekst As String, ByVal p4 As Boolean, ByVal p5 As Boolean)
            pForm.TSL_Status.Image = pIkona
            pForm.TSL_Status.Text = pTekst
        End Sub
    End Module

    Public Module Module_Bledy
        ''' <summary>
        ''' Logs the text and the exception's message as a status line.
        ''' </summary>
        Public Sub _Bledy_Obsluga_Komunikatow_Catch(ByVal pOpis As String, ByVal ex As Exception, ByVal p3 As Integer, ByVal p4 As Integer)
            Form_Status_Dodaj_Opis(pOpis & ex.Message, False, "", False, False)
        End Sub
    End Module

End Namespace
