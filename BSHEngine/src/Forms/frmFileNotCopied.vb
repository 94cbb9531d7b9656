<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmFileNotCopied
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Releases the designer components only on an explicit Dispose; the base call in Finally
        ' runs even if that throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lvFiles = New System.Windows.Forms.ListView()
        Me.colFile = New System.Windows.Forms.ColumnHeader()
        Me.colReason = New System.Windows.Forms.ColumnHeader()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lvFiles
        '
        Me.lvFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFile, Me.colReason})
        Me.lvFiles.FullRowSelect = True
        Me.lvFiles.Location = New System.Drawing.Point(12, 12)
        Me.lvFiles.Name = "lvFiles"
        Me.lvFiles.Size = New System.Drawing.Size(560, 300)
        Me.lvFiles.View = System.Windows.Forms.View.Details
        '
        'colFile
        '
        Me.colFile.Text = "Datei"
        Me.colFile.Width = 330
        '
        'colReason
        '
        Me.colReason.Text = "Grund"
        Me.colReason.Width = 220
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Location = New System.Drawing.Point(472, 322)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 25)
        Me.btnClose.Text = "Schließen"
        '
        'frmFileNotCopied
        '
        Me.AcceptButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(584, 357)
        Me.Controls.Add(Me.lvFiles)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmFileNotCopied"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Nicht kopierte Dateien"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Details view with full-row selection, the file column first and the reason column second.
    ''' </summary>
    Friend WithEvents lvFiles As System.Windows.Forms.ListView
    Friend WithEvents colFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents colReason As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' Its DialogResult of OK closes the dialog when clicked, and as AcceptButton it answers Enter
    ''' too.
    ''' </summary>
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
