Partial Class MainPanel
	Inherits System.Windows.Forms.Form

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.chkKillShadow = New System.Windows.Forms.CheckBox
        Me.lblFolder_Library = New System.Windows.Forms.Label
        Me.btnSelect_Library = New System.Windows.Forms.Button
        Me.btnMakeArray = New System.Windows.Forms.Button
        Me.btnMakeLibrary = New System.Windows.Forms.Button
        Me.tbBaseModel = New System.Windows.Forms.TextBox
        Me.lblBaseModel = New System.Windows.Forms.Label
        Me.btnElement_New = New System.Windows.Forms.Button
        Me.cbElement = New System.Windows.Forms.ComboBox
        Me.tbGuid = New System.Windows.Forms.TextBox
        Me.gbGuid = New System.Windows.Forms.GroupBox
        Me.rbGuid_FS9 = New System.Windows.Forms.RadioButton
        Me.rbGuid_Std = New System.Windows.Forms.RadioButton
        Me.lblGuid = New System.Windows.Forms.Label
        Me.lblGuidFormat = New System.Windows.Forms.Label
        Me.chkLightOnly = New System.Windows.Forms.CheckBox
        Me.btnElement_Edit = New System.Windows.Forms.Button
        Me.btnNewGuid = New System.Windows.Forms.Button
        Me.lblType_Light = New System.Windows.Forms.Label
        Me.cbColor_Front = New System.Windows.Forms.ComboBox
        Me.cbColor_Back = New System.Windows.Forms.ComboBox
        Me.lblColor_Front = New System.Windows.Forms.Label
        Me.lblColor_Back = New System.Windows.Forms.Label
        Me.gbColor = New System.Windows.Forms.GroupBox
        Me.lblVisLimits = New System.Windows.Forms.Label
        Me.lblSpread_H = New System.Windows.Forms.Label
        Me.tbSpread_H = New System.Windows.Forms.TextBox
        Me.tbSpread_V = New System.Windows.Forms.TextBox
        Me.lblSpread_V = New System.Windows.Forms.Label
        Me.gbVisLimits = New System.Windows.Forms.GroupBox
        Me.lblColor = New System.Windows.Forms.Label
        Me.btnGo = New System.Windows.Forms.Button
        Me.cbType_Light = New System.Windows.Forms.ComboBox
        Me.lblSlope = New System.Windows.Forms.Label
        Me.lblHeading = New System.Windows.Forms.Label
        Me.tbHeading = New System.Windows.Forms.TextBox
        Me.tbSlope = New System.Windows.Forms.TextBox
        Me.gbOrientation = New System.Windows.Forms.GroupBox
        Me.lblOrientation = New System.Windows.Forms.Label
        Me.lblSequence = New System.Windows.Forms.Label
        Me.cbSequence = New System.Windows.Forms.ComboBox
        Me.rbStrobes_8 = New System.Windows.Forms.RadioButton
        Me.rbStrobes_16 = New System.Windows.Forms.RadioButton
        Me.gbStrobe = New System.Windows.Forms.GroupBox
        Me.rbStrobes_24 = New System.Windows.Forms.RadioButton
        Me.cbSeed_Strobe = New System.Windows.Forms.ComboBox
        Me.chkStrobe_LimitVis = New System.Windows.Forms.CheckBox
        Me.lblSeed_Strobe = New System.Windows.Forms.Label
        Me.lblSeq_Of = New System.Windows.Forms.Label
        Me.lblQtyBulbs = New System.Windows.Forms.Label
        Me.tbQtyBulbs = New System.Windows.Forms.TextBox
        Me.lblElement = New System.Windows.Forms.Label
        Me.btnSelect_BaseModel = New System.Windows.Forms.Button
        Me.lblStrobe = New System.Windows.Forms.Label
        Me.lblBeacon = New System.Windows.Forms.Label
        Me.gbBeacon = New System.Windows.Forms.GroupBox
        Me.cbSeed_Beacon = New System.Windows.Forms.ComboBox
        Me.lblSeed_Beacon = New System.Windows.Forms.Label
        Me.tbBeacon_Period = New System.Windows.Forms.TextBox
        Me.tbBeacon_Strobes = New System.Windows.Forms.TextBox
        Me.lblBeacon_Strobes = New System.Windows.Forms.Label
        Me.tbBeacon_On_Sec = New System.Windows.Forms.TextBox
        Me.lblBeacon_On_Sec = New System.Windows.Forms.Label
        Me.lblBeacon_Period = New System.Windows.Forms.Label
        Me.cbPath_Library = New System.Windows.Forms.ComboBox
        Me.gbLight = New System.Windows.Forms.GroupBox
        Me.rbUse_BGL_LIGHT = New System.Windows.Forms.RadioButton
        Me.rbUse_Effect = New System.Windows.Forms.RadioButton
        Me.gbPCL = New System.Windows.Forms.GroupBox
        Me.tbPCL_AutoOff = New System.Windows.Forms.TextBox
        Me.lblPCL_AutoOff = New System.Windows.Forms.Label
        Me.cbPCL_Trigger = New System.Windows.Forms.ComboBox
        Me.lblPCL_Trigger = New System.Windows.Forms.Label
        Me.tbPCL_Value = New System.Windows.Forms.TextBox
        Me.lblPCL_Value = New System.Windows.Forms.Label
        Me.lblPCL = New System.Windows.Forms.Label
        Me.gbOpHours = New System.Windows.Forms.GroupBox
        Me.chkOpHours_24 = New System.Windows.Forms.CheckBox
        Me.tbOpHours_UTCOffset = New System.Windows.Forms.TextBox
        Me.lblOpHours_UTCOffset = New System.Windows.Forms.Label
        Me.tbOpHours_To = New System.Windows.Forms.TextBox
        Me.lblOpHours_To = New System.Windows.Forms.Label
        Me.tbOpHours_From = New System.Windows.Forms.TextBox
        Me.lblOpHours_From = New System.Windows.Forms.Label
        Me.lblOpHours = New System.Windows.Forms.Label
        Me.lblSimObjects_ID = New System.Windows.Forms.Label
        Me.tbSimObjects_ID = New System.Windows.Forms.TextBox
        Me.tbPath_SceneryFolder = New System.Windows.Forms.TextBox
        Me.lblSceneryFolderName = New System.Windows.Forms.Label
        Me.lblDivider_PCL = New System.Windows.Forms.Label
        Me.gbLOD = New System.Windows.Forms.GroupBox
        Me.lblLOD_Size_Max = New System.Windows.Forms.Label
        Me.tbLOD_Size_Max = New System.Windows.Forms.TextBox
        Me.tbLOD_Size_Min = New System.Windows.Forms.TextBox
        Me.lblLOD_Range = New System.Windows.Forms.Label
        Me.lblLOD_Size_Min = New System.Windows.Forms.Label
        Me.tbLOD_Range = New System.Windows.Forms.TextBox
        Me.lblLOD = New System.Windows.Forms.Label
        Me.lblDivider_LibraryFolder = New System.Windows.Forms.Label
        Me.gbYBias = New System.Windows.Forms.GroupBox
        Me.tbYBias_Wigwag = New System.Windows.Forms.TextBox
        Me.lblYBias_Wigwag = New System.Windows.Forms.Label
        Me.tbYBias_PAPI_VASI = New System.Windows.Forms.TextBox
        Me.lblYBias_PAPI_VASI = New System.Windows.Forms.Label
        Me.tbYBias_Approach = New System.Windows.Forms.TextBox
        Me.lblYBias_Approach = New System.Windows.Forms.Label
        Me.lblYBias = New System.Windows.Forms.Label
        Me.chkAttToScenery = New System.Windows.Forms.CheckBox
        Me.gbGuid.SuspendLayout()
        Me.gbColor.SuspendLayout()
        Me.gbVisLimits.SuspendLayout()
        Me.gbOrientation.SuspendLayout()
        Me.gbStrobe.SuspendLayout()
        Me.gbBeacon.SuspendLayout()
        Me.gbLight.SuspendLayout()
        Me.gbPCL.SuspendLayout()
        Me.gbOpHours.SuspendLayout()
        Me.gbLOD.SuspendLayout()
        Me.gbYBias.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkKillShadow
        '
        Me.chkKillShadow.AutoSize = True
        Me.chkKillShadow.Location = New System.Drawing.Point(506, 385)
        Me.chkKillShadow.Name = "chkKillShadow"
        Me.chkKillShadow.Size = New System.Drawing.Size(81, 17)
        Me.chkKillShadow.TabIndex = 32
        Me.chkKillShadow.Text = "Kill Shadow"
        Me.chkKillShadow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkKillShadow.UseVisualStyleBackColor = True
        '
        'lblFolder_Library
        '
        Me.lblFolder_Library.AutoSize = True
        Me.lblFolder_Library.Location = New System.Drawing.Point(256, 18)
        Me.lblFolder_Library.Name = "lblFolder_Library"
        Me.lblFolder_Library.Size = New System.Drawing.Size(70, 13)
        Me.lblFolder_Library.TabIndex = 93
        Me.lblFolder_Library.Text = "Library Folder"
        '
        'btnSelect_Library
        '
        Me.btnSelect_Library.Location = New System.Drawing.Point(480, 28)
        Me.btnSelect_Library.Name = "btnSelect_Library"
        Me.btnSelect_Library.Size = New System.Drawing.Size(91, 30)
        Me.btnSelect_Library.TabIndex = 92
        Me.btnSelect_Library.Text = "Select"
        Me.btnSelect_Library.UseVisualStyleBackColor = True
        '
        'btnMakeArray
        '
        Me.btnMakeArray.Location = New System.Drawing.Point(218, 322)
        Me.btnMakeArray.Name = "btnMakeArray"
        Me.btnMakeArray.Size = New System.Drawing.Size(103, 30)
        Me.btnMakeArray.TabIndex = 93
        Me.btnMakeArray.Text = "Make Array"
        Me.btnMakeArray.UseVisualStyleBackColor = True
        '
        'btnMakeLibrary
        '
        Me.btnMakeLibrary.Location = New System.Drawing.Point(63, 322)
        Me.btnMakeLibrary.Name = "btnMakeLibrary"
        Me.btnMakeLibrary.Size = New System.Drawing.Size(111, 30)
        Me.btnMakeLibrary.TabIndex = 95
        Me.btnMakeLibrary.Text = "Make Library"
        Me.btnMakeLibrary.UseVisualStyleBackColor = True
        '
        'tbBaseModel
        '
        Me.tbBaseModel.Location = New System.Drawing.Point(125, 740)
        Me.tbBaseModel.Name = "tbBaseModel"
        Me.tbBaseModel.Size = New System.Drawing.Size(187, 20)
        Me.tbBaseModel.TabIndex = 20
        '
        'lblBaseModel
        '
        Me.lblBaseModel.AutoSize = True
        Me.lblBaseModel.Location = New System.Drawing.Point(16, 740)
        Me.lblBaseModel.Name = "lblBaseModel"
        Me.lblBaseModel.Size = New System.Drawing.Size(94, 13)
        Me.lblBaseModel.TabIndex = 113
        Me.lblBaseModel.Text = "Base Model Name"
        '
        'btnElement_New
        '
        Me.btnElement_New.Location = New System.Drawing.Point(7, 385)
        Me.btnElement_New.Name = "btnElement_New"
        Me.btnElement_New.Size = New System.Drawing.Size(91, 30)
        Me.btnElement_New.TabIndex = 114
        Me.btnElement_New.Text = "New"
        Me.btnElement_New.UseVisualStyleBackColor = True
        '
        'cbElement
        '
        Me.cbElement.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbElement.FormattingEnabled = True
        Me.cbElement.Location = New System.Drawing.Point(116, 391)
        Me.cbElement.Name = "cbElement"
        Me.cbElement.Size = New System.Drawing.Size(320, 21)
        Me.cbElement.TabIndex = 2
        '
        'tbGuid
        '
        Me.tbGuid.Location = New System.Drawing.Point(123, 475)
        Me.tbGuid.Name = "tbGuid"
        Me.tbGuid.Size = New System.Drawing.Size(256, 20)
        Me.tbGuid.TabIndex = 122
        '
        'gbGuid
        '
        Me.gbGuid.Controls.Add(Me.rbGuid_FS9)
        Me.gbGuid.Controls.Add(Me.rbGuid_Std)
        Me.gbGuid.Location = New System.Drawing.Point(450, 465)
        Me.gbGuid.Name = "gbGuid"
        Me.gbGuid.Size = New System.Drawing.Size(105, 34)
        Me.gbGuid.TabIndex = 124
        Me.gbGuid.TabStop = False
        '
        'rbGuid_FS9
        '
        Me.rbGuid_FS9.AutoSize = True
        Me.rbGuid_FS9.Location = New System.Drawing.Point(6, 11)
        Me.rbGuid_FS9.Name = "rbGuid_FS9"
        Me.rbGuid_FS9.Size = New System.Drawing.Size(44, 17)
        Me.rbGuid_FS9.TabIndex = 74
        Me.rbGuid_FS9.TabStop = True
        Me.rbGuid_FS9.Text = "FS9"
        Me.rbGuid_FS9.UseVisualStyleBackColor = True
        '
        'rbGuid_Std
        '
        Me.rbGuid_Std.AutoSize = True
        Me.rbGuid_Std.Location = New System.Drawing.Point(57, 11)
        Me.rbGuid_Std.Name = "rbGuid_Std"
        Me.rbGuid_Std.Size = New System.Drawing.Size(44, 17)
        Me.rbGuid_Std.TabIndex = 75
        Me.rbGuid_Std.TabStop = True
        Me.rbGuid_Std.Text = "Std."
        Me.rbGuid_Std.UseVisualStyleBackColor = True
        '
        'lblGuid
        '
        Me.lblGuid.AutoSize = True
        Me.lblGuid.Location = New System.Drawing.Point(238, 459)
        Me.lblGuid.Name = "lblGuid"
        Me.lblGuid.Size = New System.Drawing.Size(29, 13)
        Me.lblGuid.TabIndex = 125
        Me.lblGuid.Text = "Guid"
        '
        'lblGuidFormat
        '
        Me.lblGuidFormat.AutoSize = True
        Me.lblGuidFormat.Location = New System.Drawing.Point(406, 478)
        Me.lblGuidFormat.Name = "lblGuidFormat"
        Me.lblGuidFormat.Size = New System.Drawing.Size(39, 13)
        Me.lblGuidFormat.TabIndex = 128
        Me.lblGuidFormat.Text = "Format"
        '
        'chkLightOnly
        '
        Me.chkLightOnly.AutoSize = True
        Me.chkLightOnly.Location = New System.Drawing.Point(504, 408)
        Me.chkLightOnly.Name = "chkLightOnly"
        Me.chkLightOnly.Size = New System.Drawing.Size(73, 17)
        Me.chkLightOnly.TabIndex = 131
        Me.chkLightOnly.Text = "Light Only"
        Me.chkLightOnly.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLightOnly.UseVisualStyleBackColor = True
        '
        'btnElement_Edit
        '
        Me.btnElement_Edit.Location = New System.Drawing.Point(116, 418)
        Me.btnElement_Edit.Name = "btnElement_Edit"
        Me.btnElement_Edit.Size = New System.Drawing.Size(101, 22)
        Me.btnElement_Edit.TabIndex = 132
        Me.btnElement_Edit.Text = "Change Name"
        Me.btnElement_Edit.UseVisualStyleBackColor = True
        '
        'btnNewGuid
        '
        Me.btnNewGuid.Location = New System.Drawing.Point(15, 473)
        Me.btnNewGuid.Name = "btnNewGuid"
        Me.btnNewGuid.Size = New System.Drawing.Size(91, 30)
        Me.btnNewGuid.TabIndex = 133
        Me.btnNewGuid.Text = "New"
        Me.btnNewGuid.UseVisualStyleBackColor = True
        '
        'lblType_Light
        '
        Me.lblType_Light.AutoSize = True
        Me.lblType_Light.Location = New System.Drawing.Point(45, 517)
        Me.lblType_Light.Name = "lblType_Light"
        Me.lblType_Light.Size = New System.Drawing.Size(57, 13)
        Me.lblType_Light.TabIndex = 31
        Me.lblType_Light.Text = "Light Type"
        '
        'cbColor_Front
        '
        Me.cbColor_Front.FormattingEnabled = True
        Me.cbColor_Front.Location = New System.Drawing.Point(47, 16)
        Me.cbColor_Front.Name = "cbColor_Front"
        Me.cbColor_Front.Size = New System.Drawing.Size(60, 21)
        Me.cbColor_Front.TabIndex = 9
        '
        'cbColor_Back
        '
        Me.cbColor_Back.FormattingEnabled = True
        Me.cbColor_Back.Location = New System.Drawing.Point(155, 15)
        Me.cbColor_Back.Name = "cbColor_Back"
        Me.cbColor_Back.Size = New System.Drawing.Size(70, 21)
        Me.cbColor_Back.TabIndex = 10
        '
        'lblColor_Front
        '
        Me.lblColor_Front.AutoSize = True
        Me.lblColor_Front.Location = New System.Drawing.Point(10, 19)
        Me.lblColor_Front.Name = "lblColor_Front"
        Me.lblColor_Front.Size = New System.Drawing.Size(31, 13)
        Me.lblColor_Front.TabIndex = 50
        Me.lblColor_Front.Text = "Front"
        '
        'lblColor_Back
        '
        Me.lblColor_Back.AutoSize = True
        Me.lblColor_Back.Location = New System.Drawing.Point(122, 19)
        Me.lblColor_Back.Name = "lblColor_Back"
        Me.lblColor_Back.Size = New System.Drawing.Size(32, 13)
        Me.lblColor_Back.TabIndex = 51
        Me.lblColor_Back.Text = "Back"
        '
        'gbColor
        '
        Me.gbColor.Controls.Add(Me.lblColor_Back)
        Me.gbColor.Controls.Add(Me.lblColor_Front)
        Me.gbColor.Controls.Add(Me.cbColor_Back)
        Me.gbColor.Controls.Add(Me.cbColor_Front)
        Me.gbColor.Location = New System.Drawing.Point(337, 499)
        Me.gbColor.Name = "gbColor"
        Me.gbColor.Size = New System.Drawing.Size(238, 46)
        Me.gbColor.TabIndex = 52
        Me.gbColor.TabStop = False
        '
        'lblVisLimits
        '
        Me.lblVisLimits.AutoSize = True
        Me.lblVisLimits.Location = New System.Drawing.Point(28, 708)
        Me.lblVisLimits.Name = "lblVisLimits"
        Me.lblVisLimits.Size = New System.Drawing.Size(43, 13)
        Me.lblVisLimits.TabIndex = 62
        Me.lblVisLimits.Text = "Visibility"
        '
        'lblSpread_H
        '
        Me.lblSpread_H.AutoSize = True
        Me.lblSpread_H.Location = New System.Drawing.Point(6, 19)
        Me.lblSpread_H.Name = "lblSpread_H"
        Me.lblSpread_H.Size = New System.Drawing.Size(150, 13)
        Me.lblSpread_H.TabIndex = 57
        Me.lblSpread_H.Text = "Light Spread - Horizontal (deg)"
        '
        'tbSpread_H
        '
        Me.tbSpread_H.Location = New System.Drawing.Point(165, 16)
        Me.tbSpread_H.Name = "tbSpread_H"
        Me.tbSpread_H.Size = New System.Drawing.Size(37, 20)
        Me.tbSpread_H.TabIndex = 14
        '
        'tbSpread_V
        '
        Me.tbSpread_V.Location = New System.Drawing.Point(337, 16)
        Me.tbSpread_V.Name = "tbSpread_V"
        Me.tbSpread_V.Size = New System.Drawing.Size(42, 20)
        Me.tbSpread_V.TabIndex = 15
        '
        'lblSpread_V
        '
        Me.lblSpread_V.AutoSize = True
        Me.lblSpread_V.Location = New System.Drawing.Point(286, 19)
        Me.lblSpread_V.Name = "lblSpread_V"
        Me.lblSpread_V.Size = New System.Drawing.Size(45, 13)
        Me.lblSpread_V.TabIndex = 61
        Me.lblSpread_V.Text = "Vertical "
        '
        'gbVisLimits
        '
        Me.gbVisLimits.Controls.Add(Me.lblSpread_V)
        Me.gbVisLimits.Controls.Add(Me.tbSpread_V)
        Me.gbVisLimits.Controls.Add(Me.tbSpread_H)
        Me.gbVisLimits.Controls.Add(Me.lblSpread_H)
        Me.gbVisLimits.Location = New System.Drawing.Point(126, 689)
        Me.gbVisLimits.Name = "gbVisLimits"
        Me.gbVisLimits.Size = New System.Drawing.Size(428, 46)
        Me.gbVisLimits.TabIndex = 63
        Me.gbVisLimits.TabStop = False
        '
        'lblColor
        '
        Me.lblColor.AutoSize = True
        Me.lblColor.Location = New System.Drawing.Point(297, 518)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.Size = New System.Drawing.Size(31, 13)
        Me.lblColor.TabIndex = 64
        Me.lblColor.Text = "Color"
        Me.lblColor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(218, 833)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(151, 34)
        Me.btnGo.TabIndex = 22
        Me.btnGo.Text = "Create/Save Element"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'cbType_Light
        '
        Me.cbType_Light.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbType_Light.FormattingEnabled = True
        Me.cbType_Light.Location = New System.Drawing.Point(120, 514)
        Me.cbType_Light.Name = "cbType_Light"
        Me.cbType_Light.Size = New System.Drawing.Size(149, 21)
        Me.cbType_Light.TabIndex = 5
        '
        'lblSlope
        '
        Me.lblSlope.AutoSize = True
        Me.lblSlope.Location = New System.Drawing.Point(252, 19)
        Me.lblSlope.Name = "lblSlope"
        Me.lblSlope.Size = New System.Drawing.Size(137, 13)
        Me.lblSlope.TabIndex = 45
        Me.lblSlope.Text = "Slope from Horizontal (deg.)"
        '
        'lblHeading
        '
        Me.lblHeading.AutoSize = True
        Me.lblHeading.Location = New System.Drawing.Point(9, 19)
        Me.lblHeading.Name = "lblHeading"
        Me.lblHeading.Size = New System.Drawing.Size(181, 13)
        Me.lblHeading.TabIndex = 24
        Me.lblHeading.Text = "Runway/User-Facing Heading (deg.)"
        '
        'tbHeading
        '
        Me.tbHeading.Location = New System.Drawing.Point(196, 16)
        Me.tbHeading.Name = "tbHeading"
        Me.tbHeading.Size = New System.Drawing.Size(38, 20)
        Me.tbHeading.TabIndex = 12
        '
        'tbSlope
        '
        Me.tbSlope.Location = New System.Drawing.Point(382, 16)
        Me.tbSlope.Name = "tbSlope"
        Me.tbSlope.Size = New System.Drawing.Size(38, 20)
        Me.tbSlope.TabIndex = 13
        '
        'gbOrientation
        '
        Me.gbOrientation.Controls.Add(Me.tbSlope)
        Me.gbOrientation.Controls.Add(Me.tbHeading)
        Me.gbOrientation.Controls.Add(Me.lblHeading)
        Me.gbOrientation.Controls.Add(Me.lblSlope)
        Me.gbOrientation.Location = New System.Drawing.Point(123, 637)
        Me.gbOrientation.Name = "gbOrientation"
        Me.gbOrientation.Size = New System.Drawing.Size(430, 46)
        Me.gbOrientation.TabIndex = 85
        Me.gbOrientation.TabStop = False
        '
        'lblOrientation
        '
        Me.lblOrientation.AutoSize = True
        Me.lblOrientation.Location = New System.Drawing.Point(52, 656)
        Me.lblOrientation.Name = "lblOrientation"
        Me.lblOrientation.Size = New System.Drawing.Size(58, 13)
        Me.lblOrientation.TabIndex = 86
        Me.lblOrientation.Text = "Orientation"
        '
        'lblSequence
        '
        Me.lblSequence.AutoSize = True
        Me.lblSequence.Location = New System.Drawing.Point(13, 14)
        Me.lblSequence.Name = "lblSequence"
        Me.lblSequence.Size = New System.Drawing.Size(56, 13)
        Me.lblSequence.TabIndex = 88
        Me.lblSequence.Text = "Sequence"
        '
        'cbSequence
        '
        Me.cbSequence.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSequence.FormattingEnabled = True
        Me.cbSequence.Location = New System.Drawing.Point(75, 11)
        Me.cbSequence.Name = "cbSequence"
        Me.cbSequence.Size = New System.Drawing.Size(42, 21)
        Me.cbSequence.TabIndex = 6
        '
        'rbStrobes_8
        '
        Me.rbStrobes_8.AutoSize = True
        Me.rbStrobes_8.Location = New System.Drawing.Point(144, 13)
        Me.rbStrobes_8.Name = "rbStrobes_8"
        Me.rbStrobes_8.Size = New System.Drawing.Size(31, 17)
        Me.rbStrobes_8.TabIndex = 7
        Me.rbStrobes_8.TabStop = True
        Me.rbStrobes_8.Text = "8"
        Me.rbStrobes_8.UseVisualStyleBackColor = True
        '
        'rbStrobes_16
        '
        Me.rbStrobes_16.AutoSize = True
        Me.rbStrobes_16.Location = New System.Drawing.Point(178, 13)
        Me.rbStrobes_16.Name = "rbStrobes_16"
        Me.rbStrobes_16.Size = New System.Drawing.Size(37, 17)
        Me.rbStrobes_16.TabIndex = 8
        Me.rbStrobes_16.TabStop = True
        Me.rbStrobes_16.Text = "16"
        Me.rbStrobes_16.UseVisualStyleBackColor = True
        '
        'gbStrobe
        '
        Me.gbStrobe.Controls.Add(Me.rbStrobes_24)
        Me.gbStrobe.Controls.Add(Me.cbSeed_Strobe)
        Me.gbStrobe.Controls.Add(Me.chkStrobe_LimitVis)
        Me.gbStrobe.Controls.Add(Me.lblSeed_Strobe)
        Me.gbStrobe.Controls.Add(Me.rbStrobes_16)
        Me.gbStrobe.Controls.Add(Me.rbStrobes_8)
        Me.gbStrobe.Controls.Add(Me.cbSequence)
        Me.gbStrobe.Controls.Add(Me.lblSequence)
        Me.gbStrobe.Controls.Add(Me.lblSeq_Of)
        Me.gbStrobe.Location = New System.Drawing.Point(122, 551)
        Me.gbStrobe.Name = "gbStrobe"
        Me.gbStrobe.Size = New System.Drawing.Size(435, 38)
        Me.gbStrobe.TabIndex = 103
        Me.gbStrobe.TabStop = False
        '
        'rbStrobes_24
        '
        Me.rbStrobes_24.AutoSize = True
        Me.rbStrobes_24.Location = New System.Drawing.Point(217, 14)
        Me.rbStrobes_24.Name = "rbStrobes_24"
        Me.rbStrobes_24.Size = New System.Drawing.Size(37, 17)
        Me.rbStrobes_24.TabIndex = 149
        Me.rbStrobes_24.TabStop = True
        Me.rbStrobes_24.Text = "24"
        Me.rbStrobes_24.UseVisualStyleBackColor = True
        '
        'cbSeed_Strobe
        '
        Me.cbSeed_Strobe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSeed_Strobe.FormattingEnabled = True
        Me.cbSeed_Strobe.Location = New System.Drawing.Point(297, 13)
        Me.cbSeed_Strobe.Name = "cbSeed_Strobe"
        Me.cbSeed_Strobe.Size = New System.Drawing.Size(30, 21)
        Me.cbSeed_Strobe.TabIndex = 147
        '
        'chkStrobe_LimitVis
        '
        Me.chkStrobe_LimitVis.AutoSize = True
        Me.chkStrobe_LimitVis.Location = New System.Drawing.Point(342, 13)
        Me.chkStrobe_LimitVis.Name = "chkStrobe_LimitVis"
        Me.chkStrobe_LimitVis.Size = New System.Drawing.Size(86, 17)
        Me.chkStrobe_LimitVis.TabIndex = 146
        Me.chkStrobe_LimitVis.Text = "Limit Visibility"
        Me.chkStrobe_LimitVis.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkStrobe_LimitVis.UseVisualStyleBackColor = True
        '
        'lblSeed_Strobe
        '
        Me.lblSeed_Strobe.AutoSize = True
        Me.lblSeed_Strobe.Location = New System.Drawing.Point(261, 17)
        Me.lblSeed_Strobe.Name = "lblSeed_Strobe"
        Me.lblSeed_Strobe.Size = New System.Drawing.Size(32, 13)
        Me.lblSeed_Strobe.TabIndex = 148
        Me.lblSeed_Strobe.Text = "Seed"
        '
        'lblSeq_Of
        '
        Me.lblSeq_Of.AutoSize = True
        Me.lblSeq_Of.Location = New System.Drawing.Point(123, 14)
        Me.lblSeq_Of.Name = "lblSeq_Of"
        Me.lblSeq_Of.Size = New System.Drawing.Size(16, 13)
        Me.lblSeq_Of.TabIndex = 115
        Me.lblSeq_Of.Text = "of"
        '
        'lblQtyBulbs
        '
        Me.lblQtyBulbs.AutoSize = True
        Me.lblQtyBulbs.Location = New System.Drawing.Point(155, 20)
        Me.lblQtyBulbs.Name = "lblQtyBulbs"
        Me.lblQtyBulbs.Size = New System.Drawing.Size(57, 13)
        Me.lblQtyBulbs.TabIndex = 130
        Me.lblQtyBulbs.Text = "# of Lights"
        '
        'tbQtyBulbs
        '
        Me.tbQtyBulbs.Location = New System.Drawing.Point(218, 17)
        Me.tbQtyBulbs.Name = "tbQtyBulbs"
        Me.tbQtyBulbs.Size = New System.Drawing.Size(24, 20)
        Me.tbQtyBulbs.TabIndex = 11
        '
        'lblElement
        '
        Me.lblElement.AutoSize = True
        Me.lblElement.Location = New System.Drawing.Point(240, 375)
        Me.lblElement.Name = "lblElement"
        Me.lblElement.Size = New System.Drawing.Size(45, 13)
        Me.lblElement.TabIndex = 144
        Me.lblElement.Text = "Element"
        '
        'btnSelect_BaseModel
        '
        Me.btnSelect_BaseModel.Location = New System.Drawing.Point(337, 740)
        Me.btnSelect_BaseModel.Name = "btnSelect_BaseModel"
        Me.btnSelect_BaseModel.Size = New System.Drawing.Size(91, 30)
        Me.btnSelect_BaseModel.TabIndex = 145
        Me.btnSelect_BaseModel.Text = "Select"
        Me.btnSelect_BaseModel.UseVisualStyleBackColor = True
        '
        'lblStrobe
        '
        Me.lblStrobe.AutoSize = True
        Me.lblStrobe.Location = New System.Drawing.Point(44, 565)
        Me.lblStrobe.Name = "lblStrobe"
        Me.lblStrobe.Size = New System.Drawing.Size(43, 13)
        Me.lblStrobe.TabIndex = 146
        Me.lblStrobe.Text = "Strobes"
        '
        'lblBeacon
        '
        Me.lblBeacon.AutoSize = True
        Me.lblBeacon.Location = New System.Drawing.Point(44, 609)
        Me.lblBeacon.Name = "lblBeacon"
        Me.lblBeacon.Size = New System.Drawing.Size(49, 13)
        Me.lblBeacon.TabIndex = 148
        Me.lblBeacon.Text = "Beacons"
        '
        'gbBeacon
        '
        Me.gbBeacon.Controls.Add(Me.cbSeed_Beacon)
        Me.gbBeacon.Controls.Add(Me.lblSeed_Beacon)
        Me.gbBeacon.Controls.Add(Me.tbBeacon_Period)
        Me.gbBeacon.Controls.Add(Me.tbBeacon_Strobes)
        Me.gbBeacon.Controls.Add(Me.lblBeacon_Strobes)
        Me.gbBeacon.Controls.Add(Me.tbBeacon_On_Sec)
        Me.gbBeacon.Controls.Add(Me.lblBeacon_On_Sec)
        Me.gbBeacon.Controls.Add(Me.lblBeacon_Period)
        Me.gbBeacon.Location = New System.Drawing.Point(122, 595)
        Me.gbBeacon.Name = "gbBeacon"
        Me.gbBeacon.Size = New System.Drawing.Size(527, 38)
        Me.gbBeacon.TabIndex = 147
        Me.gbBeacon.TabStop = False
        '
        'cbSeed_Beacon
        '
        Me.cbSeed_Beacon.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSeed_Beacon.FormattingEnabled = True
        Me.cbSeed_Beacon.Location = New System.Drawing.Point(491, 11)
        Me.cbSeed_Beacon.Name = "cbSeed_Beacon"
        Me.cbSeed_Beacon.Size = New System.Drawing.Size(30, 21)
        Me.cbSeed_Beacon.TabIndex = 154
        '
        'lblSeed_Beacon
        '
        Me.lblSeed_Beacon.AutoSize = True
        Me.lblSeed_Beacon.Location = New System.Drawing.Point(455, 15)
        Me.lblSeed_Beacon.Name = "lblSeed_Beacon"
        Me.lblSeed_Beacon.Size = New System.Drawing.Size(32, 13)
        Me.lblSeed_Beacon.TabIndex = 155
        Me.lblSeed_Beacon.Text = "Seed"
        '
        'tbBeacon_Period
        '
        Me.tbBeacon_Period.Location = New System.Drawing.Point(75, 11)
        Me.tbBeacon_Period.Name = "tbBeacon_Period"
        Me.tbBeacon_Period.Size = New System.Drawing.Size(32, 20)
        Me.tbBeacon_Period.TabIndex = 153
        '
        'tbBeacon_Strobes
        '
        Me.tbBeacon_Strobes.Location = New System.Drawing.Point(412, 12)
        Me.tbBeacon_Strobes.Name = "tbBeacon_Strobes"
        Me.tbBeacon_Strobes.Size = New System.Drawing.Size(32, 20)
        Me.tbBeacon_Strobes.TabIndex = 152
        '
        'lblBeacon_Strobes
        '
        Me.lblBeacon_Strobes.AutoSize = True
        Me.lblBeacon_Strobes.Location = New System.Drawing.Point(269, 16)
        Me.lblBeacon_Strobes.Name = "lblBeacon_Strobes"
        Me.lblBeacon_Strobes.Size = New System.Drawing.Size(145, 13)
        Me.lblBeacon_Strobes.TabIndex = 151
        Me.lblBeacon_Strobes.Text = "(Daytime) Strobe flashes/min."
        '
        'tbBeacon_On_Sec
        '
        Me.tbBeacon_On_Sec.Location = New System.Drawing.Point(225, 11)
        Me.tbBeacon_On_Sec.Name = "tbBeacon_On_Sec"
        Me.tbBeacon_On_Sec.Size = New System.Drawing.Size(29, 20)
        Me.tbBeacon_On_Sec.TabIndex = 147
        '
        'lblBeacon_On_Sec
        '
        Me.lblBeacon_On_Sec.AutoSize = True
        Me.lblBeacon_On_Sec.Location = New System.Drawing.Point(136, 15)
        Me.lblBeacon_On_Sec.Name = "lblBeacon_On_Sec"
        Me.lblBeacon_On_Sec.Size = New System.Drawing.Size(86, 13)
        Me.lblBeacon_On_Sec.TabIndex = 148
        Me.lblBeacon_On_Sec.Text = "Red on for (sec.)"
        '
        'lblBeacon_Period
        '
        Me.lblBeacon_Period.AutoSize = True
        Me.lblBeacon_Period.Location = New System.Drawing.Point(13, 14)
        Me.lblBeacon_Period.Name = "lblBeacon_Period"
        Me.lblBeacon_Period.Size = New System.Drawing.Size(66, 13)
        Me.lblBeacon_Period.TabIndex = 88
        Me.lblBeacon_Period.Text = "Period (sec.)"
        '
        'cbPath_Library
        '
        Me.cbPath_Library.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append
        Me.cbPath_Library.FormattingEnabled = True
        Me.cbPath_Library.Location = New System.Drawing.Point(49, 34)
        Me.cbPath_Library.Name = "cbPath_Library"
        Me.cbPath_Library.Size = New System.Drawing.Size(414, 21)
        Me.cbPath_Library.TabIndex = 149
        '
        'gbLight
        '
        Me.gbLight.Controls.Add(Me.rbUse_BGL_LIGHT)
        Me.gbLight.Controls.Add(Me.rbUse_Effect)
        Me.gbLight.Controls.Add(Me.lblQtyBulbs)
        Me.gbLight.Controls.Add(Me.tbQtyBulbs)
        Me.gbLight.Location = New System.Drawing.Point(229, 411)
        Me.gbLight.Name = "gbLight"
        Me.gbLight.Size = New System.Drawing.Size(261, 40)
        Me.gbLight.TabIndex = 150
        Me.gbLight.TabStop = False
        '
        'rbUse_BGL_LIGHT
        '
        Me.rbUse_BGL_LIGHT.AutoSize = True
        Me.rbUse_BGL_LIGHT.Location = New System.Drawing.Point(6, 18)
        Me.rbUse_BGL_LIGHT.Name = "rbUse_BGL_LIGHT"
        Me.rbUse_BGL_LIGHT.Size = New System.Drawing.Size(84, 17)
        Me.rbUse_BGL_LIGHT.TabIndex = 76
        Me.rbUse_BGL_LIGHT.TabStop = True
        Me.rbUse_BGL_LIGHT.Text = "BGL_LIGHT"
        Me.rbUse_BGL_LIGHT.UseVisualStyleBackColor = True
        '
        'rbUse_Effect
        '
        Me.rbUse_Effect.AutoSize = True
        Me.rbUse_Effect.Location = New System.Drawing.Point(96, 18)
        Me.rbUse_Effect.Name = "rbUse_Effect"
        Me.rbUse_Effect.Size = New System.Drawing.Size(53, 17)
        Me.rbUse_Effect.TabIndex = 77
        Me.rbUse_Effect.TabStop = True
        Me.rbUse_Effect.Text = "Effect"
        Me.rbUse_Effect.UseVisualStyleBackColor = True
        '
        'gbPCL
        '
        Me.gbPCL.Controls.Add(Me.tbPCL_AutoOff)
        Me.gbPCL.Controls.Add(Me.lblPCL_AutoOff)
        Me.gbPCL.Controls.Add(Me.cbPCL_Trigger)
        Me.gbPCL.Controls.Add(Me.lblPCL_Trigger)
        Me.gbPCL.Controls.Add(Me.tbPCL_Value)
        Me.gbPCL.Controls.Add(Me.lblPCL_Value)
        Me.gbPCL.Location = New System.Drawing.Point(105, 145)
        Me.gbPCL.Name = "gbPCL"
        Me.gbPCL.Size = New System.Drawing.Size(408, 52)
        Me.gbPCL.TabIndex = 156
        Me.gbPCL.TabStop = False
        '
        'tbPCL_AutoOff
        '
        Me.tbPCL_AutoOff.Location = New System.Drawing.Point(359, 16)
        Me.tbPCL_AutoOff.Name = "tbPCL_AutoOff"
        Me.tbPCL_AutoOff.Size = New System.Drawing.Size(27, 20)
        Me.tbPCL_AutoOff.TabIndex = 137
        '
        'lblPCL_AutoOff
        '
        Me.lblPCL_AutoOff.AutoSize = True
        Me.lblPCL_AutoOff.Location = New System.Drawing.Point(279, 20)
        Me.lblPCL_AutoOff.Name = "lblPCL_AutoOff"
        Me.lblPCL_AutoOff.Size = New System.Drawing.Size(74, 13)
        Me.lblPCL_AutoOff.TabIndex = 138
        Me.lblPCL_AutoOff.Text = "Auto-Off (min.)"
        '
        'cbPCL_Trigger
        '
        Me.cbPCL_Trigger.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append
        Me.cbPCL_Trigger.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cbPCL_Trigger.FormattingEnabled = True
        Me.cbPCL_Trigger.Location = New System.Drawing.Point(50, 16)
        Me.cbPCL_Trigger.Name = "cbPCL_Trigger"
        Me.cbPCL_Trigger.Size = New System.Drawing.Size(105, 21)
        Me.cbPCL_Trigger.TabIndex = 131
        '
        'lblPCL_Trigger
        '
        Me.lblPCL_Trigger.AutoSize = True
        Me.lblPCL_Trigger.Location = New System.Drawing.Point(6, 20)
        Me.lblPCL_Trigger.Name = "lblPCL_Trigger"
        Me.lblPCL_Trigger.Size = New System.Drawing.Size(40, 13)
        Me.lblPCL_Trigger.TabIndex = 83
        Me.lblPCL_Trigger.Text = "Control"
        '
        'tbPCL_Value
        '
        Me.tbPCL_Value.Location = New System.Drawing.Point(225, 17)
        Me.tbPCL_Value.Name = "tbPCL_Value"
        Me.tbPCL_Value.Size = New System.Drawing.Size(48, 20)
        Me.tbPCL_Value.TabIndex = 18
        '
        'lblPCL_Value
        '
        Me.lblPCL_Value.AutoSize = True
        Me.lblPCL_Value.Location = New System.Drawing.Point(161, 19)
        Me.lblPCL_Value.Name = "lblPCL_Value"
        Me.lblPCL_Value.Size = New System.Drawing.Size(61, 13)
        Me.lblPCL_Value.TabIndex = 53
        Me.lblPCL_Value.Text = "Freq./Code"
        '
        'lblPCL
        '
        Me.lblPCL.AutoSize = True
        Me.lblPCL.Location = New System.Drawing.Point(32, 164)
        Me.lblPCL.Name = "lblPCL"
        Me.lblPCL.Size = New System.Drawing.Size(63, 13)
        Me.lblPCL.TabIndex = 155
        Me.lblPCL.Text = "Pilot Control"
        Me.lblPCL.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbOpHours
        '
        Me.gbOpHours.Controls.Add(Me.chkOpHours_24)
        Me.gbOpHours.Controls.Add(Me.tbOpHours_UTCOffset)
        Me.gbOpHours.Controls.Add(Me.lblOpHours_UTCOffset)
        Me.gbOpHours.Controls.Add(Me.tbOpHours_To)
        Me.gbOpHours.Controls.Add(Me.lblOpHours_To)
        Me.gbOpHours.Controls.Add(Me.tbOpHours_From)
        Me.gbOpHours.Controls.Add(Me.lblOpHours_From)
        Me.gbOpHours.Location = New System.Drawing.Point(101, 203)
        Me.gbOpHours.Name = "gbOpHours"
        Me.gbOpHours.Size = New System.Drawing.Size(440, 50)
        Me.gbOpHours.TabIndex = 154
        Me.gbOpHours.TabStop = False
        '
        'chkOpHours_24
        '
        Me.chkOpHours_24.AutoSize = True
        Me.chkOpHours_24.Location = New System.Drawing.Point(8, 18)
        Me.chkOpHours_24.Name = "chkOpHours_24"
        Me.chkOpHours_24.Size = New System.Drawing.Size(58, 17)
        Me.chkOpHours_24.TabIndex = 139
        Me.chkOpHours_24.Text = "24 hrs."
        Me.chkOpHours_24.UseVisualStyleBackColor = True
        '
        'tbOpHours_UTCOffset
        '
        Me.tbOpHours_UTCOffset.Location = New System.Drawing.Point(369, 16)
        Me.tbOpHours_UTCOffset.Name = "tbOpHours_UTCOffset"
        Me.tbOpHours_UTCOffset.Size = New System.Drawing.Size(43, 20)
        Me.tbOpHours_UTCOffset.TabIndex = 137
        '
        'lblOpHours_UTCOffset
        '
        Me.lblOpHours_UTCOffset.AutoSize = True
        Me.lblOpHours_UTCOffset.Location = New System.Drawing.Point(286, 19)
        Me.lblOpHours_UTCOffset.Name = "lblOpHours_UTCOffset"
        Me.lblOpHours_UTCOffset.Size = New System.Drawing.Size(81, 13)
        Me.lblOpHours_UTCOffset.TabIndex = 138
        Me.lblOpHours_UTCOffset.Text = "UTC Offset (hr.)"
        '
        'tbOpHours_To
        '
        Me.tbOpHours_To.Location = New System.Drawing.Point(217, 17)
        Me.tbOpHours_To.Name = "tbOpHours_To"
        Me.tbOpHours_To.Size = New System.Drawing.Size(43, 20)
        Me.tbOpHours_To.TabIndex = 134
        '
        'lblOpHours_To
        '
        Me.lblOpHours_To.AutoSize = True
        Me.lblOpHours_To.Location = New System.Drawing.Point(175, 20)
        Me.lblOpHours_To.Name = "lblOpHours_To"
        Me.lblOpHours_To.Size = New System.Drawing.Size(28, 13)
        Me.lblOpHours_To.TabIndex = 136
        Me.lblOpHours_To.Text = "Until"
        '
        'tbOpHours_From
        '
        Me.tbOpHours_From.Location = New System.Drawing.Point(121, 16)
        Me.tbOpHours_From.Name = "tbOpHours_From"
        Me.tbOpHours_From.Size = New System.Drawing.Size(48, 20)
        Me.tbOpHours_From.TabIndex = 133
        '
        'lblOpHours_From
        '
        Me.lblOpHours_From.AutoSize = True
        Me.lblOpHours_From.Location = New System.Drawing.Point(85, 20)
        Me.lblOpHours_From.Name = "lblOpHours_From"
        Me.lblOpHours_From.Size = New System.Drawing.Size(82, 13)
        Me.lblOpHours_From.TabIndex = 135
        Me.lblOpHours_From.Text = "-- OR --      From"
        '
        'lblOpHours
        '
        Me.lblOpHours.AutoSize = True
        Me.lblOpHours.Location = New System.Drawing.Point(10, 222)
        Me.lblOpHours.Name = "lblOpHours"
        Me.lblOpHours.Size = New System.Drawing.Size(83, 13)
        Me.lblOpHours.TabIndex = 153
        Me.lblOpHours.Text = "Airport Operates"
        Me.lblOpHours.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSimObjects_ID
        '
        Me.lblSimObjects_ID.AutoSize = True
        Me.lblSimObjects_ID.Location = New System.Drawing.Point(496, 68)
        Me.lblSimObjects_ID.Name = "lblSimObjects_ID"
        Me.lblSimObjects_ID.Size = New System.Drawing.Size(54, 13)
        Me.lblSimObjects_ID.TabIndex = 178
        Me.lblSimObjects_ID.Text = "Project ID"
        '
        'tbSimObjects_ID
        '
        Me.tbSimObjects_ID.Location = New System.Drawing.Point(491, 84)
        Me.tbSimObjects_ID.Name = "tbSimObjects_ID"
        Me.tbSimObjects_ID.Size = New System.Drawing.Size(72, 20)
        Me.tbSimObjects_ID.TabIndex = 177
        '
        'tbPath_SceneryFolder
        '
        Me.tbPath_SceneryFolder.Location = New System.Drawing.Point(49, 93)
        Me.tbPath_SceneryFolder.Name = "tbPath_SceneryFolder"
        Me.tbPath_SceneryFolder.Size = New System.Drawing.Size(414, 20)
        Me.tbPath_SceneryFolder.TabIndex = 180
        '
        'lblSceneryFolderName
        '
        Me.lblSceneryFolderName.AutoSize = True
        Me.lblSceneryFolderName.Location = New System.Drawing.Point(122, 68)
        Me.lblSceneryFolderName.Name = "lblSceneryFolderName"
        Me.lblSceneryFolderName.Size = New System.Drawing.Size(271, 13)
        Me.lblSceneryFolderName.TabIndex = 181
        Me.lblSceneryFolderName.Text = "Scenery Folder Path (may be relative to Addon Scenery)"
        '
        'lblDivider_PCL
        '
        Me.lblDivider_PCL.AutoSize = True
        Me.lblDivider_PCL.Location = New System.Drawing.Point(105, 355)
        Me.lblDivider_PCL.Name = "lblDivider_PCL"
        Me.lblDivider_PCL.Size = New System.Drawing.Size(457, 13)
        Me.lblDivider_PCL.TabIndex = 182
        Me.lblDivider_PCL.Text = "___________________________________________________________________________"
        '
        'gbLOD
        '
        Me.gbLOD.Controls.Add(Me.lblLOD_Size_Max)
        Me.gbLOD.Controls.Add(Me.tbLOD_Size_Max)
        Me.gbLOD.Controls.Add(Me.tbLOD_Size_Min)
        Me.gbLOD.Controls.Add(Me.lblLOD_Range)
        Me.gbLOD.Controls.Add(Me.lblLOD_Size_Min)
        Me.gbLOD.Controls.Add(Me.tbLOD_Range)
        Me.gbLOD.Location = New System.Drawing.Point(125, 776)
        Me.gbLOD.Name = "gbLOD"
        Me.gbLOD.Size = New System.Drawing.Size(428, 49)
        Me.gbLOD.TabIndex = 184
        Me.gbLOD.TabStop = False
        '
        'lblLOD_Size_Max
        '
        Me.lblLOD_Size_Max.AutoSize = True
        Me.lblLOD_Size_Max.Location = New System.Drawing.Point(173, 19)
        Me.lblLOD_Size_Max.Name = "lblLOD_Size_Max"
        Me.lblLOD_Size_Max.Size = New System.Drawing.Size(30, 13)
        Me.lblLOD_Size_Max.TabIndex = 61
        Me.lblLOD_Size_Max.Text = "Max."
        '
        'tbLOD_Size_Max
        '
        Me.tbLOD_Size_Max.Location = New System.Drawing.Point(224, 16)
        Me.tbLOD_Size_Max.Name = "tbLOD_Size_Max"
        Me.tbLOD_Size_Max.Size = New System.Drawing.Size(46, 20)
        Me.tbLOD_Size_Max.TabIndex = 15
        '
        'tbLOD_Size_Min
        '
        Me.tbLOD_Size_Min.Location = New System.Drawing.Point(110, 16)
        Me.tbLOD_Size_Min.Name = "tbLOD_Size_Min"
        Me.tbLOD_Size_Min.Size = New System.Drawing.Size(47, 20)
        Me.tbLOD_Size_Min.TabIndex = 14
        '
        'lblLOD_Range
        '
        Me.lblLOD_Range.AutoSize = True
        Me.lblLOD_Range.Location = New System.Drawing.Point(294, 19)
        Me.lblLOD_Range.Name = "lblLOD_Range"
        Me.lblLOD_Range.Size = New System.Drawing.Size(65, 13)
        Me.lblLOD_Range.TabIndex = 54
        Me.lblLOD_Range.Text = "Range (nm.)"
        '
        'lblLOD_Size_Min
        '
        Me.lblLOD_Size_Min.AutoSize = True
        Me.lblLOD_Size_Min.Location = New System.Drawing.Point(6, 19)
        Me.lblLOD_Size_Min.Name = "lblLOD_Size_Min"
        Me.lblLOD_Size_Min.Size = New System.Drawing.Size(102, 13)
        Me.lblLOD_Size_Min.TabIndex = 57
        Me.lblLOD_Size_Min.Text = "Light Size (m.) - Min."
        '
        'tbLOD_Range
        '
        Me.tbLOD_Range.Location = New System.Drawing.Point(367, 16)
        Me.tbLOD_Range.Name = "tbLOD_Range"
        Me.tbLOD_Range.Size = New System.Drawing.Size(36, 20)
        Me.tbLOD_Range.TabIndex = 16
        '
        'lblLOD
        '
        Me.lblLOD.AutoSize = True
        Me.lblLOD.Location = New System.Drawing.Point(27, 795)
        Me.lblLOD.Name = "lblLOD"
        Me.lblLOD.Size = New System.Drawing.Size(70, 13)
        Me.lblLOD.TabIndex = 183
        Me.lblLOD.Text = "LOD-Variable"
        '
        'lblDivider_LibraryFolder
        '
        Me.lblDivider_LibraryFolder.AutoSize = True
        Me.lblDivider_LibraryFolder.Location = New System.Drawing.Point(121, 120)
        Me.lblDivider_LibraryFolder.Name = "lblDivider_LibraryFolder"
        Me.lblDivider_LibraryFolder.Size = New System.Drawing.Size(457, 13)
        Me.lblDivider_LibraryFolder.TabIndex = 185
        Me.lblDivider_LibraryFolder.Text = "___________________________________________________________________________"
        '
        'gbYBias
        '
        Me.gbYBias.Controls.Add(Me.tbYBias_Wigwag)
        Me.gbYBias.Controls.Add(Me.lblYBias_Wigwag)
        Me.gbYBias.Controls.Add(Me.tbYBias_PAPI_VASI)
        Me.gbYBias.Controls.Add(Me.lblYBias_PAPI_VASI)
        Me.gbYBias.Controls.Add(Me.tbYBias_Approach)
        Me.gbYBias.Controls.Add(Me.lblYBias_Approach)
        Me.gbYBias.Location = New System.Drawing.Point(103, 259)
        Me.gbYBias.Name = "gbYBias"
        Me.gbYBias.Size = New System.Drawing.Size(368, 50)
        Me.gbYBias.TabIndex = 188
        Me.gbYBias.TabStop = False
        '
        'tbYBias_Wigwag
        '
        Me.tbYBias_Wigwag.Location = New System.Drawing.Point(309, 16)
        Me.tbYBias_Wigwag.Name = "tbYBias_Wigwag"
        Me.tbYBias_Wigwag.Size = New System.Drawing.Size(25, 20)
        Me.tbYBias_Wigwag.TabIndex = 137
        '
        'lblYBias_Wigwag
        '
        Me.lblYBias_Wigwag.AutoSize = True
        Me.lblYBias_Wigwag.Location = New System.Drawing.Point(264, 20)
        Me.lblYBias_Wigwag.Name = "lblYBias_Wigwag"
        Me.lblYBias_Wigwag.Size = New System.Drawing.Size(46, 13)
        Me.lblYBias_Wigwag.TabIndex = 138
        Me.lblYBias_Wigwag.Text = "Wigwag"
        '
        'tbYBias_PAPI_VASI
        '
        Me.tbYBias_PAPI_VASI.Location = New System.Drawing.Point(201, 16)
        Me.tbYBias_PAPI_VASI.Name = "tbYBias_PAPI_VASI"
        Me.tbYBias_PAPI_VASI.Size = New System.Drawing.Size(25, 20)
        Me.tbYBias_PAPI_VASI.TabIndex = 134
        '
        'lblYBias_PAPI_VASI
        '
        Me.lblYBias_PAPI_VASI.AutoSize = True
        Me.lblYBias_PAPI_VASI.Location = New System.Drawing.Point(135, 20)
        Me.lblYBias_PAPI_VASI.Name = "lblYBias_PAPI_VASI"
        Me.lblYBias_PAPI_VASI.Size = New System.Drawing.Size(60, 13)
        Me.lblYBias_PAPI_VASI.TabIndex = 136
        Me.lblYBias_PAPI_VASI.Text = "PAPI/VASI"
        '
        'tbYBias_Approach
        '
        Me.tbYBias_Approach.Location = New System.Drawing.Point(71, 16)
        Me.tbYBias_Approach.Name = "tbYBias_Approach"
        Me.tbYBias_Approach.Size = New System.Drawing.Size(25, 20)
        Me.tbYBias_Approach.TabIndex = 133
        '
        'lblYBias_Approach
        '
        Me.lblYBias_Approach.AutoSize = True
        Me.lblYBias_Approach.Location = New System.Drawing.Point(12, 19)
        Me.lblYBias_Approach.Name = "lblYBias_Approach"
        Me.lblYBias_Approach.Size = New System.Drawing.Size(53, 13)
        Me.lblYBias_Approach.TabIndex = 135
        Me.lblYBias_Approach.Text = "Approach"
        '
        'lblYBias
        '
        Me.lblYBias.AutoSize = True
        Me.lblYBias.Location = New System.Drawing.Point(12, 278)
        Me.lblYBias.Name = "lblYBias"
        Me.lblYBias.Size = New System.Drawing.Size(114, 13)
        Me.lblYBias.TabIndex = 187
        Me.lblYBias.Text = "SimObject Y-Bias (cm.)"
        Me.lblYBias.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkAttToScenery
        '
        Me.chkAttToScenery.AutoSize = True
        Me.chkAttToScenery.Location = New System.Drawing.Point(504, 434)
        Me.chkAttToScenery.Name = "chkAttToScenery"
        Me.chkAttToScenery.Size = New System.Drawing.Size(96, 17)
        Me.chkAttToScenery.TabIndex = 189
        Me.chkAttToScenery.Text = "Att. to Scenery"
        Me.chkAttToScenery.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAttToScenery.UseVisualStyleBackColor = True
        '
        'MainPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(662, 919)
        Me.Controls.Add(Me.chkAttToScenery)
        Me.Controls.Add(Me.gbYBias)
        Me.Controls.Add(Me.lblYBias)
        Me.Controls.Add(Me.lblDivider_LibraryFolder)
        Me.Controls.Add(Me.gbLOD)
        Me.Controls.Add(Me.lblLOD)
        Me.Controls.Add(Me.lblDivider_PCL)
        Me.Controls.Add(Me.lblSceneryFolderName)
        Me.Controls.Add(Me.tbPath_SceneryFolder)
        Me.Controls.Add(Me.lblSimObjects_ID)
        Me.Controls.Add(Me.tbSimObjects_ID)
        Me.Controls.Add(Me.gbPCL)
        Me.Controls.Add(Me.lblPCL)
        Me.Controls.Add(Me.gbOpHours)
        Me.Controls.Add(Me.lblOpHours)
        Me.Controls.Add(Me.gbLight)
        Me.Controls.Add(Me.cbPath_Library)
        Me.Controls.Add(Me.lblBeacon)
        Me.Controls.Add(Me.gbBeacon)
        Me.Controls.Add(Me.lblStrobe)
        Me.Controls.Add(Me.btnSelect_BaseModel)
        Me.Controls.Add(Me.lblElement)
        Me.Controls.Add(Me.btnNewGuid)
        Me.Controls.Add(Me.btnElement_Edit)
        Me.Controls.Add(Me.chkLightOnly)
        Me.Controls.Add(Me.lblGuidFormat)
        Me.Controls.Add(Me.lblGuid)
        Me.Controls.Add(Me.gbGuid)
        Me.Controls.Add(Me.tbGuid)
        Me.Controls.Add(Me.cbElement)
        Me.Controls.Add(Me.btnElement_New)
        Me.Controls.Add(Me.lblBaseModel)
        Me.Controls.Add(Me.tbBaseModel)
        Me.Controls.Add(Me.gbStrobe)
        Me.Controls.Add(Me.btnMakeArray)
        Me.Controls.Add(Me.btnMakeLibrary)
        Me.Controls.Add(Me.lblFolder_Library)
        Me.Controls.Add(Me.btnSelect_Library)
        Me.Controls.Add(Me.lblOrientation)
        Me.Controls.Add(Me.gbOrientation)
        Me.Controls.Add(Me.cbType_Light)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.lblColor)
        Me.Controls.Add(Me.gbVisLimits)
        Me.Controls.Add(Me.lblVisLimits)
        Me.Controls.Add(Me.gbColor)
        Me.Controls.Add(Me.chkKillShadow)
        Me.Controls.Add(Me.lblType_Light)
        Me.Name = "MainPanel"
        Me.Text = "Form1"
        Me.gbGuid.ResumeLayout(False)
        Me.gbGuid.PerformLayout()
        Me.gbColor.ResumeLayout(False)
        Me.gbColor.PerformLayout()
        Me.gbVisLimits.ResumeLayout(False)
        Me.gbVisLimits.PerformLayout()
        Me.gbOrientation.ResumeLayout(False)
        Me.gbOrientation.PerformLayout()
        Me.gbStrobe.ResumeLayout(False)
        Me.gbStrobe.PerformLayout()
        Me.gbBeacon.ResumeLayout(False)
        Me.gbBeacon.PerformLayout()
        Me.gbLight.ResumeLayout(False)
        Me.gbLight.PerformLayout()
        Me.gbPCL.ResumeLayout(False)
        Me.gbPCL.PerformLayout()
        Me.gbOpHours.ResumeLayout(False)
        Me.gbOpHours.PerformLayout()
        Me.gbLOD.ResumeLayout(False)
        Me.gbLOD.PerformLayout()
        Me.gbYBias.ResumeLayout(False)
        Me.gbYBias.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
