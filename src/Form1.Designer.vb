<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TB_Plik = New System.Windows.Forms.TextBox()
        Me.BT_Wybierz = New System.Windows.Forms.Button()
        Me.BT_Importuj = New System.Windows.Forms.Button()
        Me.SS_Status = New System.Windows.Forms.StatusStrip()
        Me.TSL_Status = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OFD_Plik = New System.Windows.Forms.OpenFileDialog()
        Me.SS_Status.SuspendLayout()
        Me.SuspendLayout()
        '
        'TB_Plik
        '
        Me.TB_Plik.Location = New System.Drawing.Point(12, 14)
        Me.TB_Plik.Name = "TB_Plik"
        Me.TB_Plik.Size = New System.Drawing.Size(420, 20)
        '
        'BT_Wybierz
        '
        Me.BT_Wybierz.Location = New System.Drawing.Point(438, 12)
        Me.BT_Wybierz.Name = "BT_Wybierz"
        Me.BT_Wybierz.Size = New System.Drawing.Size(30, 23)
        Me.BT_Wybierz.Text = "..."
        '
        'BT_Importuj
        '
        Me.BT_Importuj.Location = New System.Drawing.Point(474, 12)
        Me.BT_Importuj.Name = "BT_Importuj"
        Me.BT_Importuj.Size = New System.Drawing.Size(90, 23)
        Me.BT_Importuj.Text = "Importuj"
        '
        'SS_Status
        '
        Me.SS_Status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSL_Status})
        Me.SS_Status.Name = "SS_Status"
        '
        'TSL_Status
        '
        Me.TSL_Status.Name = "TSL_Status"
        Me.TSL_Status.Text = "Wybierz plik z zamówieniami."
        '
        'OFD_Plik
        '
        Me.OFD_Plik.Filter = "Skoroszyt Excel (*.xlsx;*.xls)|*.xlsx;*.xls"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(576, 72)
        Me.Controls.Add(Me.TB_Plik)
        Me.Controls.Add(Me.BT_Wybierz)
        Me.Controls.Add(Me.BT_Importuj)
        Me.Controls.Add(Me.SS_Status)
        Me.Name = "Form1"
        Me.Text = "Import zamówień do faktur"
        Me.SS_Status.ResumeLayout(False)
        Me.SS_Status.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents TB_Plik As System.Windows.Forms.TextBox
    Friend WithEvents BT_Wybierz As System.Windows.Forms.Button
    Friend WithEvents BT_Importuj As System.Windows.Forms.Button
    Friend WithEvents SS_Status As System.Windows.Forms.StatusStrip
    Public WithEvents TSL_Status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OFD_Plik As System.Windows.Forms.OpenFileDialog
End Class
