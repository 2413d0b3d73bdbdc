<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MakeLibrary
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
        Me.lbModels_FS9 = New System.Windows.Forms.CheckedListBox()
        Me.lbModels_FSX = New System.Windows.Forms.CheckedListBox()
        Me.lblFS9 = New System.Windows.Forms.Label()
        Me.lblFSX = New System.Windows.Forms.Label()
        Me.btnUncheck = New System.Windows.Forms.Button()
        Me.btnCheckAll_FSX = New System.Windows.Forms.Button()
        Me.btnCheckAll_FS9 = New System.Windows.Forms.Button()
        Me.tbBaseFileName = New System.Windows.Forms.TextBox()
        Me.lblBaseFileName = New System.Windows.Forms.Label()
        Me.gbSave = New System.Windows.Forms.GroupBox()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.lblSave = New System.Windows.Forms.Label()
        Me.lblPath_XML = New System.Windows.Forms.Label()
        Me.btnSelect_XML = New System.Windows.Forms.Button()
        Me.tbPath_XML = New System.Windows.Forms.TextBox()
        Me.rbSource_Alt = New System.Windows.Forms.RadioButton()
        Me.gbSource = New System.Windows.Forms.GroupBox()
        Me.rbSource_Basic = New System.Windows.Forms.RadioButton()
        Me.gbSource.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbModels_FS9
        '
        Me.lbModels_FS9.CheckOnClick = True
        Me.lbModels_FS9.FormattingEnabled = True
        Me.lbModels_FS9.Location = New System.Drawing.Point(37, 180)
        Me.lbModels_FS9.Name = "lbModels_FS9"
        Me.lbModels_FS9.Size = New System.Drawing.Size(230, 199)
        Me.lbModels_FS9.TabIndex = 127
        '
        'lbModels_FSX
        '
        Me.lbModels_FSX.CheckOnClick = True
        Me.lbModels_FSX.FormattingEnabled = True
        Me.lbModels_FSX.Location = New System.Drawing.Point(317, 180)
        Me.lbModels_FSX.Name = "lbModels_FSX"
        Me.lbModels_FSX.Size = New System.Drawing.Size(222, 199)
        Me.lbModels_FSX.TabIndex = 128
        '
        'lblFS9
        '
        Me.lblFS9.AutoSize = True
        Me.lblFS9.Location = New System.Drawing.Point(88, 154)
        Me.lblFS9.Name = "lblFS9"
        Me.lblFS9.Size = New System.Drawing.Size(63, 13)
        Me.lblFS9.TabIndex = 129
        Me.lblFS9.Text = "FS9 Models"
        '
        'lblFSX
        '
        Me.lblFSX.AutoSize = True
        Me.lblFSX.Location = New System.Drawing.Point(372, 154)
        Me.lblFSX.Name = "lblFSX"
        Me.lblFSX.Size = New System.Drawing.Size(64, 13)
        Me.lblFSX.TabIndex = 130
        Me.lblFSX.Text = "FSX Models"
        '
        'btnUncheck
        '
        Me.btnUncheck.Location = New System.Drawing.Point(246, 436)
        Me.btnUncheck.Name = "btnUncheck"
        Me.btnUncheck.Size = New System.Drawing.Size(94, 27)
        Me.btnUncheck.TabIndex = 131
        Me.btnUncheck.Text = "Uncheck All"
        Me.btnUncheck.UseVisualStyleBackColor = True
        '
        'btnCheckAll_FSX
        '
        Me.btnCheckAll_FSX.Location = New System.Drawing.Point(381, 389)
        Me.btnCheckAll_FSX.Name = "btnCheckAll_FSX"
        Me.btnCheckAll_FSX.Size = New System.Drawing.Size(72, 27)
        Me.btnCheckAll_FSX.TabIndex = 174
        Me.btnCheckAll_FSX.Text = "Check All"
        Me.btnCheckAll_FSX.UseVisualStyleBackColor = True
        '
        'btnCheckAll_FS9
        '
        Me.btnCheckAll_FS9.Location = New System.Drawing.Point(107, 389)
        Me.btnCheckAll_FS9.Name = "btnCheckAll_FS9"
        Me.btnCheckAll_FS9.Size = New System.Drawing.Size(71, 27)
        Me.btnCheckAll_FS9.TabIndex = 176
        Me.btnCheckAll_FS9.Text = "Check All"
        Me.btnCheckAll_FS9.UseVisualStyleBackColor = True
        '
        'tbBaseFileName
        '
        Me.tbBaseFileName.Location = New System.Drawing.Point(273, 478)
        Me.tbBaseFileName.Name = "tbBaseFileName"
        Me.tbBaseFileName.Size = New System.Drawing.Size(132, 20)
        Me.tbBaseFileName.TabIndex = 178
        '
        'lblBaseFileName
        '
        Me.lblBaseFileName.AutoSize = True
        Me.lblBaseFileName.Location = New System.Drawing.Point(132, 481)
        Me.lblBaseFileName.Name = "lblBaseFileName"
        Me.lblBaseFileName.Size = New System.Drawing.Size(135, 13)
        Me.lblBaseFileName.TabIndex = 177
        Me.lblBaseFileName.Text = "Base FileName for Libraries"
        '
        'gbSave
        '
        Me.gbSave.Location = New System.Drawing.Point(91, 85)
        Me.gbSave.Name = "gbSave"
        Me.gbSave.Size = New System.Drawing.Size(392, 42)
        Me.gbSave.TabIndex = 198
        Me.gbSave.TabStop = False
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(204, 563)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(175, 40)
        Me.btnGo.TabIndex = 190
        Me.btnGo.Text = "Create/Save Library"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'lblSave
        '
        Me.lblSave.AutoSize = True
        Me.lblSave.Location = New System.Drawing.Point(243, 69)
        Me.lblSave.Name = "lblSave"
        Me.lblSave.Size = New System.Drawing.Size(81, 13)
        Me.lblSave.TabIndex = 199
        Me.lblSave.Text = "Save Library for"
        '
        'lblPath_XML
        '
        Me.lblPath_XML.AutoSize = True
        Me.lblPath_XML.Location = New System.Drawing.Point(160, 9)
        Me.lblPath_XML.Name = "lblPath_XML"
        Me.lblPath_XML.Size = New System.Drawing.Size(261, 13)
        Me.lblPath_XML.TabIndex = 201
        Me.lblPath_XML.Text = "XML file containing light positions and airport definition"
        '
        'btnSelect_XML
        '
        Me.btnSelect_XML.Location = New System.Drawing.Point(452, 19)
        Me.btnSelect_XML.Name = "btnSelect_XML"
        Me.btnSelect_XML.Size = New System.Drawing.Size(91, 30)
        Me.btnSelect_XML.TabIndex = 200
        Me.btnSelect_XML.Text = "Select"
        Me.btnSelect_XML.UseVisualStyleBackColor = True
        '
        'tbPath_XML
        '
        Me.tbPath_XML.Location = New System.Drawing.Point(41, 34)
        Me.tbPath_XML.Name = "tbPath_XML"
        Me.tbPath_XML.Size = New System.Drawing.Size(382, 20)
        Me.tbPath_XML.TabIndex = 202
        '
        'rbSource_Alt
        '
        Me.rbSource_Alt.AutoSize = True
        Me.rbSource_Alt.Location = New System.Drawing.Point(102, 14)
        Me.rbSource_Alt.Name = "rbSource_Alt"
        Me.rbSource_Alt.Size = New System.Drawing.Size(102, 17)
        Me.rbSource_Alt.TabIndex = 2
        Me.rbSource_Alt.TabStop = True
        Me.rbSource_Alt.Text = "Alternate source"
        Me.rbSource_Alt.UseVisualStyleBackColor = True
        '
        'gbSource
        '
        Me.gbSource.Controls.Add(Me.rbSource_Alt)
        Me.gbSource.Controls.Add(Me.rbSource_Basic)
        Me.gbSource.Location = New System.Drawing.Point(273, 515)
        Me.gbSource.Name = "gbSource"
        Me.gbSource.Size = New System.Drawing.Size(202, 42)
        Me.gbSource.TabIndex = 203
        Me.gbSource.TabStop = False
        '
        'rbSource_Basic
        '
        Me.rbSource_Basic.AutoSize = True
        Me.rbSource_Basic.Location = New System.Drawing.Point(6, 14)
        Me.rbSource_Basic.Name = "rbSource_Basic"
        Me.rbSource_Basic.Size = New System.Drawing.Size(86, 17)
        Me.rbSource_Basic.TabIndex = 1
        Me.rbSource_Basic.TabStop = True
        Me.rbSource_Basic.Text = "Basic source"
        Me.rbSource_Basic.UseVisualStyleBackColor = True
        '
        'MakeLibrary
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 629)
        Me.Controls.Add(Me.gbSource)
        Me.Controls.Add(Me.tbPath_XML)
        Me.Controls.Add(Me.lblPath_XML)
        Me.Controls.Add(Me.btnSelect_XML)
        Me.Controls.Add(Me.lblSave)
        Me.Controls.Add(Me.gbSave)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.tbBaseFileName)
        Me.Controls.Add(Me.lblBaseFileName)
        Me.Controls.Add(Me.btnCheckAll_FS9)
        Me.Controls.Add(Me.btnCheckAll_FSX)
        Me.Controls.Add(Me.btnUncheck)
        Me.Controls.Add(Me.lblFSX)
        Me.Controls.Add(Me.lblFS9)
        Me.Controls.Add(Me.lbModels_FSX)
        Me.Controls.Add(Me.lbModels_FS9)
        Me.Name = "MakeLibrary"
        Me.Text = "AFLT - Make Object Library"
        Me.gbSource.ResumeLayout(False)
        Me.gbSource.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbModels_FS9 As System.Windows.Forms.CheckedListBox
    Friend WithEvents lbModels_FSX As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblFS9 As System.Windows.Forms.Label
    Friend WithEvents lblFSX As System.Windows.Forms.Label
    Friend WithEvents btnUncheck As System.Windows.Forms.Button
    Friend WithEvents btnCheckAll_FSX As System.Windows.Forms.Button
    Friend WithEvents btnCheckAll_FS9 As System.Windows.Forms.Button
    Friend WithEvents tbBaseFileName As System.Windows.Forms.TextBox
    Friend WithEvents lblBaseFileName As System.Windows.Forms.Label
    Friend WithEvents gbSave As System.Windows.Forms.GroupBox
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents lblSave As System.Windows.Forms.Label
    Friend WithEvents lblPath_XML As System.Windows.Forms.Label
    Friend WithEvents btnSelect_XML As System.Windows.Forms.Button
    Friend WithEvents tbPath_XML As System.Windows.Forms.TextBox
    Friend WithEvents rbSource_Alt As System.Windows.Forms.RadioButton
    Friend WithEvents gbSource As System.Windows.Forms.GroupBox
    Friend WithEvents rbSource_Basic As System.Windows.Forms.RadioButton

End Class
