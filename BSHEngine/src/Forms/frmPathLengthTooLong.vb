<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPathLengthTooLong
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Releases the designer components only on an explicit Dispose; the base call in Finally
        ' always runs.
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
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.chkDetails = New System.Windows.Forms.CheckBox()
        Me.txtAffectedFiles = New System.Windows.Forms.TextBox()
        Me.btnCancelBackup = New System.Windows.Forms.Button()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 9)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(460, 40)
        Me.lblMessage.Text = "Einige Dateien können nicht gesichert werden, da der Zielpfad zu lang ist."
        '
        'chkDetails
        '
        Me.chkDetails.AutoSize = True
        Me.chkDetails.Location = New System.Drawing.Point(12, 52)
        Me.chkDetails.Name = "chkDetails"
        Me.chkDetails.Text = "Betroffene Dateien anzeigen"
        '
        'txtAffectedFiles
        '
        Me.txtAffectedFiles.Location = New System.Drawing.Point(12, 76)
        Me.txtAffectedFiles.Multiline = True
        Me.txtAffectedFiles.Name = "txtAffectedFiles"
        Me.txtAffectedFiles.ReadOnly = True
        Me.txtAffectedFiles.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtAffectedFiles.Size = New System.Drawing.Size(460, 150)
        Me.txtAffectedFiles.Visible = False
        '
        'btnCancelBackup
        '
        Me.btnCancelBackup.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCancelBackup.Location = New System.Drawing.Point(232, 236)
        Me.btnCancelBackup.Name = "btnCancelBackup"
        Me.btnCancelBackup.Size = New System.Drawing.Size(120, 25)
        Me.btnCancelBackup.Text = "Sicherung abbrechen"
        '
        'btnContinue
        '
        Me.btnContinue.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.btnContinue.Location = New System.Drawing.Point(358, 236)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(114, 25)
        Me.btnContinue.Text = "Fortfahren"
        '
        'frmPathLengthTooLong
        '
        Me.AcceptButton = Me.btnContinue
        Me.ClientSize = New System.Drawing.Size(484, 271)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.chkDetails)
        Me.Controls.Add(Me.txtAffectedFiles)
        Me.Controls.Add(Me.btnCancelBackup)
        Me.Controls.Add(Me.btnContinue)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmPathLengthTooLong"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pfad zu lang"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents chkDetails As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Hidden at start. It is read-only, so the list can be selected and copied but not edited.
    ''' </summary>
    Friend WithEvents txtAffectedFiles As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Cancelling the backup returns OK and continuing returns Ignore. Enter chooses continue, and
    ''' with no CancelButton set, Escape does not close the form.
    ''' </summary>
    Friend WithEvents btnCancelBackup As System.Windows.Forms.Button
    Friend WithEvents btnContinue As System.Windows.Forms.Button

    ''' <summary>
    ''' Shows the file list only while the box is checked; unchecking hides it again but keeps its
    ''' text.
    ''' </summary>
    Private Sub chkDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkDetails.CheckedChanged
        txtAffectedFiles.Visible = chkDetails.Checked
    End Sub
End Class
