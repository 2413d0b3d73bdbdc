<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MakeArray
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.btnSelect_Def = New System.Windows.Forms.Button()
    Me.lblPath_Def = New System.Windows.Forms.Label()
    Me.cbComplexity = New System.Windows.Forms.ComboBox()
    Me.lblComplexity = New System.Windows.Forms.Label()
    Me.lbl_Save = New System.Windows.Forms.Label()
    Me.btnGo = New System.Windows.Forms.Button()
    Me.cbPath_Def = New System.Windows.Forms.ComboBox()
    Me.SuspendLayout()
    '
    'btnSelect_Def
    '
    Me.btnSelect_Def.Location = New System.Drawing.Point(581, 15)
    Me.btnSelect_Def.Name = "btnSelect_Def"
    Me.btnSelect_Def.Size = New System.Drawing.Size(84, 36)
    Me.btnSelect_Def.TabIndex = 1
    Me.btnSelect_Def.Text = "Select"
    Me.btnSelect_Def.UseVisualStyleBackColor = True
    '
    'lblPath_Def
    '
    Me.lblPath_Def.AutoSize = True
    Me.lblPath_Def.Location = New System.Drawing.Point(222, 15)
    Me.lblPath_Def.Name = "lblPath_Def"
    Me.lblPath_Def.Size = New System.Drawing.Size(100, 13)
    Me.lblPath_Def.TabIndex = 3
    Me.lblPath_Def.Text = "Array Definition File "
    '
    'cbComplexity
    '
    Me.cbComplexity.FormattingEnabled = True
    Me.cbComplexity.Items.AddRange(New Object() {"VERY_SPARSE", "SPARSE", "NORMAL", "DENSE", "VERY_DENSE"})
    Me.cbComplexity.Location = New System.Drawing.Point(298, 66)
    Me.cbComplexity.Name = "cbComplexity"
    Me.cbComplexity.Size = New System.Drawing.Size(126, 21)
    Me.cbComplexity.TabIndex = 124
    Me.cbComplexity.Text = "NORMAL"
    '
    'lblComplexity
    '
    Me.lblComplexity.AutoSize = True
    Me.lblComplexity.Location = New System.Drawing.Point(235, 69)
    Me.lblComplexity.Name = "lblComplexity"
    Me.lblComplexity.Size = New System.Drawing.Size(57, 13)
    Me.lblComplexity.TabIndex = 123
    Me.lblComplexity.Text = "Complexity"
    '
    'lbl_Save
    '
    Me.lbl_Save.AutoSize = True
    Me.lbl_Save.Location = New System.Drawing.Point(195, 103)
    Me.lbl_Save.Name = "lbl_Save"
    Me.lbl_Save.Size = New System.Drawing.Size(269, 13)
    Me.lbl_Save.TabIndex = 161
    Me.lbl_Save.Text = "-----------------------------------  Save for  -----------------------------------"
    '
    'btnGo
    '
    Me.btnGo.Location = New System.Drawing.Point(282, 196)
    Me.btnGo.Name = "btnGo"
    Me.btnGo.Size = New System.Drawing.Size(100, 36)
    Me.btnGo.TabIndex = 175
    Me.btnGo.Text = "Make Array"
    Me.btnGo.UseVisualStyleBackColor = True
    '
    'cbPath_Def
    '
    Me.cbPath_Def.FormattingEnabled = True
    Me.cbPath_Def.Location = New System.Drawing.Point(96, 31)
    Me.cbPath_Def.Name = "cbPath_Def"
    Me.cbPath_Def.Size = New System.Drawing.Size(468, 21)
    Me.cbPath_Def.Sorted = True
    Me.cbPath_Def.TabIndex = 188
    '
    'MakeArray
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(686, 260)
    Me.Controls.Add(Me.cbPath_Def)
    Me.Controls.Add(Me.btnGo)
    Me.Controls.Add(Me.lbl_Save)
    Me.Controls.Add(Me.cbComplexity)
    Me.Controls.Add(Me.lblComplexity)
    Me.Controls.Add(Me.lblPath_Def)
    Me.Controls.Add(Me.btnSelect_Def)
    Me.Name = "MakeArray"
    Me.Text = "MakeArray"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents btnSelect_Def As System.Windows.Forms.Button
  Friend WithEvents lblPath_Def As System.Windows.Forms.Label
  Friend WithEvents cbComplexity As System.Windows.Forms.ComboBox
  Friend WithEvents lblComplexity As System.Windows.Forms.Label
  Friend WithEvents lbl_Save As System.Windows.Forms.Label
  Friend WithEvents btnGo As System.Windows.Forms.Button
  Friend WithEvents cbPath_Def As System.Windows.Forms.ComboBox
End Class
