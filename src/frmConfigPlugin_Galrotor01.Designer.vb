<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigPlugin_Galrotor01
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblRepertoire = New System.Windows.Forms.Label()
        Me.txtRepertoire = New System.Windows.Forms.TextBox()
        Me.btnParcourir = New System.Windows.Forms.Button()
        Me.lblNomFichier = New System.Windows.Forms.Label()
        Me.txtNomFichier = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnAnnuler = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblRepertoire
        '
        Me.lblRepertoire.AutoSize = True
        Me.lblRepertoire.Location = New System.Drawing.Point(12, 15)
        Me.lblRepertoire.Name = "lblRepertoire"
        Me.lblRepertoire.Text = "Répertoire de sortie :"
        '
        'txtRepertoire
        '
        Me.txtRepertoire.Location = New System.Drawing.Point(140, 12)
        Me.txtRepertoire.Name = "txtRepertoire"
        Me.txtRepertoire.Size = New System.Drawing.Size(290, 20)
        Me.txtRepertoire.TabIndex = 0
        '
        'btnParcourir
        '
        Me.btnParcourir.Location = New System.Drawing.Point(436, 10)
        Me.btnParcourir.Name = "btnParcourir"
        Me.btnParcourir.Size = New System.Drawing.Size(30, 23)
        Me.btnParcourir.TabIndex = 1
        Me.btnParcourir.Text = "..."
        '
        'lblNomFichier
        '
        Me.lblNomFichier.AutoSize = True
        Me.lblNomFichier.Location = New System.Drawing.Point(12, 44)
        Me.lblNomFichier.Name = "lblNomFichier"
        Me.lblNomFichier.Text = "Nom du fichier :"
        '
        'txtNomFichier
        '
        Me.txtNomFichier.Location = New System.Drawing.Point(140, 41)
        Me.txtNomFichier.Name = "txtNomFichier"
        Me.txtNomFichier.Size = New System.Drawing.Size(326, 20)
        Me.txtNomFichier.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(310, 75)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnAnnuler
        '
        Me.btnAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnuler.Location = New System.Drawing.Point(391, 75)
        Me.btnAnnuler.Name = "btnAnnuler"
        Me.btnAnnuler.Size = New System.Drawing.Size(75, 23)
        Me.btnAnnuler.TabIndex = 4
        Me.btnAnnuler.Text = "Annuler"
        '
        'frmConfigPlugin_Galrotor01
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnAnnuler
        Me.ClientSize = New System.Drawing.Size(478, 110)
        Me.Controls.Add(Me.lblRepertoire)
        Me.Controls.Add(Me.txtRepertoire)
        Me.Controls.Add(Me.btnParcourir)
        Me.Controls.Add(Me.lblNomFichier)
        Me.Controls.Add(Me.txtNomFichier)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnAnnuler)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigPlugin_Galrotor01"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configuration - Retour GALROTOR"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblRepertoire As System.Windows.Forms.Label
    Friend WithEvents txtRepertoire As System.Windows.Forms.TextBox
    Friend WithEvents btnParcourir As System.Windows.Forms.Button
    Friend WithEvents lblNomFichier As System.Windows.Forms.Label
    Friend WithEvents txtNomFichier As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnAnnuler As System.Windows.Forms.Button
End Class
