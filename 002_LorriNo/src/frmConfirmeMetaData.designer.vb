<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfirmeMetaData
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfirmeMetaData))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lInfos = New System.Windows.Forms.Label()
        Me.lvElts = New System.Windows.Forms.ListView()
        Me.Type = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Nom = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.bOK = New System.Windows.Forms.Button()
        Me.bAnnuler = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources._48px_Crystal_Clear_app_error
        Me.PictureBox1.Location = New System.Drawing.Point(16, 15)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(54, 47)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'lInfos
        '
        Me.lInfos.AutoSize = True
        Me.lInfos.Location = New System.Drawing.Point(83, 24)
        Me.lInfos.Name = "lInfos"
        Me.lInfos.Size = New System.Drawing.Size(442, 52)
        Me.lInfos.TabIndex = 1
        Me.lInfos.Text = resources.GetString("lInfos.Text")
        '
        'lvElts
        '
        Me.lvElts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvElts.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Type, Me.Nom})
        Me.lvElts.FullRowSelect = True
        Me.lvElts.GridLines = True
        Me.lvElts.Location = New System.Drawing.Point(3, 102)
        Me.lvElts.Name = "lvElts"
        Me.lvElts.Size = New System.Drawing.Size(546, 201)
        Me.lvElts.TabIndex = 2
        Me.lvElts.UseCompatibleStateImageBehavior = False
        Me.lvElts.View = System.Windows.Forms.View.Details
        '
        'Type
        '
        Me.Type.Text = "Type"
        Me.Type.Width = 113
        '
        'Nom
        '
        Me.Nom.Text = "Nom"
        Me.Nom.Width = 400
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(279, 323)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(132, 35)
        Me.bOK.TabIndex = 3
        Me.bOK.Text = "&Ok"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bAnnuler
        '
        Me.bAnnuler.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bAnnuler.Location = New System.Drawing.Point(417, 323)
        Me.bAnnuler.Name = "bAnnuler"
        Me.bAnnuler.Size = New System.Drawing.Size(132, 35)
        Me.bAnnuler.TabIndex = 4
        Me.bAnnuler.Text = "&Annuler"
        Me.bAnnuler.UseVisualStyleBackColor = True
        '
        'frmConfirmeMetaData
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bAnnuler
        Me.ClientSize = New System.Drawing.Size(561, 365)
        Me.Controls.Add(Me.bAnnuler)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.lvElts)
        Me.Controls.Add(Me.lInfos)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmConfirmeMetaData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Confirmation de modification de métadonnées"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lInfos As System.Windows.Forms.Label
    Friend WithEvents lvElts As System.Windows.Forms.ListView
    Friend WithEvents Type As System.Windows.Forms.ColumnHeader
    Friend WithEvents Nom As System.Windows.Forms.ColumnHeader
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bAnnuler As System.Windows.Forms.Button
End Class
