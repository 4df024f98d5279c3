<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits Syvoza.slBase.frmBaseDlg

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
        Me.btCancel = New System.Windows.Forms.Button()
        Me.btOK = New System.Windows.Forms.Button()
        Me.lblCompteJournal = New System.Windows.Forms.Label()
        Me.tbCompteJournal = New System.Windows.Forms.TextBox()
        Me.tbCompteRevenu20 = New System.Windows.Forms.TextBox()
        Me.lblCompteRevenu20 = New System.Windows.Forms.Label()
        Me.tbCompteTVA20 = New System.Windows.Forms.TextBox()
        Me.lblCompteTVA20 = New System.Windows.Forms.Label()
        Me.tbCompteReglEsp = New System.Windows.Forms.TextBox()
        Me.lblCompteReglEsp = New System.Windows.Forms.Label()
        Me.tbCompteReglCarte = New System.Windows.Forms.TextBox()
        Me.lblCompteReglCarte = New System.Windows.Forms.Label()
        Me.tbCompteReglCheque = New System.Windows.Forms.TextBox()
        Me.lblCompteReglCheque = New System.Windows.Forms.Label()
        Me.tbCompteMiscIncome = New System.Windows.Forms.TextBox()
        Me.lblCompteMiscIncome = New System.Windows.Forms.Label()
        Me.tbCompteMiscExpense = New System.Windows.Forms.TextBox()
        Me.lblCompteMiscExpense = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btCancel
        '
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.Location = New System.Drawing.Point(245, 309)
        Me.btCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(62, 22)
        Me.btCancel.TabIndex = 11
        Me.btCancel.Text = "Annuler"
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'btOK
        '
        Me.btOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOK.Location = New System.Drawing.Point(177, 309)
        Me.btOK.Margin = New System.Windows.Forms.Padding(2)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(63, 21)
        Me.btOK.TabIndex = 10
        Me.btOK.Text = "OK"
        Me.btOK.UseVisualStyleBackColor = True
        '
        'lblCompteJournal
        '
        Me.lblCompteJournal.AutoSize = True
        Me.lblCompteJournal.Location = New System.Drawing.Point(13, 17)
        Me.lblCompteJournal.Name = "lblCompteJournal"
        Me.lblCompteJournal.Size = New System.Drawing.Size(58, 13)
        Me.lblCompteJournal.TabIndex = 12
        Me.lblCompteJournal.Text = "Journal VT"
        '
        'tbCompteJournal
        '
        Me.tbCompteJournal.Location = New System.Drawing.Point(158, 13)
        Me.tbCompteJournal.Name = "tbCompteJournal"
        Me.tbCompteJournal.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteJournal.TabIndex = 13
        '
        'tbCompteRevenu20
        '
        Me.tbCompteRevenu20.Location = New System.Drawing.Point(158, 54)
        Me.tbCompteRevenu20.Name = "tbCompteRevenu20"
        Me.tbCompteRevenu20.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteRevenu20.TabIndex = 15
        '
        'lblCompteRevenu20
        '
        Me.lblCompteRevenu20.AutoSize = True
        Me.lblCompteRevenu20.Location = New System.Drawing.Point(13, 58)
        Me.lblCompteRevenu20.Name = "lblCompteRevenu20"
        Me.lblCompteRevenu20.Size = New System.Drawing.Size(110, 13)
        Me.lblCompteRevenu20.TabIndex = 14
        Me.lblCompteRevenu20.Text = "Revenue 20 % (7062)"
        '
        'tbCompteTVA20
        '
        Me.tbCompteTVA20.Location = New System.Drawing.Point(158, 92)
        Me.tbCompteTVA20.Name = "tbCompteTVA20"
        Me.tbCompteTVA20.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteTVA20.TabIndex = 17
        '
        'lblCompteTVA20
        '
        Me.lblCompteTVA20.AutoSize = True
        Me.lblCompteTVA20.Location = New System.Drawing.Point(13, 96)
        Me.lblCompteTVA20.Name = "lblCompteTVA20"
        Me.lblCompteTVA20.Size = New System.Drawing.Size(111, 13)
        Me.lblCompteTVA20.TabIndex = 16
        Me.lblCompteTVA20.Text = "TVA 20 % (44571009)"
        '
        'tbCompteReglEsp
        '
        Me.tbCompteReglEsp.Location = New System.Drawing.Point(158, 137)
        Me.tbCompteReglEsp.Name = "tbCompteReglEsp"
        Me.tbCompteReglEsp.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteReglEsp.TabIndex = 19
        '
        'lblCompteReglEsp
        '
        Me.lblCompteReglEsp.AutoSize = True
        Me.lblCompteReglEsp.Location = New System.Drawing.Point(13, 141)
        Me.lblCompteReglEsp.Name = "lblCompteReglEsp"
        Me.lblCompteReglEsp.Size = New System.Drawing.Size(133, 13)
        Me.lblCompteReglEsp.TabIndex = 18
        Me.lblCompteReglEsp.Text = "Reglements especes (530)"
        '
        'tbCompteReglCarte
        '
        Me.tbCompteReglCarte.Location = New System.Drawing.Point(158, 163)
        Me.tbCompteReglCarte.Name = "tbCompteReglCarte"
        Me.tbCompteReglCarte.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteReglCarte.TabIndex = 21
        '
        'lblCompteReglCarte
        '
        Me.lblCompteReglCarte.AutoSize = True
        Me.lblCompteReglCarte.Location = New System.Drawing.Point(13, 167)
        Me.lblCompteReglCarte.Name = "lblCompteReglCarte"
        Me.lblCompteReglCarte.Size = New System.Drawing.Size(135, 13)
        Me.lblCompteReglCarte.TabIndex = 20
        Me.lblCompteReglCarte.Text = "Reglements carte (511501)"
        '
        'tbCompteReglCheque
        '
        Me.tbCompteReglCheque.Location = New System.Drawing.Point(158, 189)
        Me.tbCompteReglCheque.Name = "tbCompteReglCheque"
        Me.tbCompteReglCheque.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteReglCheque.TabIndex = 23
        '
        'lblCompteReglCheque
        '
        Me.lblCompteReglCheque.AutoSize = True
        Me.lblCompteReglCheque.Location = New System.Drawing.Point(13, 193)
        Me.lblCompteReglCheque.Name = "lblCompteReglCheque"
        Me.lblCompteReglCheque.Size = New System.Drawing.Size(135, 13)
        Me.lblCompteReglCheque.TabIndex = 22
        Me.lblCompteReglCheque.Text = "Reglements cheque (5112)"
        '
        'tbCompteMiscIncome
        '
        Me.tbCompteMiscIncome.Location = New System.Drawing.Point(158, 244)
        Me.tbCompteMiscIncome.Name = "tbCompteMiscIncome"
        Me.tbCompteMiscIncome.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteMiscIncome.TabIndex = 25
        '
        'lblCompteMiscIncome
        '
        Me.lblCompteMiscIncome.AutoSize = True
        Me.lblCompteMiscIncome.Location = New System.Drawing.Point(13, 248)
        Me.lblCompteMiscIncome.Name = "lblCompteMiscIncome"
        Me.lblCompteMiscIncome.Size = New System.Drawing.Size(100, 13)
        Me.lblCompteMiscIncome.TabIndex = 24
        Me.lblCompteMiscIncome.Text = "Arrondi entree (758)"
        '
        'tbCompteMiscExpense
        '
        Me.tbCompteMiscExpense.Location = New System.Drawing.Point(158, 270)
        Me.tbCompteMiscExpense.Name = "tbCompteMiscExpense"
        Me.tbCompteMiscExpense.Size = New System.Drawing.Size(149, 20)
        Me.tbCompteMiscExpense.TabIndex = 27
        '
        'lblCompteMiscExpense
        '
        Me.lblCompteMiscExpense.AutoSize = True
        Me.lblCompteMiscExpense.Location = New System.Drawing.Point(13, 274)
        Me.lblCompteMiscExpense.Name = "lblCompteMiscExpense"
        Me.lblCompteMiscExpense.Size = New System.Drawing.Size(95, 13)
        Me.lblCompteMiscExpense.TabIndex = 26
        Me.lblCompteMiscExpense.Text = "Arrondi sortie (658)"
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btCancel
        Me.ClientSize = New System.Drawing.Size(323, 342)
        Me.Controls.Add(Me.tbCompteMiscExpense)
        Me.Controls.Add(Me.lblCompteMiscExpense)
        Me.Controls.Add(Me.tbCompteMiscIncome)
        Me.Controls.Add(Me.lblCompteMiscIncome)
        Me.Controls.Add(Me.tbCompteReglCheque)
        Me.Controls.Add(Me.lblCompteReglCheque)
        Me.Controls.Add(Me.tbCompteReglCarte)
        Me.Controls.Add(Me.lblCompteReglCarte)
        Me.Controls.Add(Me.tbCompteReglEsp)
        Me.Controls.Add(Me.lblCompteReglEsp)
        Me.Controls.Add(Me.tbCompteTVA20)
        Me.Controls.Add(Me.lblCompteTVA20)
        Me.Controls.Add(Me.tbCompteRevenu20)
        Me.Controls.Add(Me.lblCompteRevenu20)
        Me.Controls.Add(Me.tbCompteJournal)
        Me.Controls.Add(Me.lblCompteJournal)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOK)
        Me.Name = "frmOptions"
        Me.Text = "Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents lblCompteJournal As System.Windows.Forms.Label
    Friend WithEvents tbCompteJournal As System.Windows.Forms.TextBox
    Friend WithEvents tbCompteRevenu20 As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteRevenu20 As System.Windows.Forms.Label
    Friend WithEvents tbCompteTVA20 As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteTVA20 As System.Windows.Forms.Label
    Friend WithEvents tbCompteReglEsp As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteReglEsp As System.Windows.Forms.Label
    Friend WithEvents tbCompteReglCarte As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteReglCarte As System.Windows.Forms.Label
    Friend WithEvents tbCompteReglCheque As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteReglCheque As System.Windows.Forms.Label
    Friend WithEvents tbCompteMiscIncome As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteMiscIncome As System.Windows.Forms.Label
    Friend WithEvents tbCompteMiscExpense As System.Windows.Forms.TextBox
    Friend WithEvents lblCompteMiscExpense As System.Windows.Forms.Label
End Class
