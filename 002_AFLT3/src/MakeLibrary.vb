' Lets the user choose which light models, each described by a file in sPath_Lights_INI, to
' compile into object libraries for the simulator version picked with the save radio buttons. For
' version codes above 4 it also writes SimObject placement XML, a Sim.cfg and per-model folders,
' and copies them into an Add-ons folder under the user's personal folder. Open keeps one shared
' form instance. Load registers the radio buttons, fills two parallel checked list boxes through
' FillLBs, and starts a shared timer that keeps their scroll positions in step and re-runs
' EnableControls. btnGo runs SaveLibrary, which builds a Model from every INI file, calls
' GetModels for each checked row, and calls ExtractLightInfo to match placements against the
' collected GUIDs. The Shared fields keep the chosen version, XML path, source choice and list
' choice between openings of the dialog.
Imports System.IO
Imports System.Xml
Public Class MakeLibrary
    ''' <summary>
    ''' The single open instance, or Nothing when no dialog is open. Open tests it and Form_Closing
    ''' resets it, so only one copy of the form can exist at a time.
    ''' </summary>
    Private Shared frmMakeLibrary As MakeLibrary = Nothing
    ''' <summary>
    ''' Version code returned by FSControls_IsChecked, or -1 when none is selected. The code
    ''' branches on it as 0, 1 to 3, 4, and above 4: EnableControls uses &lt; 4 and &gt;= 4, while
    ''' SaveLibrary uses &gt; 4 for the SimObject output.
    ''' </summary>
    Friend Shared fFSVer As Integer = -1
    ''' <summary>
    ''' SaveLibrary sets this to "*" when the user agrees to go on without an airport file.
    ''' ExtractLightInfo then skips reading, and Load shows "*" as an empty text box.
    ''' </summary>
    Friend Shared sPath_Airport_XML As String = "" 'Path to the *.xml containing light placements
    ''' <summary>
    ''' Load reads this to decide which Check All button to press. Form_Closing writes 0 when the
    ''' FS9 list ended with more checks than the FSX list, and 1 otherwise.
    ''' </summary>
    Friend Shared fSelectModelList As Integer = -1      '-1 = not selected, 0 = FS9, 1 = FSX, 4=P3D

    ''' <summary>
    ''' Written by the source radio button Click handler and copied back to the radio buttons in
    ''' Load, so the choice survives closing the dialog.
    ''' </summary>
    Private Shared bSourceBasicChecked As Boolean = True     'True = Use BGL_LIGHTS, FALSE = Use effects in *.MDL file
    ''' <summary>
    ''' Shared tick source for SynchronizeLBs. Load attaches the handler and starts it, and
    ''' Form_Closing detaches, stops and disposes it.
    ''' </summary>
    Private Shared tmrSynchronize As Timer = New Timer

    ''' <summary>
    ''' Set in rbSave_CheckedChanged. It is the scenery save path of the chosen version when that
    ''' folder exists, and sPath_LibraryFolder otherwise. Compiled BGL files are copied here, and
    ''' texture folders are derived from it.
    ''' </summary>
    Private sPath_Library_Save As String    'Path to save generated library
    ''' <summary>
    ''' Widest model name in pixels measured by FillLBs, never below 100. ConfigureDialog uses it as
    ''' the floor for list width and for the client width.
    ''' </summary>
    Private lbMinWidth As Integer           'Calculated minimum width for each Listbox

    ''' <summary>
    ''' Set True before each fill and by Uncheck. FillLBs sets it False once it adds a real name to
    ''' the FS9 list.
    ''' </summary>
    Private bNoItems_FS9 As Boolean
    ''' <summary>
    ''' Same rule as the FS9 flag, applied to the FSX list.
    ''' </summary>
    Private bNoItems_FSX As Boolean
    ''' <summary>
    ''' Top index last copied between the lists. SynchronizeLBs compares each list against it to
    ''' tell which list the user scrolled.
    ''' </summary>
    Private iTopIndex As Integer
    ''' <summary>
    ''' Reset to 0 by SaveLibrary. SaveSimObject writes it as N in "[fltsim.N]" and then increments
    ''' it, so the section numbers run 0, 1, 2 in call order.
    ''' </summary>
    Private nFltsim As Integer      'Number of models included in simobjects.cfg.  Incremented as models are added to list.
    ''' <summary>
    ''' Save-version radio buttons registered in Load. The FSControls_* helpers read this list to
    ''' select, enable, lay out and query them.
    ''' </summary>
    Private listRBs As New List(Of FSVersion.FSControl)
    Private listLightData As New List(Of LightData)
    ''' <summary>
    ''' Rebuilt at the start of each SaveLibrary run, one entry per INI file that INI2Model
    ''' converts. GetModels finds a row's model here by ElementName, and ExtractLightInfo finds
    ''' models by Guid_Call.
    ''' </summary>
    Private listModels As New List(Of Model)
    ''' <summary>
    ''' Lines for the staged Sim.cfg. The first entry is always the [General] section, and
    ''' SaveSimObject appends one fltsim section for each light model it packages.
    ''' </summary>
    Private listSimCfg As New List(Of String)
    ''' <summary>
    ''' True when any sPathFS entry from index 4 to FSVER_TOP is set. ConfigureDialog uses it to
    ''' show the airport XML row and reserve room for it.
    ''' </summary>
    Private bP3d As Boolean = False
    ''' <summary>
    ''' Creates and shows the form on first call. Later calls only bring the existing instance to
    ''' the front.
    ''' </summary>
    Friend Shared Sub Open()
        If frmMakeLibrary Is Nothing Then
            frmMakeLibrary = New MakeLibrary()
            frmMakeLibrary.Show()
        Else
            frmMakeLibrary.BringToFront()
        End If
    End Sub
    ''' <summary>
    ''' Closes the open instance if there is one. Form_Closing then clears the shared reference.
    ''' </summary>
    Friend Shared Sub CloseDialog()
        If Not frmMakeLibrary Is Nothing Then
            frmMakeLibrary.Close()
        End If
    End Sub

    ''' <summary>
    ''' The order matters here. The radio buttons must be registered before FSControls_Select can
    ''' restore fFSVer. FillLBs must fill both lists before Check All can set checks. The timer
    ''' starts last, once both lists exist.
    ''' </summary>
    Private Sub MakeLibrary_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Get the save format radio buttons registered
        FSControls_Register_RB(listRBs, Me.gbSave, New Integer() {4}, AddressOf rbSave_CheckedChanged, Me)

        Text = "Airfield Lights Toolkit - Make Object Library"

        'Initial enablement
        FSControls_Enable(listRBs, True)

        ' Restores the version chosen in an earlier opening. On the first opening fFSVer is still
        ' -1.
        FSControls_Select(listRBs, fFSVer, True)

        ' "*" only marks that the user chose to continue without an airport file, so it is shown
        ' as empty.
        If sPath_Airport_XML <> "*" Then
            tbPath_XML.Text = sPath_Airport_XML
        Else
            tbPath_XML.Text = ""
        End If

        ' Reset so FillLBs can clear them when it finds a base model for a list.
        bNoItems_FS9 = True
        bNoItems_FSX = True
        FillLBs()

        ' Presses the FS9 Check All when the stored choice is 0, and the FSX one otherwise. The
        ' choice is then written back as 0 or 4.
        If fSelectModelList = 0 Then
            btnCheckAll_Click(Me.btnCheckAll_FS9, Nothing)
            fSelectModelList = 0
        Else
            btnCheckAll_Click(Me.btnCheckAll_FSX, Nothing)
            fSelectModelList = 4
        End If

        tbBaseFileName.Text = sBaseFileName_Libraries

        'Initial enablement
        FSControls_Enable(listRBs, True)

        FSControls_Select(listRBs, fFSVer, True)

        ' Copies the remembered source choice back to the radio buttons.
        If bSourceBasicChecked Then
            Me.rbSource_Basic.Checked = True
        Else
            Me.rbSource_Alt.Checked = True
        End If
        bP3d = False

        ' Scans the version paths from 4 up to FSVER_TOP. The first path that is set turns on the
        ' airport XML controls.
        For sim As Integer = 4 To FSVER_TOP
            If sPathFS(sim) <> "" Then
                bP3d = True
                Exit For
            End If
        Next
        ' Every 100 ms SynchronizeLBs aligns the two lists' scroll positions and calls
        ' EnableControls. Enablement therefore also follows state changes that raise no event of
        ' their own.
        AddHandler tmrSynchronize.Tick, AddressOf SynchronizeLBs
        tmrSynchronize.Interval = 100
        tmrSynchronize.Start()
        iTopIndex = 0
        ' Enablement is set before layout, and ConfigureDialog reads bP3d, which is already
        ' computed at this point.
        EnableControls()
        ConfigureDialog()
    End Sub

    ''' <summary>
    ''' Records which list held more checks for the next Load. It then detaches and stops the timer
    ''' and clears the shared instance, so the next Open builds a new form.
    ''' </summary>
    Private Sub Form_Closing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        If Me.lbModels_FS9.CheckedIndices.Count > Me.lbModels_FSX.CheckedIndices.Count Then
            fSelectModelList = 0
        Else
            fSelectModelList = 1
        End If
        RemoveHandler tmrSynchronize.Tick, AddressOf SynchronizeLBs
        tmrSynchronize.Stop()
        tmrSynchronize.Dispose()
        frmMakeLibrary.Dispose()
        frmMakeLibrary = Nothing
    End Sub

    Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ConfigureDialog()
    End Sub
    ''' <summary>
    ''' Lays out the form in two passes. It places the save group, the optional XML row and the two
    ''' lists from the top down. It then places btnGo, the source group, the base-name row, Uncheck
    ''' and the Check All buttons from the bottom up. Finally it stretches the lists to meet the
    ''' Check All buttons. All spacing is a multiple of FontHeight, so the layout scales with the
    ''' font.
    ''' </summary>
    Private Sub ConfigureDialog()
        ' Example: with FontHeight 13 the border is 26 pixels.
        Dim nBorder As Integer = Me.FontHeight + Me.FontHeight  'Margin around the ListBoxes
        Dim nWidth As Integer
        Dim yPos As Integer = Me.FontHeight * 2     'Starting YPosition

        ' The XML path row exists only when some sPathFS entry from index 4 upward is set.
        lblPath_XML.Visible = bP3d
        tbPath_XML.Visible = bP3d
        btnSelect_XML.Visible = bP3d

        ' FSControls_Configure_RBs sizes the save group, and its resulting width is used right
        ' below to centre it.
        FSControls_Configure_RBs(Nothing, "^", Me.gbSave, listRBs, 1, 0, 0, -1, 0, Me)
        Me.gbSave.Location = New Drawing.Point((Me.ClientSize.Width - Me.gbSave.Width) \ 2, yPos)
        Me.lblSave.Location = New Drawing.Point((Me.ClientSize.Width - Me.lblSave.Width) \ 2, yPos - Me.FontHeight)
        ' Leaves 5.5 font heights for the save group before the next row.
        yPos += FontHeight * 5 + FontHeight \ 2

        If bP3d Then
            Me.tbPath_XML.Location = New Drawing.Point(nBorder, yPos)
            Me.btnSelect_XML.Location = New Drawing.Point(Me.ClientSize.Width - nBorder - Me.btnSelect_XML.Width, Me.tbPath_XML.Location.Y - (Me.btnSelect_XML.Height - Me.tbPath_XML.Height) \ 2)
            Me.tbPath_XML.Width = Me.btnSelect_XML.Location.X - Me.FontHeight - Me.tbPath_XML.Location.X
            Me.lblPath_XML.Location = New Drawing.Point(Me.tbPath_XML.Location.X + (Me.tbPath_XML.Width - Me.lblPath_XML.Width) \ 2, Me.tbPath_XML.Location.Y - Me.FontHeight - Me.FontHeight \ 2)
            yPos += Me.FontHeight * 5
        End If

        ' Each list gets a third of the width left after four borders. Example: client width 800
        ' with border 26 gives (800 - 104) \ 3 = 232.
        Me.lbModels_FS9.Width = (Me.ClientSize.Width - nBorder * 4) \ 3
        ' When the third is narrower than lbMinWidth + 25, the width falls back to lbMinWidth
        ' itself. For example, with lbMinWidth 250, the width of 232 becomes 250.
        If Me.lbModels_FS9.Width < lbMinWidth + 25 Then
            Me.lbModels_FS9.Width = lbMinWidth
        End If
        Me.lbModels_FSX.Width = Me.lbModels_FS9.Width

        ' Minimum client width is three borders plus two lists of lbMinWidth + 25. Example:
        ' lbMinWidth 100 and border 26 give 78 + 250 = 328, and the form is widened when it is
        ' narrower.
        nWidth = lbMinWidth + 25
        nWidth = nBorder + nBorder + nBorder + nWidth + nWidth
        If Me.ClientSize.Width < nWidth Then
            Me.ClientSize = New Size(nWidth, Me.ClientSize.Height)
        End If
        ' Centres the two lists and the border between them as one block. The FSX list is placed
        ' to the right of the FS9 list.
        Me.lbModels_FS9.Location = New Drawing.Point((Me.ClientSize.Width - Me.lbModels_FS9.Width - nBorder - Me.lbModels_FSX.Width) \ 2, yPos)
        Me.lbModels_FSX.Location = New Drawing.Point(Me.lbModels_FS9.Location.X + Me.lbModels_FS9.Width + nBorder, yPos)
        ' Column labels sit 1.5 font heights above the lists.
        yPos -= (Me.FontHeight + Me.FontHeight \ 2)
        Me.lblFS9.Location = New Drawing.Point(Me.lbModels_FS9.Location.X + (Me.lbModels_FS9.Width - Me.lblFS9.Width) \ 2, yPos)
        Me.lblFSX.Location = New Drawing.Point(Me.lbModels_FSX.Location.X + (Me.lbModels_FSX.Width - Me.lblFSX.Width) \ 2, yPos)
        ' From here yPos runs upward from btnGo, one font height above the bottom edge.
        Me.btnGo.Location = New Drawing.Point((Me.ClientSize.Width - Me.btnGo.Width) \ 2, Me.ClientSize.Height - Me.FontHeight - Me.btnGo.Height)
        ' VB evaluates * before \, so the gap is (FontHeight * 3) \ 2.
        yPos = Me.btnGo.Location.Y - Me.gbSource.Height - Me.FontHeight * 3 \ 2

        'Center the radio buttons in the group box
        ConfigureGroupBox(New RadioButton() {rbSource_Basic, rbSource_Alt}, 1, False, Me.gbSource)
        Me.gbSource.Location = New Drawing.Point((Me.ClientSize.Width - Me.gbSource.Width) \ 2, yPos)
        yPos = yPos - Me.FontHeight * 5 \ 2
        ' The label and text box are centred as a pair, with a quarter-border gap between them.
        ' The text box is raised 2 pixels to line up with the label text.
        Me.lblBaseFileName.Location = New Drawing.Point((Me.ClientSize.Width - (Me.lblBaseFileName.Width + Me.tbBaseFileName.Width + nBorder \ 4)) \ 2, yPos)
        Me.tbBaseFileName.Location = New Drawing.Point(Me.lblBaseFileName.Location.X + Me.lblBaseFileName.Width + nBorder \ 4, yPos - 2)
        yPos -= CInt(Me.FontHeight * 3.5)
        Me.btnUncheck.Location = New Drawing.Point((Me.ClientSize.Width - Me.btnUncheck.Width) \ 2, yPos)
        yPos -= Me.FontHeight * 2
        Me.btnCheckAll_FS9.Location = New Drawing.Point(Me.lbModels_FS9.Location.X + (Me.lbModels_FS9.Width - Me.btnCheckAll_FS9.Width) \ 2, yPos)
        Me.btnCheckAll_FSX.Location = New Drawing.Point(Me.lbModels_FSX.Location.X + (Me.lbModels_FSX.Width - Me.btnCheckAll_FSX.Width) \ 2, yPos)
        ' The lists stretch from their top down to half a font height above the Check All buttons.
        ' Their height is therefore whatever the fixed rows leave free.
        Me.lbModels_FS9.Height = yPos - Me.FontHeight \ 2 - Me.lbModels_FS9.Location.Y
        Me.lbModels_FSX.Height = Me.lbModels_FS9.Height
    End Sub

    ''' <summary>
    ''' Rebuilds both lists from the *.ini files at the top level of sPath_Lights_INI. Each file
    ''' adds one row to both lists, or to neither. A list shows the model name when that version's
    ''' base model file exists, and an empty placeholder otherwise. Row i therefore names the same
    ''' model in both lists. The check handlers, Check All and SaveLibrary all rely on this pairing.
    ''' </summary>
    Private Sub FillLBs()
        Dim listModels_INI As New List(Of String)
        Dim sModel As String
        Dim sBaseMdl As String
        Dim bAttToScenery As Boolean

        ' Reset so a narrower set of names can shrink the minimum width again.
        lbMinWidth = 100

        ' Suspends repainting while many items are added. It is matched by EndUpdate at the end.
        Me.lbModels_FS9.BeginUpdate()
        Me.lbModels_FSX.BeginUpdate()

        Me.lbModels_FS9.Items.Clear()
        Me.lbModels_FSX.Items.Clear()
        ' sModel, the file name without extension, is what both lists show and what GetModels
        ' later matches against Model.ElementName.
        For Each sPath As String In My.Computer.FileSystem.GetFiles(sPath_Lights_INI, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
            sModel = Path.GetFileNameWithoutExtension(sPath)
            listModels_INI.Clear()
            ' Files are only parsed when ReadTextFile_List returns a count above 0.
            If ReadTextFile_List(sPath, listModels_INI) > 0 Then
                sBaseMdl = ""
                bAttToScenery = False
                For Each sData As String In listModels_INI
                    ' Keys are matched by prefix, ignoring case. After the key is cut and the rest
                    ' trimmed, Substring(1) drops one separator character. For example, "Base
                    ' Model Name = Runway" gives "= Runway" and then "Runway".
                    If sData.StartsWith("Base Model Name", StringComparison.OrdinalIgnoreCase) Then
                        sData = sData.Substring("Base Model Name".Length).Trim
                        sBaseMdl = sData.Substring(1).Trim
                    ElseIf sData.StartsWith("Attach to Scenery", StringComparison.OrdinalIgnoreCase) Then
                        sData = sData.Substring("Attach to Scenery".Length).Trim
                        bAttToScenery = sData.Substring(1).Trim.Equals("True", StringComparison.OrdinalIgnoreCase)
                    ElseIf sData.StartsWith("All in One", StringComparison.OrdinalIgnoreCase) Then
                        sData = sData.Substring("All in One".Length).Trim
                        bAttToScenery = sData.Substring(1).Trim.Equals("True", StringComparison.OrdinalIgnoreCase)
                    End If
                Next
                ' Files whose name starts with "_", and files with no base model name, add no row
                ' to either list.
                If Not sModel.StartsWith("_") Then
                    If Not sBaseMdl = "" Then
                        Using g As Graphics = Me.CreateGraphics
                            ' Width is measured in pixels with the form's font, and only the
                            ' largest value is kept.
                            lbMinWidth = Math.Max(lbMinWidth, CInt(g.MeasureString(sModel, Me.Font).Width))
                        End Using

                        ' The FS9 column shows the name only when <base>.mdl exists in
                        ' sPath_BaseModels_FS9.
                        If FileExists(sPath_BaseModels_FS9 & "\" & sBaseMdl & ".mdl", False) Then
                            Me.lbModels_FS9.Items.Add(sModel)
                            Me.bNoItems_FS9 = False
                        Else
                            Me.lbModels_FS9.Items.Add("")
                        End If
                        ' When the checked version code is above 4 and the base model exists in
                        ' sPath_BaseModels_P3D, the FSX column shows the name whatever the attach
                        ' flag says.
                        If FSControls_IsChecked(listRBs) > 4 AndAlso FileExists(sPath_BaseModels_P3D & "\" & sBaseMdl & ".mdl", False) Then
                            Me.lbModels_FSX.Items.Add(sModel)
                            Me.bNoItems_FSX = False
                        Else
                            ' Otherwise the FSX column needs the base model in
                            ' sPath_BaseModels_FSX and a model that is not attached to scenery.
                            If FileExists(sPath_BaseModels_FSX & "\" & sBaseMdl & ".mdl", False) And Not bAttToScenery Then
                                Me.lbModels_FSX.Items.Add(sModel)
                                Me.bNoItems_FSX = False
                            Else
                                Me.lbModels_FSX.Items.Add("")
                            End If
                        End If

                        ' When both new entries are placeholders, the pair is removed together, so
                        ' no blank row remains and the two lists keep equal length.
                        If Me.lbModels_FS9.Items.Count > 0 AndAlso Me.lbModels_FS9.Items(Me.lbModels_FS9.Items.Count - 1).ToString = "" _
                       AndAlso Me.lbModels_FSX.Items.Count > 0 AndAlso Me.lbModels_FSX.Items(Me.lbModels_FSX.Items.Count - 1).ToString = "" Then
                            Me.lbModels_FS9.Items.RemoveAt(Me.lbModels_FS9.Items.Count - 1)
                            Me.lbModels_FSX.Items.RemoveAt(Me.lbModels_FSX.Items.Count - 1)
                        End If
                    End If
                End If
            End If
        Next

        Me.lbModels_FS9.EndUpdate()
        Me.lbModels_FSX.EndUpdate()
    End Sub
    ''' <summary>
    ''' Runs on nearly every event and on every 100 ms timer tick. The XML path controls follow
    ''' version codes 4 and above. The FS9 list follows codes below 4, and the FSX list follows
    ''' codes 1 and above, so codes 1 to 3 enable both lists.
    ''' </summary>
    Private Sub EnableControls()
        'Possibly enable 'Select save path.  FS9/FSX Listboxes
        lblPath_XML.Enabled = fFSVer >= 4
        tbPath_XML.Enabled = fFSVer >= 4
        btnSelect_XML.Enabled = fFSVer >= 4
        lblFS9.Enabled = fFSVer < 4
        Me.lbModels_FS9.Enabled = fFSVer < 4
        Me.btnCheckAll_FS9.Enabled = fFSVer < 4
        ' Checks in a disabled list are cleared so that they are not compiled. The target decides,
        ' not Enabled, which reads False while a modal box is open over the dialog.
        If Not fFSVer < 4 Then
            ' Clears every FS9 check when the version is 4 or above.
            For iModel As Integer = 0 To lbModels_FS9.Items.Count - 1
                lbModels_FS9.SetItemChecked(iModel, False)
            Next
        End If
        lblFSX.Enabled = fFSVer >= 1
        lbModels_FSX.Enabled = fFSVer >= 1
        btnCheckAll_FSX.Enabled = fFSVer >= 1
        ' The FSX list is cleared for version -1 or 0.
        If Not fFSVer >= 1 Then
            For iModel As Integer = 0 To lbModels_FSX.Items.Count - 1
                lbModels_FSX.SetItemChecked(iModel, False)
            Next
        End If

        ' btnGo needs a chosen version with a non-empty scenery save path. AndAlso skips the array
        ' lookup when fFSVer is -1. It also needs at least one check in an enabled list, or at
        ' least one *.xml file in sPath_Arrays. VB evaluates And before Or, so each list's Enabled
        ' test pairs with its own count.
        Me.btnGo.Enabled = (fFSVer <> -1 AndAlso sPath_Scenery_Save(fFSVer) <> "") AndAlso _
                           (lbModels_FS9.Enabled And lbModels_FS9.CheckedItems.Count > 0 Or _
                           lbModels_FSX.Enabled And lbModels_FSX.CheckedItems.Count > 0 Or _
                           My.Computer.FileSystem.GetFiles(sPath_Arrays, FileIO.SearchOption.SearchTopLevelOnly, "*.xml").Count > 0)
    End Sub
    ''' <summary>
    ''' Unchecking one button and checking another both raise this event, so only the newly checked
    ''' button does the work. It resolves the save folder, refills the lists, relabels the source
    ''' choices, lays out the form again and presses the matching Check All.
    ''' </summary>
    Private Sub rbSave_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        'Save version radio buttons
        Dim rb As RadioButton = CType(sender, RadioButton)
        Dim sErrs As String
        If rb.Checked Then
            ' Falls back to the library folder when no usable scenery folder exists for the
            ' version.
            sPath_Library_Save = sPath_LibraryFolder
            fFSVer = FSControls_IsChecked(listRBs)
            ' There are three outcomes: the folder exists and is used; no path is set; or a path
            ' is set but the folder is missing. The last two only show a message and keep the
            ' fallback folder.
            If FolderExists(sPath_Scenery_Save(fFSVer)) Then

                sPath_Library_Save = sPath_Scenery_Save(fFSVer)
                sErrs = ""
            ElseIf sPath_Scenery_Save(fFSVer) = "" Then
                sErrs = "Scenery save path not specified"
            Else
                sErrs = """" & sPath_SceneryFolder & " does not exist in " & FSControls_MakeFSVerString(fFSVer) & "\Addon Scenery. "
            End If
            If Not sErrs = "" Then
                MsgBox(sErrs)
            End If

            ' The FSX column depends on the checked version code, so the lists must be rebuilt
            ' after a change.
            FillLBs()

            ' Below 4, Basic means BGL_LIGHTs and Alt means custom effects. From 4 up, Basic means
            ' custom effects and Alt means LOD-variable size. SaveLibrary turns the Alt choice
            ' into bOverride_Effects or bOverride_LOD.
            If fFSVer < 4 Then
                rbSource_Basic.Text = "BGL_LIGHTs"
                rbSource_Alt.Text = "Custom Effects"
            Else
                rbSource_Basic.Text = "Custom Effects"
                rbSource_Alt.Text = "LOD-Variable Size"
            End If

            ' The relabelled buttons can change group box sizes, so the layout is redone.
            ConfigureDialog()

            ' IIf returns an Object, but btnCheckAll_Click compares its sender with Is, so passing
            ' the button object works. Version 0 presses the FS9 button and every other version
            ' presses the FSX button.
            Dim cbo = IIf(fFSVer = 0, Me.btnCheckAll_FS9, Me.btnCheckAll_FSX)
            Me.btnCheckAll_Click(cbo, Nothing)
            EnableControls()
        End If
    End Sub
    ''' <summary>
    ''' Handles the browse button, focus loss and typing. Assigning tbPath_XML.Text in the browse
    ''' branch raises TextChanged, which runs the Else branch and copies the same text back.
    ''' </summary>
    Private Sub GetPath_XML(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect_XML.Click, tbPath_XML.LostFocus, tbPath_XML.TextChanged
        If sender Is btnSelect_XML Then
            Dim sPath As String
            ' The picker opens in the folder of the current file, or with an empty start path when
            ' no file is set.
            If sPath_Airport_XML <> "" Then
                sPath = Path.GetDirectoryName(sPath_Airport_XML)
            Else
                sPath = ""
            End If
            sPath_Airport_XML = GetFileToOpen(sPath, False, "", ".xml", "Please navigate to the XML file")
            Me.tbPath_XML.Text = sPath_Airport_XML
        Else
            ' Typing updates the shared path directly. Any text, including "*", is kept as
            ' entered.
            sPath_Airport_XML = tbPath_XML.Text
        End If
        EnableControls()
    End Sub
    ''' <summary>
    ''' Called by the timer. A list whose TopIndex differs from the last copied value is the one the
    ''' user scrolled, and its position is copied to the other list. The FS9 list wins when both
    ''' differ. EnableControls is called on every tick.
    ''' </summary>
    Private Sub SynchronizeLBs(ByVal sender As Object, ByVal e As System.EventArgs)
        'Keep the Listboxes' indices in sync
        If Me.lbModels_FS9.Enabled AndAlso Me.lbModels_FS9.TopIndex <> Me.iTopIndex Then
            ' The new position is stored first, so the next tick sees both lists as in step.
            iTopIndex = Me.lbModels_FS9.TopIndex
            Me.lbModels_FSX.TopIndex = Me.lbModels_FS9.TopIndex
        ElseIf Me.lbModels_FSX.Enabled AndAlso Me.lbModels_FSX.TopIndex <> Me.iTopIndex Then
            iTopIndex = Me.lbModels_FSX.TopIndex
            Me.lbModels_FS9.TopIndex = Me.lbModels_FSX.TopIndex
        End If
        ' This per-tick call also catches check changes, because ItemCheck fires before the
        ' checked state updates.
        Me.EnableControls()
    End Sub
    ''' <summary>
    ''' Keeps a model checked in at most one list: checking row i here unchecks row i in the FSX
    ''' list.
    ''' </summary>
    Private Sub lbModels_FS9_Item_Checked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lbModels_FS9.ItemCheck
        ' The FSX handler runs on that uncheck, but with NewValue Unchecked, so it does not come
        ' back here.
        If e.NewValue = CheckState.Checked Then
            Me.lbModels_FSX.SetItemChecked(e.Index, False)
        End If
        ' Clears the selection highlight so only the checkbox state shows.
        Me.lbModels_FS9.SelectedIndex = -1
        ' ItemCheck fires before CheckedItems changes, so this EnableControls call sees the old
        ' count. The timer call within 100 ms sees the new one.
        If lbModels_FS9.Enabled Then
            EnableControls()
        End If
    End Sub
    ''' <summary>
    ''' Mirror of the FS9 handler: checking row i here unchecks row i in the FS9 list.
    ''' </summary>
    Private Sub lbModels_FSX_Item_Checked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lbModels_FSX.ItemCheck
        If e.NewValue = CheckState.Checked Then
            Me.lbModels_FS9.SetItemChecked(e.Index, False)
        End If
        Me.lbModels_FSX.SelectedIndex = -1
        If lbModels_FSX.Enabled Then
            EnableControls()
        End If
    End Sub
    ''' <summary>
    ''' The pressed button's list receives checks on every named row, and the other list's named
    ''' rows are unchecked. In each loop an empty row in the list being processed can instead check
    ''' the same row in the other list. Indexing the other list with iModel relies on FillLBs
    ''' keeping both lists the same length.
    ''' </summary>
    Private Sub btnCheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCheckAll_FS9.Click, btnCheckAll_FSX.Click
        'Check boxes in both listboxes.
        Dim bFS9 As Boolean = (sender Is Me.btnCheckAll_FS9)
        ' At most one of the two flags is True.
        Dim bFSX As Boolean = (sender Is Me.btnCheckAll_FSX)
        ' Named FS9 rows are set to bFS9. An empty FS9 row, when the FS9 button was pressed,
        ' checks the FSX row at the same index if that row is named.
        For iModel As Integer = 0 To Me.lbModels_FS9.Items.Count - 1
            If Not Me.lbModels_FS9.Items(iModel).ToString = "" Then
                Me.lbModels_FS9.SetItemChecked(iModel, bFS9)
            ElseIf bFS9 And Not Me.lbModels_FSX.Items(iModel).ToString = "" Then
                Me.lbModels_FSX.SetItemChecked(iModel, bFS9)
            End If
        Next

        ' Named FSX rows are set to bFSX. An empty FSX row, when the FSX button was pressed,
        ' checks the FS9 row at the same index if that row is named. Because this loop runs
        ' second, its settings win for rows touched by both loops.
        For iModel As Integer = 0 To Me.lbModels_FSX.Items.Count - 1
            If Not Me.lbModels_FSX.Items(iModel).ToString = "" Then
                Me.lbModels_FSX.SetItemChecked(iModel, bFSX)
            ElseIf bFSX And Not Me.lbModels_FS9.Items(iModel).ToString = "" Then
                Me.lbModels_FS9.SetItemChecked(iModel, bFSX)
            End If
        Next
        Me.EnableControls()
    End Sub
    ''' <summary>
    ''' Clears every check in both lists and marks both lists as having no items, then refreshes
    ''' btnGo.
    ''' </summary>
    Private Sub btnUncheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUncheck.Click
        For iModel As Integer = 0 To Me.lbModels_FS9.Items.Count - 1
            Me.lbModels_FS9.SetItemChecked(iModel, False)
        Next
        Me.bNoItems_FS9 = True
        For iModel As Integer = 0 To Me.lbModels_FSX.Items.Count - 1
            Me.lbModels_FSX.SetItemChecked(iModel, False)
        Next
        Me.bNoItems_FSX = True
        Me.EnableControls()
    End Sub
    ''' <summary>
    ''' Stores the name in the shared sBaseFileName_Libraries. SaveLibrary uses it to name output
    ''' files and to find old BGL files to delete.
    ''' </summary>
    Private Sub tbBaseFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbBaseFileName.TextChanged
        sBaseFileName_Libraries = Me.tbBaseFileName.Text
        EnableControls()
    End Sub
    Private Sub GetSaveFolder_btn(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FSControls_GetPathInFS(listRBs, sender, "library save")
        EnableControls()
    End Sub
    ''' <summary>
    ''' Bound to Click rather than CheckedChanged, so setting Checked from code in Load does not
    ''' change the stored choice.
    ''' </summary>
    Private Sub rbSource_Basic_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbSource_Basic.Click, rbSource_Alt.Click
        bSourceBasicChecked = sender Is Me.rbSource_Basic
    End Sub

    ''' <summary>
    ''' Runs the compile. It confirms with the user, clears sPath_Lights, builds a Model for every
    ''' INI file, and runs GetModels for each checked row into the FS9, FSX-base and FSX-light XML
    ''' lists. For codes above 4 it also reads placements through ExtractLightInfo. It then writes
    ''' and compiles the lists, copies the results to the save folder, copies textures, and for
    ''' codes above 4 stages and copies the SimObject output. After each step it checks bErrs and
    ''' bAbort.
    ''' </summary>
    Private Sub SaveLibrary()
        Dim listTextures As New List(Of String)      'List of all textures used in all selected models
        Dim listURLs As New List(Of String)      'List of textures not found in proper folder
        Dim listXML_FS9 As New List(Of String)          'List of all selected object to be written to the FS9 XML
        Dim listXML_FSX_Bases As New List(Of String)    'List of all FSX Base models
        Dim listXML_FSX_Lights As New List(Of String)   'List of all FSX Lights
        Dim listXML_SO As New List(Of String)           'List of all XML SimObjects. Each entry is a 1-line definition
        Dim listGuids_FS9 As New List(Of String)        'List of all GUIDs in selected object that must be read and stored
        Dim bErrs As Boolean = False                    'No errors encountered yet
        Dim sErrs As String = ""                        'No errors encountered yet
        Dim sMsg As String
        Dim iFSX As Integer
        Dim sPath_MDL As String                         '*.mdl path
        Dim sPath_Texture As String
        Dim sPath_Backup As String
        Dim sTexture_Ext As String
        Dim sPath_SimObjectsP3D As String
        Dim sPath_Temp As String
        Dim sPath_XML_SimObjects As String
        Dim sBaseFile As String
        Dim sSimObject_Name As String
        Dim Date_Created As Date

        ' bAbort is tested after each FSX model and before writing, so it is reset at the start of
        ' every run.
        bAbort = False
        ' LOD override needs a version above 4 with the Alt source. The effects override is on for
        ' any version above 4, or for the Alt source at any version.
        bOverride_LOD = fFSVer > 4 And rbSource_Alt.Checked
        bOverride_Effects = fFSVer > 4 Or rbSource_Alt.Checked

        ' Above 4, the user must either have an airport file or agree to continue without one.
        If fFSVer > 4 Then
            'Sort out whether an XML was selected or not for P3D
            Dim sErr As String = "No Airport XML file specified."
            sMsg = ""
            ' The message mentions arrays only when sPath_Arrays holds *.xml files.
            If sPath_Airport_XML = "" Then  'Check if the XML_SimObjects file exists
                sMsg = sErr & "  Only lights "
                If My.Computer.FileSystem.GetFiles(sPath_Arrays, FileIO.SearchOption.SearchTopLevelOnly, "*.xml").Count > 0 Then
                    sMsg = sMsg & "resulting from arrays or "
                End If
                sMsg = sMsg & "positioned in scenery will be displayed."
                If MsgBox(sMsg & "   Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Sub
                Else
                    ' "*" makes ExtractLightInfo skip reading and report success, so only array or
                    ' scenery-placed lights are produced.
                    sPath_Airport_XML = "*"
                End If
            End If
            ' The last character of the version abbreviation becomes the Add-ons folder's version
            ' number. For example, an abbreviation ending in 4 names the v4 Add-ons folder.
            sMsg = FSVER_STR_ABV(fFSVer)
            sMsg = sMsg.Substring(sMsg.Length - 1)
            sMsg = "SimObjects will be saved to ""Documents\Prepar3D v" & sMsg & " Add-ons""."
            ' This tests the text box, not sPath_Airport_XML. After the "*" choice above the box
            ' is still empty, so the upper-case warning is still appended.
            If tbPath_XML.Text = "" Then    'Check if the XML_SimObjects file exists
                sMsg = sMsg & vbCrLf & vbCrLf & sErr.ToUpper
            End If
        Else
            sMsg = ""
            ' Versions 1 to 3 with FSX rows checked and the effects override on get the
            ' FS9-substitution warning. The FSX loop below matches this by using model version 0.
            If fFSVer >= 1 And fFSVer < 4 And lbModels_FSX.CheckedIndices.Count > 0 And bOverride_Effects Then
                sMsg = "Display of custom effects requires they be attached to an already attached object.  " & FSVER_STR(fFSVer) & " does not support this.  FS9 models will be substituted."
            End If
        End If
        ' The save location is always shown first. Cancel leaves before any file is deleted.
        sMsg = "Library will be saved to """ & sPath_Library_Save & """." & vbCrLf & vbCrLf & sMsg
        If MsgBox(sMsg, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
            Exit Sub
        End If

        ' A marquee bar runs during the long loops, and Application.DoEvents keeps it moving.
        With My.Forms.ProgressBar
            .NewProgressBar_1(1, "Compiling Lights", "Save Library", ProgressBarStyle.Marquee, False)
        End With

        bPCL_ErrorMsg_Issued = False

        bErrs = False
        sPath_Backup = ""
        ' Empties sPath_Lights and its subfolders, so the FileExists checks in GetModels only find
        ' models made in this run.
        DeleteFilesInFolder(sPath_Lights, FileIO.SearchOption.SearchAllSubDirectories, False)

        ' Output base paths are <library folder>\<base name>_FS9 and _FSX. sPath_Texture briefly
        ' holds "<base name>_FSX.bgl" for the existing-file check below.
        sPath_MDL = sPath_LibraryFolder & "\" & sBaseFileName_Libraries & "_FS9"
        sBaseFile = sPath_LibraryFolder & "\" & sBaseFileName_Libraries & "_FSX"
        sPath_Texture = Path.GetFileName(sBaseFile) & ".bgl"
        listXML_FS9.Clear()
        listXML_FSX_Bases.Clear()
        listXML_FSX_Lights.Clear()
        listXML_SO.Clear()
        'Create sim.cfg contents for later use.
        listModels.Clear()
        listSimCfg.Clear()
        ' Sim.cfg starts with a [General] section. SaveSimObject appends fltsim sections to it.
        listSimCfg.Add("[General]" & vbCrLf & "category=Viewer" & vbCrLf)
        nFltsim = 0

        ' Every file in sPath_Lights_INI is read, with no *.ini filter, and files INI2Model
        ' returns Nothing for are skipped.
        For Each sPath As String In My.Computer.FileSystem.GetFiles(sPath_Lights_INI)
            Dim mdl As Model = INI2Model(Path.GetFileNameWithoutExtension(sPath), fFSVer)
            If Not mdl Is Nothing Then
                listModels.Add(mdl)
            End If
            Application.DoEvents()
        Next
        ' With no FSX rows checked and a version other than 0, an existing _FSX.bgl in the save
        ' folder triggers a warning that the user may cancel.
        If lbModels_FSX.CheckedIndices.Count = 0 AndAlso _
            (fFSVer <> 0 And FileExists(sPath_Library_Save & "\" & sPath_Texture)) AndAlso _
            MsgBox("The file """ & sPath_Texture & """ exists in the destination folder.  It will suppress display of FS9 lights And should be deleted/disabled.  Continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
            Exit Sub
        End If
        ' Version 0 cannot use FSX models, so checked FSX rows need confirmation.
        If fFSVer = 0 Then
            If lbModels_FSX.CheckedIndices.Count > 0 AndAlso _
                MsgBox("Some FSX models are checked.  These can Not be compiled for FS9.  Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
        ' FS9 rows use model version 0. The first failing model stops the loop and sets bErrs,
        ' which skips everything after.
        If lbModels_FS9.Enabled Then
            For Each i In lbModels_FS9.CheckedIndices
                ' A False result means MakeJustModel or SaveSimObject failed and the user answered
                ' No to continuing.
                If Not GetModels(Me.lbModels_FS9.Items(CInt(i)).ToString, _
                                 listXML_FS9, _
                                 listXML_FSX_Bases, _
                                 listXML_FSX_Lights, _
                                 0, _
                                 fFSVer, _
                                 listTextures, _
                                 listGuids_FS9) Then
                    bErrs = True
                    Exit For
                End If
                Application.DoEvents()
            Next
        End If
        ' FSX rows run only when the FS9 pass had no error, the FSX list is enabled, and
        ' FSControls_IsChecked(listRBs, 0) returns False.
        If Not bErrs _
            And lbModels_FSX.Enabled _
            And Not FSControls_IsChecked(listRBs, 0) Then
            Dim fFSVer_ScnMdl As Integer
            ' And does not short-circuit, so the folder is created whatever the version. A failure
            ' only counts as an error above 4.
            bErrs = fFSVer > 4 And Not CreateFolder(sPath_LibraryFolder & "\AFLT for P3D\SimObjects", True)
            If Not bErrs Then
                For Each i In lbModels_FSX.CheckedIndices
                    ' Model version 4 above code 4. Model version 0 when the effects override is
                    ' on, to match the substitution warning. Model version 1 otherwise.
                    If fFSVer > 4 Then
                        fFSVer_ScnMdl = 4
                    ElseIf bOverride_Effects Then
                        fFSVer_ScnMdl = 0
                    Else
                        fFSVer_ScnMdl = 1
                    End If
                    bErrs = Not GetModels(Me.lbModels_FSX.Items(CInt(i)).ToString, _
                                          listXML_FS9, _
                                          listXML_FSX_Bases, _
                                          listXML_FSX_Lights, _
                                          fFSVer_ScnMdl, _
                                          fFSVer, _
                                          listTextures, _
                                          listGuids_FS9)
                    ' Stops at the first failure or on bAbort. The write stage below is then
                    ' skipped.
                    If bErrs Or bAbort Then
                        Exit For
                    End If
                    Application.DoEvents()
                Next
            End If
            ' Only above 4: reads placements for the GUIDs collected by GetModels into listXML_SO.
            If Not bErrs AndAlso fFSVer > 4 AndAlso Not ExtractLightInfo(listXML_SO, listGuids_FS9, fFSVer) Then
                bErrs = True
            End If

        End If
        ' Deletes BGL files in the save folder whose names start with the base name, so outputs of
        ' earlier runs do not stay alongside the new ones.
        If Not bErrs AndAlso Not bAbort Then
            'Delete any existing LIBRARYOBJECTs from previous compiles
            For Each sFile_BGL As String In My.Computer.FileSystem.GetFiles(sPath_Library_Save, FileIO.SearchOption.SearchTopLevelOnly, sBaseFileName_Libraries & "*.bgl")
                DeleteFile(sFile_BGL, True)
            Next
            Application.DoEvents()
            ' Each non-empty list gains a header entry and a closing entry, so a Count above 2
            ' below means it holds at least one ModelData line.
            AddXMLHeader(listXML_FS9)
            AddXMLHeader(listXML_FSX_Bases)
            AddXMLHeader(listXML_FSX_Lights)
            sPath_Backup = ""
            '*.xml files must be compiled and saved at the same folder level as "Scenery".  "Scenery" must exist.
            If Not bAbort Then
                ' The FS9 list is written, compiled and copied only for versions up to 4. OrElse
                ' stops at the first failing step. The copy is skipped when no save path is set.
                If listXML_FS9.Count > 2 AndAlso fFSVer <= 4 Then
                    If Not WriteTextFile_List(sPath_MDL & ".xml", listXML_FS9) OrElse _
                       Not CompileBGL(sPath_MDL & ".xml", 0) OrElse _
                      (sPath_Library_Save <> "" AndAlso Not SaveToScenery(sPath_MDL, fFSVer)) Then
                        bErrs = True
                    End If
                End If
                ' An empty FSX-base list counts as success. Otherwise it must be written, compiled
                ' and, when a save path exists, copied. Any failure sends the run to the Else
                ' branch as an error.
                If Not bErrs AndAlso (listXML_FSX_Bases.Count <= 2 OrElse (WriteTextFile_List(sBaseFile & "_Bases.xml", listXML_FSX_Bases) AndAlso _
                              CompileBGL(sBaseFile & "_Bases.xml", fFSVer) AndAlso _
                             (sPath_Library_Save = "" OrElse SaveToScenery(sBaseFile & "_Bases", fFSVer)))) Then
                    ' Above 4 the lights list is only written, not compiled or copied.
                    If listXML_FSX_Lights.Count > 2 Then
                        If Not (WriteTextFile_List(sBaseFile & "_Lights.xml", listXML_FSX_Lights) AndAlso _
                                (fFSVer > 4 OrElse _
                                 CompileBGL(sBaseFile & "_Lights.xml", fFSVer)) AndAlso _
                                (sPath_Library_Save = "" OrElse fFSVer > 4 OrElse _
                                 SaveToScenery(sBaseFile & "_Lights", fFSVer))) Then
                            bErrs = True
                        End If
                    End If
                Else
                    bErrs = True
                End If
                If Not bErrs Then
                    'Textures are required for lights.  Use Lights_Calnonex.dds/Lights_Calnonex_LM.dds.
                    If sPath_Library_Save.EndsWith("\scenery", StringComparison.OrdinalIgnoreCase) Then
                        ' Strips the trailing "\scenery" (8 characters) so the texture folder is
                        ' its sibling. For example, ...\Area\Scenery becomes ...\Area\texture.
                        sPath_Backup = sPath_Library_Save.Substring(0, sPath_Library_Save.Length - 8)
                    Else
                        sPath_Backup = sPath_Library_Save
                    End If
                    sPath_Backup = sPath_Backup & "\texture"
                End If
            End If
        End If
        ' LOD override needs the shared Lights_Calnonex texture and its _LM companion in the
        ' texture folder found above. Both copies must succeed.
        If Not bErrs AndAlso Not bAbort AndAlso bOverride_LOD Then
            'Copy Lights_Calnonex.dds to just-created folder
            If fFSVer = 0 Then
                sTexture_Ext = ".bmp"
            Else
                sTexture_Ext = ".dds"
            End If
            sBaseFile = Application.StartupPath & "\Textures\Lights_Calnonex"
            If Not (CopyFileToFolder(sBaseFile & sTexture_Ext, sPath_Backup, False) > 0 AndAlso _
                    CopyFileToFolder(sBaseFile & "_LM" & sTexture_Ext, sPath_Backup, False) > 0) Then
                bErrs = True
            End If
        End If
        ' SimObject output runs only above 4, with an airport path set (including "*"), and only
        ' when ExtractLightInfo produced entries.
        If Not bErrs AndAlso Not bAbort AndAlso fFSVer > 4 AndAlso sPath_Airport_XML <> "" AndAlso listXML_SO.Count > 0 Then 'P3D-only.  Save XML SimObjects and light model, texture, and effects
            ' Staging folder under the library folder. SaveSimObject copies each model folder into
            ' its SimObjects subfolder.
            sPath_SimObjectsP3D = sPath_LibraryFolder & "\" & "AFLT for P3D"
            ' The name carries the airport file name and its last-write time. ':' and '/' are replaced
            ' because file names cannot contain them.
            sPath_XML_SimObjects = sPath_SimObjectsP3D & "\" & sSimObjects_ID & " (" & Path.GetFileNameWithoutExtension(sPath_Airport_XML) & " (" & My.Computer.FileSystem.GetFileInfo(sPath_Airport_XML).LastWriteTime.ToString.Replace(":", "-").Replace("/", "-") & ")).xml"
            ' Textures go into SimObjects\Texture inside the staging folder.
            sPath_Backup = sPath_SimObjectsP3D & "\SimObjects\Texture"
            sBaseFile = Application.StartupPath & "\Textures\Lights_Calnonex"
            ' Writes the placement XML and Sim.cfg and copies the two base textures. The first
            ' failing step sets bErrs and stops the chain.
            If Not WriteTextFile_List(sPath_XML_SimObjects, listXML_SO, 0) OrElse _
               Not WriteTextFile_List(sPath_SimObjectsP3D & "\SimObjects\Sim.cfg", listSimCfg) OrElse _
               Not (CopyFileToFolder(sBaseFile & ".dds", sPath_Backup, False) > 0 AndAlso _
                    CopyFileToFolder(sBaseFile & "_LM.dds", sPath_Backup, False) > 0) Then
                bErrs = True
            End If
            If Not bErrs Then
                ' Each texture name from the models is cut at its first "." to drop the extension.
                For Each sTexture As String In listTextures
                    iFSX = sTexture.IndexOf(".")
                    If iFSX >= 0 Then
                        sTexture = sTexture.Substring(0, iFSX)
                    End If
                    sPath_Texture = sPath_BaseModels & "\Textures\" & sTexture
                    ' The .dds copy is tried only when FSControls_MakeFSVerFlag(listRBs) is
                    ' non-zero and the file exists. Otherwise the .bmp is tried, and a failed .bmp
                    ' copy is listed for the warning at the end.
                    If Not FSControls_MakeFSVerFlag(listRBs) = 0 And FileExists(sPath_Texture & ".dds", False) Then
                        'If the texture exists in the Textures subfolder of the base models, use it.  Any other texture must be supplied separately.
                        CopyFileToFolder(sPath_Texture & ".dds", sPath_Backup, False)
                    ElseIf CopyFileToFolder(sPath_Texture & ".bmp", sPath_Backup, False) <= 0 Then
                        listURLs.Add(sPath_Texture)
                    End If
                Next
            End If
            ' Copies the staged output into the versioned Add-ons folder under the user's personal
            ' folder, using the same version-digit rule as the confirmation message.
            If Not bErrs Then
                'Copy XML and light effects to .....\Prepar3D v[2/3/4] Add-ons folder
                sPath_Temp = FSVersion.FSControls_MakeFSVerString(fFSVer)
                sPath_Temp = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Prepar3d v" & sPath_Temp.Substring(sPath_Temp.Length - 1) & " Add-ons\AFLT for P3D"
                ' The result is not tested here. The copies below fail if the folder is still
                ' missing.
                CreateFolder(sPath_Temp, False)

                ' Models go under SimObjects\<ID> in the Add-ons tree.
                sSimObject_Name = sPath_Temp & "\SimObjects\" & sSimObjects_ID
                ' Copies the placement XML, the staged SimObjects, the effects folder, the helper
                ' executable, its SimConnect DLL and add-on.xml. Any failure marks the run as
                ' failed.
                If CopyFileToFolder(sPath_XML_SimObjects, sPath_Temp & "\XML", True) <= 0 OrElse _
                   Not CreateFolder(sSimObject_Name, True) OrElse _
                   Not CopyFolder(sPath_SimObjectsP3D & "\SimObjects", sSimObject_Name, True) OrElse _
                   Not CopyFolder(Application.StartupPath & "\Effects\FSX_P3D", sPath_Temp & "\Effects", True) OrElse _
                   CopyFileToFolder(Application.StartupPath & "\AFLT (SimObjects).exe", sPath_Temp, True) <= 0 OrElse _
                   CopyFileToFolder(Application.StartupPath & "\LockheedMartin.Prepar3D.SimConnect.dll", sPath_Temp, True) <= 0 OrElse _
                   CopyFileToFolder(Application.StartupPath & "\add-on.xml", sPath_Temp, True) <= 0 Then
                    bErrs = True
                Else
                    'After copying the SimObjects to the add-ons folder, delete all previous versions of that file
                    Date_Created = My.Computer.FileSystem.GetFileInfo(sPath_Temp & "\XML\" & Path.GetFileName(sPath_XML_SimObjects)).LastWriteTime
                    ' Placement files for the same ID with an older write time than the file just
                    ' copied are deleted. Files with the same time stay.
                    For Each sFile_Delete As String In My.Computer.FileSystem.GetFiles(sPath_Temp & "\XML", FileIO.SearchOption.SearchTopLevelOnly, sSimObjects_ID & " (*).xml")
                        If My.Computer.FileSystem.GetFileInfo(sFile_Delete).LastWriteTime < Date_Created Then
                            DeleteFile(sFile_Delete, True)
                        End If
                    Next
                End If
            End If
        End If
        ' The progress bar is closed on success and on error alike.
        With My.Forms.ProgressBar
            .CloseProgressBar_1()
        End With

        ' Success is reported in a non-modal box. When some textures were not found, it also
        ' reminds the user to copy them.
        If Not bErrs AndAlso Not bAbort Then
            sMsg = FSControls_MakeFSVerString(fFSVer) & " light libraries created."
            If listURLs.Count > 0 Then
                sMsg = sMsg & " Remember to copy the textures later."
            End If
            With My.Forms.MessageBox_NonModal
                .MsgBox_NonModal(sMsg, 0, 3000)
            End With
        End If
        ' Lists every texture path whose copy failed.
        If Not bErrs AndAlso Not bAbort AndAlso listURLs.Count > 0 Then
            sErrs = "The following textures were Not found in the designated folder:" & vbCrLf
            For Each s As String In listURLs
                sErrs = sErrs & vbCrLf & s
            Next
            MsgBox(sErrs, MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Inserts the bglcomp header as a single entry at index 0 and appends the closing tag. This
    ''' adds exactly two entries, which SaveLibrary relies on when it tests Count &gt; 2. An empty
    ''' list is left empty.
    ''' </summary>
    Private Sub AddXMLHeader(ByRef listXML As List(Of String))
        If listXML.Count > 0 Then
            listXML.Insert(0, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbCrLf & _
             "<FSData version=""9.0""" & vbCrLf & _
             "  xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'" & vbCrLf & _
             "  xsi:noNamespaceSchemaLocation=""bglcomp.xsd"">" & vbCrLf)
            listXML.Add("</FSData>")
        End If
    End Sub
    ''' <summary>
    ''' Finds the Model whose ElementName equals sName, exactly and case-sensitively, and sets its
    ''' model and target versions. It has the 3D model built, appends ModelData lines and GUIDs, and
    ''' collects texture names. It returns True when no error remains, which includes a user who
    ''' chose to continue after an error and a name with no matching Model.
    ''' </summary>
    Private Function GetModels(ByVal sName As String, _
                               ByRef listXML_FS9 As List(Of String), _
                               ByRef listXML_FSX_Bases As List(Of String), _
                               ByRef listXML_FSX_Lights As List(Of String), _
                               ByVal fFSVer_Models As Integer, _
                               ByVal fFSVer_FS As Integer, _
                               ByRef listTextures As List(Of String), _
                               ByRef listGuids As List(Of String)) As Boolean
        'Extract all but the part.
        Dim bLightOnlyMdl As Boolean
        Dim sErrs As String = ""
        Dim idxTextures_Begin As Integer
        Dim idxTextures_End As Integer
        Dim sTexture As String
        Dim Mdl_Bytes() As Byte = {}
        Dim sGuid As String
        Dim model_var As Model
        Dim nChunk As Integer

        Dim sMdlName As String = ""
        Dim idx1 As Integer

        Dim nCount_offset As Integer
        Dim sMsg As String

        Dim BGL_LIGHTs_Created As Boolean
        Dim sPath_Light As String
        Dim sBaseMdl As String
        Dim sAirport_Lights As String


        Dim MyLight As New Light
        ' Cleared for each model before MakeJustModel runs.
        listEffects_Used.Clear()
        sMdlName = ""
        For idx1 = 0 To listModels.Count - 1
            If listModels(idx1).ElementName.Equals(sName) Then
                model_var = listModels(idx1)
                model_var.Version_Mdl = fFSVer_Models
                model_var.MakeForFS = fFSVer_FS
                ' With the effects override, models for versions 1 to 3 that are attached to
                ' scenery lose their effect. Other models with no effect get "*".
                If bOverride_Effects Then
                    If model_var.MakeForFS >= 1 And model_var.MakeForFS < 4 And model_var.AttToScenery Then
                        model_var.Effect = ""
                    ElseIf model_var.Effect = "" Then
                        model_var.Effect = "*"
                    End If
                End If
                sMdlName = model_var.MdlName
                ' Light-only models, and models on the Surface base, get no FSX base-model line,
                ' and their light model is registered under Guid_Call instead of Guid_Attach.
                bLightOnlyMdl = (model_var.LightOnly Or model_var.BaseModel.Equals("Surface"))

                ' True unless the global version is 4 or above and MakeSimObject says the model
                ' needs a SimObject.
                BGL_LIGHTs_Created = Not (fFSVer >= 4 AndAlso MakeSimObject(model_var))

                ' An empty return string means the model files were built.
                sErrs = MakeModels.MakeJustModel(model_var, sMdlName, BGL_LIGHTs_Created)

                If sErrs = "" Then
                    ' Path relative to the library folder, so sPath_Lights must start with
                    ' sPath_LibraryFolder. For example, C:\Lib and C:\Lib\Out with MdlName Edge
                    ' give Out\Edge.
                    sAirport_Lights = sPath_Lights.Substring(sPath_LibraryFolder.Length + 1) & "\" & sMdlName     'Path into which the FS9/FSX base model and lights will be saved (without the file extension)
                    'Add model to the appropriate XML file
                    If FileExists(sPath_Lights & "\" & sMdlName & ".mdl", False) Then
                        ' Model version 0 goes into the FS9 list, named by Guid_Call. Other
                        ' versions add an unnamed FSX base line, except for light-only models.
                        If fFSVer_Models = 0 Then
                            'Building the FS9 XML
                            listXML_FS9.Add("  <ModelData name=""" & model_var.Guid_Call & """ sourceFile=""" & sAirport_Lights & ".mdl"" />")
                        ElseIf Not bLightOnlyMdl Then
                            'Building the FSX base model
                            listXML_FSX_Bases.Add("  <ModelData sourceFile=""" & sAirport_Lights & ".mdl"" />")
                        End If
                        ' The GUID is collected even when no line was added, so ExtractLightInfo
                        ' can still match placements of light-only models.
                        listGuids.Add(model_var.Guid_Call)

                    End If

                    ' Companion light model built beside the base model.
                    sBaseMdl = model_var.MdlName & "_Light.mdl"
                    If FileExists(sPath_Lights & "\" & sBaseMdl, False) Then
                        If bLightOnlyMdl Then
                            sGuid = model_var.Guid_Call
                        Else
                            sGuid = model_var.Guid_Attach
                        End If
                        listGuids.Add(sGuid)
                        ' Above 4, the light model is compiled as ModelData only when BGL lights
                        ' were made and either LOD override or attach-to-scenery applies.
                        ' Otherwise it is packaged as a SimObject. Up to 4, it always goes into
                        ' the FS9 list under its GUID.
                        If fFSVer > 4 Then
                            If BGL_LIGHTs_Created And (bOverride_LOD Or model_var.AttToScenery) Then
                                'BGL_LIGHTs_Created: BGL_LIGHTs didn't:
                                '   Need to be created
                                '   Be created earlier,
                                'bOverride_LOD  force use of BGL_LIGHTs rather than Custom effects.
                                'model_var.AttToScenery forces use of BGL_LIGHTs rather than Custom effects.

                                listXML_FSX_Bases.Add("  <ModelData sourceFile=""" & sAirport_Lights & "_Light.mdl"" />")
                            Else
                                'SimObjects
                                If Not SaveSimObject(sPath_Lights & "\" & sBaseMdl, _
                                                          listSimCfg) Then

                                    ' "*" marks a failure without detail text. The message below
                                    ' then leaves out the detail line.
                                    sErrs = "*"
                                End If
                            End If
                        Else
                            ' This line goes into the FS9 list even for rows from the FSX list,
                            ' because versions up to 4 compile their light models there.
                            listXML_FS9.Add("  <ModelData name=""" & sGuid & """ sourceFile = """ & sAirport_Lights & "_Light.mdl"" />")
                        End If
                    End If
                End If

                'Extract list of textures used in this model.
                If sErrs = "" AndAlso Not bLightOnlyMdl AndAlso (GetMdlFile(sPath_Lights & "\" & model_var.MdlName & ".mdl", Mdl_Bytes, False) > 0 OrElse GetMdlFile(sPath_Lights & "\" & model_var.MdlName & "_Light.mdl", Mdl_Bytes, False) > 0) Then
                    ' Reads bytes from the base model, or from the light model when the base read
                    ' returns nothing. FS9 models keep texture names in the TEXT section inside
                    ' EXTE, and others inside MDLD.
                    If fFSVer_Models = 0 Then
                        idxTextures_Begin = FindSectionInRIFF(Mdl_Bytes, 0, "TEXT", "EXTE")
                        ' Names start nChunk bytes after the section start and repeat every
                        ' nCount_offset bytes. For example, an FS9 section starting at 100 is read
                        ' at 132, 212, 292 and so on until its end.
                        nChunk = 32
                        nCount_offset = 80
                    Else
                        idxTextures_Begin = FindSectionInRIFF(Mdl_Bytes, 0, "TEXT", "MDLD")
                        nChunk = 8
                        nCount_offset = 64
                    End If
                    idxTextures_End = SectionEnd(Mdl_Bytes, idxTextures_Begin)        'Both FS9 (.BMP) and FSX (.DDS)
                    idxTextures_Begin += nChunk
                    While idxTextures_Begin < idxTextures_End
                        sTexture = GetStringFromBytes(Mdl_Bytes, idxTextures_Begin, -1).Trim.ToUpper
                        ' Empty names and names already listed are skipped. Names are upper-cased,
                        ' so case differences do not create duplicates.
                        If Not sTexture = "" And listTextures.IndexOf(sTexture) < 0 Then
                            listTextures.Add(sTexture.ToUpper)
                        End If
                        idxTextures_Begin += nCount_offset
                    End While
                End If

                ' After a successful model, a missing INI file for it closes the dialog.
                If sErrs = "" Then
                    sPath_Light = sPath_Lights_INI & "\" & model_var.ElementName & ".ini"
                    If Not FileExists(sPath_Light, False) Then
                        CloseDialog()
                    End If
                Else
                    ' The detail text is included unless the error is "*". IIf returns an Object,
                    ' hence ToString.
                    sMsg = "Unable to create 3D model and/or light (to/for) """ & model_var.ElementName & """." & _
                           IIf(Not sErrs = "*", vbCrLf & vbCrLf & sErrs & ".", "").ToString & "." & vbCrLf & vbCrLf & "Continue?"

                    ' Yes clears the error, so the caller keeps going with the next model.
                    If MsgBox(sMsg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        sErrs = ""
                    End If
                End If
                ' Only the first model with this name is processed.
                Exit For

            End If
        Next

        Return (sErrs = "")
    End Function

    ''' <summary>
    ''' Copies &lt;path&gt;.bgl into sPath_Library_Save under the same name. An _FS9 library built
    ''' for a non-zero version gets " (For &lt;version&gt;)" added. For example, Lib_FS9 for version
    ''' 1 becomes "Lib_FS9 (For &lt;version string&gt;).bgl". It returns True when the source and
    ''' target are the same file or the copy returns above 0.
    ''' </summary>
    Private Function SaveToScenery(ByVal sPath_Library As String, ByVal fFSVer As Integer) As Boolean
        'Take *.BGL and save to "Scenery".
        Dim sSav As String

        ' Not applies to the whole comparison, so this reads as fFSVer <> 0.
        If Not fFSVer = 0 And sPath_Library.EndsWith("_FS9") Then
            sSav = " (For " & FSControls_MakeFSVerString(fFSVer) & ")"
        Else
            sSav = ""
        End If

        sPath_Library = sPath_Library & ".bgl"
        sSav = sPath_Library_Save & "\" & Path.GetFileNameWithoutExtension(sPath_Library) & sSav & ".bgl"

        'Save to "Scenery" (or Scenery for other flight simulators).
        Return Not (Not sSav.Equals(sPath_Library) AndAlso CopyFile(sPath_Library, sSav, True) <= 0)
    End Function
    ''' <summary>
    ''' Gathers placements whose GUID is in listGuids: SceneryObject nodes from the airport file,
    ''' and from every *_SO.xml file in sPath_Arrays. It then writes an AFLT block (FSData for lower
    ''' versions) with one SimObject per matching placement. It returns False only when the user
    ''' cancels an airport ident mismatch.
    ''' </summary>
    Private Function ExtractLightInfo(ByRef listXML_SO As List(Of String), ByRef listGuids As List(Of String), ByVal fFSver As Integer) As Boolean
        Dim bSuccess As Boolean
        Dim xmlDoc As New XmlDocument
        Dim nodeChild As XmlNode
        Dim ldLight As LightData
        Dim listLightData As New List(Of LightData)
        Dim iGuids As Integer
        Dim iLights As Integer
        Dim nSeq As Integer
        Dim sGuidSO As String = ""
        Dim sGuidAttach As String = ""
        Dim sLat As String = ""
        Dim sLon As String = ""
        Dim sTxt As String
        ' Max values start at MinValue and Min values at MaxValue, so the first array light sets
        ' both ends of the box.
        Dim nLat_SO As Double = Double.MinValue
        Dim nLat_Ref As Double = Double.MaxValue
        Dim nLon_SO As Double = Double.MinValue
        Dim nLon_Ref As Double = Double.MaxValue
        Dim bFound_Airport As Boolean

        bSuccess = False
        ' Reading is skipped entirely for "*" or a missing file.
        If Not sPath_Airport_XML = "*" AndAlso FileExists(sPath_Airport_XML, True) Then
            '******For P3D, load all Airport lights from XML airport light file
            xmlDoc.XmlResolver = Nothing
            ' With XmlResolver set to Nothing, external DTDs and entities are not fetched while
            ' loading.
            xmlDoc.Load(sPath_Airport_XML)
            bFound_Airport = False
            ' BinarySearch below requires the list to be sorted.
            listGuids.Sort()

            For Each xml_Node As XmlNode In xmlDoc.ChildNodes
                ' Nodes are read last to first, and the results are sorted before output.
                For iData As Integer = xml_Node.ChildNodes.Count - 1 To 0 Step -1
                    nodeChild = xml_Node.ChildNodes(iData)     'Next Airport-level node
                    If nodeChild.Name.Equals("Airport", StringComparison.OrdinalIgnoreCase) Then
                        For Each xmlAttrib As XmlAttribute In nodeChild.Attributes
                            If xmlAttrib.Name.Equals("lat", StringComparison.OrdinalIgnoreCase) Then
                                sLat = xmlAttrib.Value
                            ElseIf xmlAttrib.Name.Equals("lon", StringComparison.OrdinalIgnoreCase) Then
                                sLon = xmlAttrib.Value
                            ElseIf xmlAttrib.Name.Equals("ident", StringComparison.OrdinalIgnoreCase) Then
                                sTxt = xmlAttrib.Value
                                ' A differing ident asks the user. Cancel returns False, which
                                ' SaveLibrary treats as an error.
                                If Not sTxt.Equals(sSimObjects_ID, StringComparison.OrdinalIgnoreCase) AndAlso _
                                   MsgBox("Airport ident (" & sTxt & ") differs from entered airport ICAO (" & sSimObjects_ID & ").  Continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                                    Return False
                                End If
                            End If
                        Next
                        ' The Airport node's lat/lon become the reference, so the box centre
                        ' computed later is not used.
                        bFound_Airport = True
                    ElseIf nodeChild.Name.Equals("SceneryObject", StringComparison.OrdinalIgnoreCase) Then
                        ' Results with no GUID, or whose GUID was not collected, are dropped.
                        ldLight = GetSceneryObjectData(nodeChild)   'Get the LibraryObject's GUID
                        If Not ldLight.Guid Is Nothing AndAlso listGuids.BinarySearch(ldLight.Guid, New AsciiCompare) >= 0 Then
                            listLightData.Add(ldLight)
                        End If
                    End If
                Next
            Next

            ' Only array files whose names end in "_SO" are read, reusing the same XmlDocument.
            For Each xfile As String In My.Computer.FileSystem.GetFiles(sPath_Arrays, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                If Path.GetFileNameWithoutExtension(xfile).EndsWith("_SO") Then
                    'Read the file for the LibraryObjects only
                    xmlDoc.Load(xfile)
                    For Each xml_Node As XmlNode In xmlDoc.ChildNodes
                        For iData As Integer = xml_Node.ChildNodes.Count - 1 To 0 Step -1
                            nodeChild = xml_Node.ChildNodes(iData)     'Next Airport-level node
                            If nodeChild.Name.Equals("SceneryObject", StringComparison.OrdinalIgnoreCase) Then
                                ldLight = GetSceneryObjectData(nodeChild)   'Get the LibraryObject's GUID
                                If Not ldLight.Guid Is Nothing AndAlso listGuids.BinarySearch(ldLight.Guid, New AsciiCompare) >= 0 Then
                                    listLightData.Add(ldLight)

                                    ' Only array placements widen the bounding box.
                                    nLat_SO = Math.Max(nLat_SO, ldLight.Lat)
                                    nLat_Ref = Math.Min(nLat_Ref, ldLight.Lat)
                                    nLon_SO = Math.Max(nLon_SO, ldLight.Lon)
                                    nLon_Ref = Math.Min(nLon_Ref, ldLight.Lon)
                                End If
                            End If
                        Next
                    Next
                End If
            Next
        End If


        If listLightData.Count > 0 Then
            ' Compare_LightData sets the output order and the SimObject numbering.
            listLightData.Sort(New Compare_LightData)
            If fFSver > 4 Then
                'It is assumed that the airport light positions are referenced from the airport's ID or (Lat,Lon).
                '*5 P3D-only
                If Not bFound_Airport Then
                    ' With no Airport node, the reference is the centre of the array lights' box.
                    ' For example, lats 10.0 and 10.2 give 10.1.
                    sLat = ((nLat_SO + nLat_Ref) / 2).ToString
                    sLon = ((nLon_SO + nLon_Ref) / 2).ToString
                End If
                ' The Airport element carries the ID, the reference position, and the PCL and
                ' operating-hours lines from the P3D helpers.
                listXML_SO.Add("<AFLT>" & vbCrLf & _
                               "  <Airport  ident=""" & sSimObjects_ID & """  lat=""" & sLat & """  lon=""" & sLon & """>" & vbCrLf & _
                               "    " & GetPCL_P3D() & vbCrLf & _
                               "    " & GetOperatingHours_P3D() & vbCrLf & _
                               "  </Airport>" & vbCrLf)
            Else
                listXML_SO.Add("<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbCrLf & _
                 "<FSData version=""9.0""" & vbCrLf & _
                 "  xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'" & vbCrLf & _
                 "  xsi:noNamespaceSchemaLocation=""bglcomp.xsd"">" & vbCrLf)
            End If
            sGuidSO = ""
            sGuidAttach = ""
            nSeq = 0
            ' The model is looked up again only when the GUID differs from the previous light's,
            ' so consecutive lights with the same GUID reuse the earlier iGuids.
            For iLights = 0 To listLightData.Count - 1
                ldLight = listLightData(iLights)
                If Not ldLight.Guid = sGuidSO Then
                    ' Searches from the end by Guid_Call, ignoring case. With no match, iGuids
                    ' ends at -1 and the light is skipped.
                    For iGuids = listModels.Count - 1 To 0 Step -1
                        If listModels(iGuids).Guid_Call.Equals(ldLight.Guid, StringComparison.OrdinalIgnoreCase) Then
                            sGuidAttach = listModels(iGuids).Guid_Attach           'GUID for *_LIGHT.mdl
                            sGuidSO = listModels(iGuids).Guid_Call                    'GUID for *.MDL
                            Exit For
                        End If
                    Next
                End If
                If iGuids >= 0 Then
                    ' A SimObject is emitted above 4 when LOD override is off, or when the model
                    ' needs a SimObject anyway.
                    If fFSver > 4 And (Not bOverride_LOD Or MakeSimObject(listModels(iGuids))) Then
                        '*5 P3D-only
                        listXML_SO.Add(MakeXML_SimObjects("LightsFromAP_" & nSeq.ToString, listModels(iGuids), ldLight))
                        ' Names run LightsFromAP_0, _1 and so on, counting only emitted lights.
                        nSeq += 1
                    End If
                End If
            Next
            If fFSver > 4 Then  '*5 P3D-only
                listXML_SO.Add("</AFLT>")
            Else
                listXML_SO.Add("</FSData>")
            End If
            bSuccess = True
        ElseIf sPath_Airport_XML = "*" Then
            ' "*" means the user chose to go on without an airport file, so nothing read still
            ' counts as success.
            bSuccess = True
        Else
            ' Reached when nothing matched or the file was missing. The run still continues.
            MsgBox("No custom lights of selected types found in this file")
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' VB evaluates And before Or. The result is True when PCL is set with a trigger, when the
    ''' airport is not open 24 hours, or when the type is neither 1 nor 2 with equal front and back
    ''' colours. For example, a 24-hour type 2 red/green light without PCL returns True, and a
    ''' 24-hour type 1 light without PCL returns False.
    ''' </summary>
    Private Function MakeSimObject(ByRef objModel As Model) As Boolean
        '*5 P3D-only

        Return (objModel.PCL And sPCL_Trigger <> "" Or Not bAirport_24Hr) Or Not (objModel.Type = 1 OrElse objModel.Type = 2 And objModel.Color_Front.Equals(objModel.Color_Back))
    End Function
    ''' <summary>
    ''' Reads the name of the first LibraryObject child as the GUID and the placement attributes of
    ''' the SceneryObject itself. With no LibraryObject child, Guid stays Nothing.
    ''' </summary>
    Private Function GetSceneryObjectData(element As XmlNode) As LightData
        Dim ldResult As New LightData

        For Each xmlNode_SO As XmlNode In element.ChildNodes
            If xmlNode_SO.Name.Equals("LibraryObject", StringComparison.OrdinalIgnoreCase) Then
                For Each xmlAttrib As XmlAttribute In xmlNode_SO.Attributes
                    If xmlAttrib.Name.Equals("name", StringComparison.OrdinalIgnoreCase) Then
                        ldResult.Guid = xmlAttrib.Value
                        ' A GUID with a dash after its first character is converted with
                        ' GuidToFS9Format, so it matches the form GetModels collected.
                        If ldResult.Guid.IndexOf("-") > 0 Then
                            ldResult.Guid = Files_Binary.GuidToFS9Format(ldResult.Guid)
                        End If
                        Exit For
                    End If
                Next
                ' Placement attributes are read only once a GUID was found, and callers drop
                ' results whose Guid is Nothing. Lat and Lon are read with "." as the decimal point,
                ' as the XML writes them, and become 0 when the text does not parse.
                If Not ldResult.Guid Is Nothing Then
                    For Each xmlAttrib As XmlAttribute In element.Attributes
                        If xmlAttrib.Name.Equals("lat", StringComparison.OrdinalIgnoreCase) Then
                            Double.TryParse(xmlAttrib.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ldResult.Lat)
                        End If
                        If xmlAttrib.Name.Equals("lon", StringComparison.OrdinalIgnoreCase) Then
                            Double.TryParse(xmlAttrib.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ldResult.Lon)
                        End If
                        If xmlAttrib.Name.Equals("heading", StringComparison.OrdinalIgnoreCase) Then
                            ' Heading, altitude and complexity stay as text. MakeXML_SimObjects
                            ' parses the altitude later.
                            ldResult.Hdg = xmlAttrib.Value
                        End If
                        If xmlAttrib.Name.Equals("alt", StringComparison.OrdinalIgnoreCase) Then
                            ldResult.Elev = xmlAttrib.Value
                        End If
                        If xmlAttrib.Name.Equals("altitudeIsAgl", StringComparison.OrdinalIgnoreCase) Then
                            ' Any value other than "True", ignoring case, means not AGL.
                            ldResult.AGL = xmlAttrib.Value.Equals("True", StringComparison.OrdinalIgnoreCase)
                        End If
                        If xmlAttrib.Name.Equals("imageComplexity", StringComparison.OrdinalIgnoreCase) Then
                            ldResult.Complexity = xmlAttrib.Value
                        End If
                    Next
                End If
            End If
        Next

        Return ldResult
    End Function
    Private Function MakeXML_Scenery(ByVal ld As LightData, ByVal sGuid As String, ByVal ffsver As Integer) As String
        Dim xmlLight As String = "<SceneryObject" & vbCrLf & _
                        "  lat=""" & CStr(ld.Lat) & """" & vbCrLf & _
                        "  lon=""" & CStr(ld.Lon) & """" & vbCrLf & _
                        "  alt=""" & ld.Elev & """" & vbCrLf & _
                        "  altitudeIsAgl=""" & ld.AGL.ToString.ToUpper & """" & vbCrLf & _
                        "  pitch=""0.0""" & vbCrLf & _
                        "  bank=""0.0""" & vbCrLf & _
                        "  heading=""" & ld.Hdg & """" & vbCrLf & _
                        "  imageComplexity=""" & ld.Complexity & """>" & vbCrLf
        If Not ffsver = 0 Then
            xmlLight &= "  <NoAutogenSuppression/>" & vbCrLf & _
                        "  <NoCrash/>" & vbCrLf & _
                        "  <NoShadow/>" & vbCrLf
        End If
        xmlLight &= "  <LibraryObject name=""" & sGuid & """ scale=""1.0"" />" & vbCrLf
        xmlLight &= "</SceneryObject>"

        Return xmlLight
    End Function
    ''' <summary>
    ''' Builds one SimObject element: a Placement and a Model whose SimTitle matches the title
    ''' SaveSimObject writes to Sim.cfg. ConditionalVisibility, Flash and PAPI_VASI children follow
    ''' the model type. It returns an empty string, after a message, when no ID is set.
    ''' </summary>
    Private Function MakeXML_SimObjects(ByVal sSimObject_Name As String, ByRef Model As Model, ByRef ld As LightData) As String
        Dim Strobe_Duration_On As Integer   'Milliseconds
        Dim Strobe_Cycle As Integer         'Milliseconds
        Dim Strobes As Integer
        Dim SeqNum As Integer
        Dim i As Integer
        Dim Elev As Single
        Dim xmlSimObjects As String = ""

        If Not sSimObjects_ID = "" Then
            'Defining a SimObject
            If ld.Elev.EndsWith("M", StringComparison.OrdinalIgnoreCase) Then
                ' An "M" suffix means metres. Single.Parse reads the number with the current
                ' culture.
                Elev = Single.Parse(ld.Elev.Substring(0, ld.Elev.Length - 1))
            ElseIf ld.Elev.EndsWith("F", StringComparison.OrdinalIgnoreCase) Then
                ' An "F" suffix means feet, converted to metres. For example, "10F" gives 3.04801.
                Elev = Single.Parse(ld.Elev.Substring(0, ld.Elev.Length - 1)) * 0.304801F
            Else
                Elev = Single.Parse(ld.Elev)
            End If
            xmlSimObjects = "  <SimObject Name=""" & sSimObjects_ID & "_" & sSimObject_Name & """>" & vbCrLf & _
                            "    <Placement Lat=""" & ld.Lat.ToString & """ Lon=""" & ld.Lon.ToString & """ Alt=""" & Elev.ToString & """ AGL=""" & ld.AGL.ToString & """ Hdg=""" & ld.Hdg & """/>" & vbCrLf

            xmlSimObjects = xmlSimObjects & _
                            "    <Model SimTitle=""" & sSimObjects_ID & "_" & Model.MdlName & "_Light"" Type=""" & A_TYPE_STRING(Model.Type) & """>" & vbCrLf & _
                            "      <ConditionalVisibility"

            ' Type 1 only carries PCL visibility.
            If Model.Type = 1 Then      '*5 P3D-only
                xmlSimObjects = xmlSimObjects & " PCL=""" & Model.PCL.ToString & """/>" & vbCrLf
            Else
                If Model.Type = 2 Then
                    ' Type 2 always uses a horizontal spread of 180. Other types use their own
                    ' spread.
                    i = 180
                Else
                    i = Model.Spread_H
                End If
                xmlSimObjects = xmlSimObjects & " Heading=""" & Model.Heading.ToString & """ Spread_H=""" & i.ToString & """ Spread_V=""" & Model.Spread_V.ToString & """ Range=""" & Model.Range_NM.ToString & """ PCL=""" & Model.PCL.ToString & """/>" & vbCrLf
                If Model.Type = 6 Or Model.Type = 7 Then
                    'Strobe on/off data
                    '<Flash Duration_Seq="500" Flashes="2" Duration_Flash="300" SeqNum="9"/>
                    Strobe_Cycle = 500
                    ' The 500 ms cycle is split by the flash count. For example, 2 flashes give
                    ' 250 ms each.
                    Strobes = Model.Strobe_Flashes
                    Strobe_Duration_On = Strobe_Cycle \ Strobes
                    ' Sequence and seed are both 1-based and wrap at 24. For example, sequence 3
                    ' with seed 1 gives 2, and sequence 24 with seed 2 gives 0.
                    SeqNum = (Model.Strobe_Sequence - 1 + (Model.Start_Seed - 1)) Mod 24
                ElseIf Model.Type = 9 Or Model.Type = 10 Then
                    '<Flash Duration_Seq="2000" Flashes="2" Duration_Flash="500" SeqNum="2"/>
                    Strobe_Cycle = Model.Beacon_Period
                    Strobes = Model.Beacon_Strobes
                    ' Seconds to milliseconds. For example, 0.5 gives 500.
                    Strobe_Duration_On = CInt(Model.Beacon_On_Sec * 1000)     'Convert to milliseconds
                    SeqNum = Model.Start_Seed
                Else
                    If Model.Type = 8 Then
                        'OBSTACLEs always flash at 1Hz (500ms on, 500ms off)
                        Strobe_Cycle = 1000
                        ' Type 8 gets a fixed single 500 ms flash every 1000 ms.
                        Strobes = 1
                        Strobe_Duration_On = 500
                        SeqNum = 1
                    Else
                        ' Other types write no Flash element.
                        Strobes = 0
                    End If
                End If
                ' Beacons (types 9 and 10) write a Flash element even with zero strobes.
                If Strobes > 0 Or Model.Type = 9 Or Model.Type = 10 Then
                    xmlSimObjects = xmlSimObjects & _
                            "      <Flash Duration_Seq=""" & Strobe_Cycle.ToString & """ Flashes=""" & Strobes.ToString & """ Duration_Flash=""" & Strobe_Duration_On.ToString & """ SeqNum=""" & SeqNum.ToString & """/>" & vbCrLf
                End If
                ' Types 4 and 5 add the slope and the name of the model's light type.
                If Model.Type = 4 Or Model.Type = 5 Then
                    'PAPI_VASI
                    xmlSimObjects = xmlSimObjects & _
                            "      <PAPI_VASI Slope=""" & Model.Slope.ToString & _
                            """ Type=""" & listLights(Model.LightTypeIndex).Name & """/>" & vbCrLf
                End If
            End If

            xmlSimObjects = xmlSimObjects & _
                            "    </Model>" & vbCrLf & _
                            "  </SimObject>"
        Else
            ' Without an ID no SimObject can be named, so the empty string is returned.
            MsgBox("You must specify a Project ID for these lights in P3D v2 or later")
        End If

        Return xmlSimObjects
    End Function
    ''' <summary>
    ''' Stages a light model as a SimObject. It copies the .mdl into SimObjects\Model.&lt;name&gt;,
    ''' writes a model.cfg naming it, and adds a numbered fltsim section. For example, a first call
    ''' with Edge_Light.mdl gives Model.Edge_Light and [fltsim.0] titled &lt;ID&gt;_Edge_Light.
    ''' </summary>
    Private Function SaveSimObject(ByVal sPath_Mdl As String, ByVal listSimCfg As List(Of String)) As Boolean
        Dim bErrs As Boolean = False
        Dim sPath_Temp_2 As String
        Dim sSimObject_Name As String = Path.GetFileNameWithoutExtension(sPath_Mdl)

        sPath_Temp_2 = sPath_LibraryFolder & "\" & "AFLT for P3D" & "\SimObjects\Model." & sSimObject_Name

        ' OrElse skips writing model.cfg when the copy fails. Either failure returns False.
        bErrs = CopyFileToFolder(sPath_Mdl, sPath_Temp_2, True) <= 0 OrElse _
                Not WriteTextFile(sPath_Temp_2 & "\model.cfg", "[models]" & vbCrLf & "normal=" & sSimObject_Name)


        If Not bErrs Then
            ' The list is passed by value, but List is a reference type, so the section is added
            ' to the caller's Sim.cfg lines. The counter only advances on success.
            listSimCfg.Add("[fltsim." & nFltsim.ToString & "]" & vbCrLf & "  title=" & sSimObjects_ID & "_" & sSimObject_Name & vbCrLf & "  model=" & sSimObject_Name & vbCrLf & "  texture=")
            nFltsim += 1
        End If

        Return Not bErrs
    End Function
    ''' <summary>
    ''' btnGo is enabled by EnableControls only when a version, a save path and something to compile
    ''' exist.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGo.Click
        SaveLibrary()
    End Sub
End Class
