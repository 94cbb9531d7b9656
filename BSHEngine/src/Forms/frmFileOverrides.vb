<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmFileOverrides
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Releases the designer components only on an explicit Dispose; the base call in Finally
        ' runs regardless.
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
        Me.lblQuestion = New System.Windows.Forms.Label()
        Me.picIco1 = New System.Windows.Forms.PictureBox()
        Me.lblFileName1 = New System.Windows.Forms.Label()
        Me.lblFileDateChanged1 = New System.Windows.Forms.Label()
        Me.lblFileSize1 = New System.Windows.Forms.Label()
        Me.lblReplaceWith = New System.Windows.Forms.Label()
        Me.picIco2 = New System.Windows.Forms.PictureBox()
        Me.lblFileName2 = New System.Windows.Forms.Label()
        Me.lblFileDateChanged2 = New System.Windows.Forms.Label()
        Me.lblFileSize2 = New System.Windows.Forms.Label()
        Me.chkAllConflicts = New System.Windows.Forms.CheckBox()
        Me.btnOverwrite = New System.Windows.Forms.Button()
        Me.btnSkip = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblQuestion
        '
        Me.lblQuestion.Location = New System.Drawing.Point(12, 9)
        Me.lblQuestion.Size = New System.Drawing.Size(400, 20)
        Me.lblQuestion.Text = "Die Datei ist am Ziel bereits vorhanden. Soll sie ersetzt werden?"
        Me.lblQuestion.Name = "lblQuestion"
        '
        'picIco1
        '
        Me.picIco1.Location = New System.Drawing.Point(12, 36)
        Me.picIco1.Size = New System.Drawing.Size(32, 32)
        Me.picIco1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picIco1.Name = "picIco1"
        '
        'lblFileName1
        '
        Me.lblFileName1.Location = New System.Drawing.Point(52, 36)
        Me.lblFileName1.Size = New System.Drawing.Size(360, 18)
        Me.lblFileName1.Name = "lblFileName1"
        '
        'lblFileDateChanged1
        '
        Me.lblFileDateChanged1.Location = New System.Drawing.Point(52, 54)
        Me.lblFileDateChanged1.Size = New System.Drawing.Size(360, 18)
        Me.lblFileDateChanged1.Name = "lblFileDateChanged1"
        '
        'lblFileSize1
        '
        Me.lblFileSize1.Location = New System.Drawing.Point(52, 72)
        Me.lblFileSize1.Size = New System.Drawing.Size(360, 18)
        Me.lblFileSize1.Name = "lblFileSize1"
        '
        'lblReplaceWith
        '
        Me.lblReplaceWith.Location = New System.Drawing.Point(12, 100)
        Me.lblReplaceWith.Size = New System.Drawing.Size(400, 20)
        Me.lblReplaceWith.Text = "Vorhandene Datei:"
        Me.lblReplaceWith.Name = "lblReplaceWith"
        '
        'picIco2
        '
        Me.picIco2.Location = New System.Drawing.Point(12, 124)
        Me.picIco2.Size = New System.Drawing.Size(32, 32)
        Me.picIco2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picIco2.Name = "picIco2"
        '
        'lblFileName2
        '
        Me.lblFileName2.Location = New System.Drawing.Point(52, 124)
        Me.lblFileName2.Size = New System.Drawing.Size(360, 18)
        Me.lblFileName2.Name = "lblFileName2"
        '
        'lblFileDateChanged2
        '
        Me.lblFileDateChanged2.Location = New System.Drawing.Point(52, 142)
        Me.lblFileDateChanged2.Size = New System.Drawing.Size(360, 18)
        Me.lblFileDateChanged2.Name = "lblFileDateChanged2"
        '
        'lblFileSize2
        '
        Me.lblFileSize2.Location = New System.Drawing.Point(52, 160)
        Me.lblFileSize2.Size = New System.Drawing.Size(360, 18)
        Me.lblFileSize2.Name = "lblFileSize2"
        '
        'chkAllConflicts
        '
        Me.chkAllConflicts.AutoSize = True
        Me.chkAllConflicts.Location = New System.Drawing.Point(12, 188)
        Me.chkAllConflicts.Text = "Für alle weiteren Konflikte übernehmen"
        Me.chkAllConflicts.Name = "chkAllConflicts"
        '
        'btnOverwrite
        '
        Me.btnOverwrite.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOverwrite.Location = New System.Drawing.Point(206, 218)
        Me.btnOverwrite.Size = New System.Drawing.Size(100, 25)
        Me.btnOverwrite.Text = "Ersetzen"
        Me.btnOverwrite.Name = "btnOverwrite"
        '
        'btnSkip
        '
        Me.btnSkip.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnSkip.Location = New System.Drawing.Point(312, 218)
        Me.btnSkip.Size = New System.Drawing.Size(100, 25)
        Me.btnSkip.Text = "Überspringen"
        Me.btnSkip.Name = "btnSkip"
        '
        'frmFileOverrides
        '
        Me.AcceptButton = Me.btnOverwrite
        Me.CancelButton = Me.btnSkip
        Me.ClientSize = New System.Drawing.Size(424, 253)
        Me.Controls.Add(Me.lblQuestion)
        Me.Controls.Add(Me.picIco1)
        Me.Controls.Add(Me.lblFileName1)
        Me.Controls.Add(Me.lblFileDateChanged1)
        Me.Controls.Add(Me.lblFileSize1)
        Me.Controls.Add(Me.lblReplaceWith)
        Me.Controls.Add(Me.picIco2)
        Me.Controls.Add(Me.lblFileName2)
        Me.Controls.Add(Me.lblFileDateChanged2)
        Me.Controls.Add(Me.lblFileSize2)
        Me.Controls.Add(Me.chkAllConflicts)
        Me.Controls.Add(Me.btnOverwrite)
        Me.Controls.Add(Me.btnSkip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmFileOverrides"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Datei ersetzen"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblQuestion As System.Windows.Forms.Label
    Friend WithEvents picIco1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblFileName1 As System.Windows.Forms.Label
    Friend WithEvents lblFileDateChanged1 As System.Windows.Forms.Label
    Friend WithEvents lblFileSize1 As System.Windows.Forms.Label
    ''' <summary>
    ''' The controls numbered 2 sit below this label, which names the file already present; both
    ''' groups of labels and pictures start empty.
    ''' </summary>
    Friend WithEvents lblReplaceWith As System.Windows.Forms.Label
    Friend WithEvents picIco2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblFileName2 As System.Windows.Forms.Label
    Friend WithEvents lblFileDateChanged2 As System.Windows.Forms.Label
    Friend WithEvents lblFileSize2 As System.Windows.Forms.Label
    ''' <summary>
    ''' Starts unchecked, and this form attaches no handler to it.
    ''' </summary>
    Friend WithEvents chkAllConflicts As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' OK means replace and Cancel means skip. Enter picks replace through AcceptButton, and Escape
    ''' picks skip through CancelButton.
    ''' </summary>
    Friend WithEvents btnOverwrite As System.Windows.Forms.Button
    Friend WithEvents btnSkip As System.Windows.Forms.Button
End Class
