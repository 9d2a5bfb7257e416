<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLicServ
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLicServ))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tInstallNr = New System.Windows.Forms.TextBox()
        Me.tNbUsers = New System.Windows.Forms.TextBox()
        Me.tDateExp = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.tLicNumber = New System.Windows.Forms.TextBox()
        Me.tLicFile = New System.Windows.Forms.TextBox()
        Me.tEmailDmd = New System.Windows.Forms.TextBox()
        Me.tEMailDemo = New System.Windows.Forms.TextBox()
        Me.bActiver = New System.Windows.Forms.Button()
        Me.bImporter = New System.Windows.Forms.Button()
        Me.bDemande = New System.Windows.Forms.Button()
        Me.bDemo = New System.Windows.Forms.Button()
        Me.bParcourir = New System.Windows.Forms.Button()
        Me.tStatut = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(147, 62)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 91)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(104, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Numéro d'installation"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 131)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Nombre de licence"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 170)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Date d'expiration"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(24, 209)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(35, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Statut"
        '
        'tInstallNr
        '
        Me.tInstallNr.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tInstallNr.Location = New System.Drawing.Point(49, 108)
        Me.tInstallNr.Name = "tInstallNr"
        Me.tInstallNr.ReadOnly = True
        Me.tInstallNr.Size = New System.Drawing.Size(110, 20)
        Me.tInstallNr.TabIndex = 5
        '
        'tNbUsers
        '
        Me.tNbUsers.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tNbUsers.Location = New System.Drawing.Point(49, 147)
        Me.tNbUsers.Name = "tNbUsers"
        Me.tNbUsers.ReadOnly = True
        Me.tNbUsers.Size = New System.Drawing.Size(110, 20)
        Me.tNbUsers.TabIndex = 6
        '
        'tDateExp
        '
        Me.tDateExp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tDateExp.Location = New System.Drawing.Point(49, 186)
        Me.tDateExp.Name = "tDateExp"
        Me.tDateExp.ReadOnly = True
        Me.tDateExp.Size = New System.Drawing.Size(110, 20)
        Me.tDateExp.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(193, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(331, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Si vous êtes connecté à internet et possédez un numéro de licence :"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(199, 41)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Numéro de licence :"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(193, 74)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(194, 13)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Si vous possédez un fichier de licence :"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(199, 93)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(96, 13)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Fichier de licence :"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(193, 129)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(280, 13)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Si vous souhaitez recevoir un fichier de licence par email :"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(199, 148)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 13)
        Me.Label10.TabIndex = 14
        Me.Label10.Text = "Adresse EMail :"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(193, 179)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(375, 13)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "Vous pouvez aussi demander une licence temporaire pour essayer ce logiciel :"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(199, 198)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(80, 13)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "Adresse EMail :"
        '
        'tLicNumber
        '
        Me.tLicNumber.Location = New System.Drawing.Point(307, 38)
        Me.tLicNumber.Name = "tLicNumber"
        Me.tLicNumber.Size = New System.Drawing.Size(217, 20)
        Me.tLicNumber.TabIndex = 17
        '
        'tLicFile
        '
        Me.tLicFile.Location = New System.Drawing.Point(307, 90)
        Me.tLicFile.Name = "tLicFile"
        Me.tLicFile.Size = New System.Drawing.Size(185, 20)
        Me.tLicFile.TabIndex = 18
        '
        'tEmailDmd
        '
        Me.tEmailDmd.Location = New System.Drawing.Point(307, 145)
        Me.tEmailDmd.Name = "tEmailDmd"
        Me.tEmailDmd.Size = New System.Drawing.Size(217, 20)
        Me.tEmailDmd.TabIndex = 19
        '
        'tEMailDemo
        '
        Me.tEMailDemo.Location = New System.Drawing.Point(307, 195)
        Me.tEMailDemo.Name = "tEMailDemo"
        Me.tEMailDemo.Size = New System.Drawing.Size(217, 20)
        Me.tEMailDemo.TabIndex = 20
        '
        'bActiver
        '
        Me.bActiver.Location = New System.Drawing.Point(530, 36)
        Me.bActiver.Name = "bActiver"
        Me.bActiver.Size = New System.Drawing.Size(75, 23)
        Me.bActiver.TabIndex = 21
        Me.bActiver.Text = "Activer"
        Me.bActiver.UseVisualStyleBackColor = True
        '
        'bImporter
        '
        Me.bImporter.Location = New System.Drawing.Point(530, 88)
        Me.bImporter.Name = "bImporter"
        Me.bImporter.Size = New System.Drawing.Size(75, 23)
        Me.bImporter.TabIndex = 22
        Me.bImporter.Text = "Importer"
        Me.bImporter.UseVisualStyleBackColor = True
        '
        'bDemande
        '
        Me.bDemande.Location = New System.Drawing.Point(530, 143)
        Me.bDemande.Name = "bDemande"
        Me.bDemande.Size = New System.Drawing.Size(75, 23)
        Me.bDemande.TabIndex = 23
        Me.bDemande.Text = "Demander"
        Me.bDemande.UseVisualStyleBackColor = True
        '
        'bDemo
        '
        Me.bDemo.Location = New System.Drawing.Point(530, 193)
        Me.bDemo.Name = "bDemo"
        Me.bDemo.Size = New System.Drawing.Size(75, 23)
        Me.bDemo.TabIndex = 24
        Me.bDemo.Text = "Demander"
        Me.bDemo.UseVisualStyleBackColor = True
        '
        'bParcourir
        '
        Me.bParcourir.Location = New System.Drawing.Point(493, 88)
        Me.bParcourir.Name = "bParcourir"
        Me.bParcourir.Size = New System.Drawing.Size(31, 23)
        Me.bParcourir.TabIndex = 25
        Me.bParcourir.Text = "..."
        Me.bParcourir.UseVisualStyleBackColor = True
        '
        'tStatut
        '
        Me.tStatut.AutoSize = True
        Me.tStatut.Location = New System.Drawing.Point(46, 231)
        Me.tStatut.Name = "tStatut"
        Me.tStatut.Size = New System.Drawing.Size(0, 13)
        Me.tStatut.TabIndex = 26
        '
        'FrmLicServ
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 272)
        Me.Controls.Add(Me.tStatut)
        Me.Controls.Add(Me.bParcourir)
        Me.Controls.Add(Me.bDemo)
        Me.Controls.Add(Me.bDemande)
        Me.Controls.Add(Me.bImporter)
        Me.Controls.Add(Me.bActiver)
        Me.Controls.Add(Me.tEMailDemo)
        Me.Controls.Add(Me.tEmailDmd)
        Me.Controls.Add(Me.tLicFile)
        Me.Controls.Add(Me.tLicNumber)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tDateExp)
        Me.Controls.Add(Me.tNbUsers)
        Me.Controls.Add(Me.tInstallNr)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLicServ"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Licence"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tInstallNr As System.Windows.Forms.TextBox
    Friend WithEvents tNbUsers As System.Windows.Forms.TextBox
    Friend WithEvents tDateExp As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents tLicNumber As System.Windows.Forms.TextBox
    Friend WithEvents tLicFile As System.Windows.Forms.TextBox
    Friend WithEvents tEmailDmd As System.Windows.Forms.TextBox
    Friend WithEvents bActiver As System.Windows.Forms.Button
    Friend WithEvents bImporter As System.Windows.Forms.Button
    Friend WithEvents bDemande As System.Windows.Forms.Button
    Friend WithEvents bDemo As System.Windows.Forms.Button
    Friend WithEvents bParcourir As System.Windows.Forms.Button
    Friend WithEvents tEMailDemo As System.Windows.Forms.TextBox
    Friend WithEvents tStatut As System.Windows.Forms.Label

End Class
