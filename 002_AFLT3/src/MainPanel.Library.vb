' Lays out the strobe, beacon, colour, orientation, visibility and LOD group boxes from the font
' height and a margin. It keeps every control's Enabled state in step with the loaded library and
' the current light settings, and it loads a library folder when one is chosen. Each event handler
' first updates shared form fields such as sPath_LibraryFolder, sPCL_Trigger or nAirport_Opens,
' then calls EnableControls so the buttons follow. GetFolder_Library saves the old library, checks
' or creates the new folder's Lights, INI and Arrays subfolders, rewrites legacy INI keys, fills
' the element list and replays Library.ini. The Configure_ routines position each control from the
' widths of its left or right neighbour, so those widths must already be set.
Option Explicit On
Option Strict On


Imports System.IO


Partial Public Class MainPanel
    Inherits Form

#Region "SUBROUTINES"

    ''' <summary>
    ''' Places one row at y = FontHeight, left to right, each control starting at its left
    ''' neighbour's right edge plus a fraction of nMargin. Labels drop by lbl_tb and combo boxes
    ''' rise 2 pixels so the text lines up. With nMargin 40 the gaps are 5 between a label and its
    ''' box, 20 before lblSeq_Of and 10 between radio buttons.
    ''' </summary>
    Private Sub Configure_Strobe(ByVal nMargin As Integer, ByVal lbl_tb As Integer)
        'For Strobes & Beacons
        Dim n_tbHeight As Integer = FontHeight

        lblSequence.Location = New Point(nMargin \ 4, n_tbHeight + 2)
        cbSequence.Location = New Point(lblSequence.Location.X + lblSequence.Width + (nMargin \ 8), n_tbHeight - 2)

        lblSeq_Of.Location = New Point(cbSequence.Location.X + cbSequence.Width + (nMargin \ 2), n_tbHeight + lbl_tb)

        rbStrobes_8.Location = New Point(lblSeq_Of.Location.X + lblSeq_Of.Width + (nMargin \ 4), n_tbHeight)
        rbStrobes_16.Location = New Point(rbStrobes_8.Location.X + rbStrobes_8.Width + (nMargin \ 4), n_tbHeight)
        rbStrobes_24.Location = New Point(rbStrobes_16.Location.X + rbStrobes_16.Width + (nMargin \ 4), n_tbHeight)

        ' The check box is anchored to the group's right edge first, because the seed pair below
        ' is centred in the space between the last radio button and this box.
        chkStrobe_LimitVis.Location = New Point(gbStrobe.Width - chkStrobe_LimitVis.Width - (nMargin \ 2), n_tbHeight + lbl_tb)

        Dim nRB As Integer = rbStrobes_24.Location.X + rbStrobes_24.Width
        ' Example: nRB 300, check box at 500, label 40, combo 60, nMargin 40 gives free space
        ' 500-300-40-60-5 = 95 and half of it 47, so the label sits at 347. A negative gap pushes
        ' the pair left over the radio buttons.
        lblSeed_Strobe.Location = New Point(nRB + ((chkStrobe_LimitVis.Location.X - nRB - lblSeed_Strobe.Width - cbSeed_Strobe.Width - (nMargin \ 8)) \ 2), n_tbHeight)
        cbSeed_Strobe.Location = New Point(lblSeed_Strobe.Location.X + lblSeed_Strobe.Width + (nMargin \ 8), n_tbHeight - 2)

    End Sub
    Private Sub Configure_Beacon(ByVal nMargin As Integer, ByVal lbl_tb As Integer)

        ' nMinor splits the group's leftover width, after the four label/box pairs and one
        ' nMargin, into three equal gaps between the pairs. Example: group 600, controls 460,
        ' margin 40 gives (600-500)\3 = 33. Integer division drops the remainder, and a result
        ' below zero makes the pairs overlap.
        Dim nMinor As Integer = (gbBeacon.Width - (lblBeacon_Period.Width + tbBeacon_Period.Width + lblBeacon_On_Sec.Width + tbBeacon_On_Sec.Width + lblBeacon_Strobes.Width + tbBeacon_Strobes.Width + lblSeed_Beacon.Width + cbSeed_Beacon.Width + nMargin)) \ 3

        Dim n_tbHeight As Integer = FontHeight

        lblBeacon_Period.Location = New Point(nMargin \ 4, n_tbHeight + lbl_tb)
        tbBeacon_Period.Location = New Point(lblBeacon_Period.Location.X + lblBeacon_Period.Width + (nMargin \ 8), n_tbHeight)

        lblBeacon_On_Sec.Location = New Point(tbBeacon_Period.Location.X + tbBeacon_Period.Width + nMinor, n_tbHeight + lbl_tb)
        tbBeacon_On_Sec.Location = New Point(lblBeacon_On_Sec.Location.X + lblBeacon_On_Sec.Width + (nMargin \ 8), n_tbHeight)
        lblBeacon_Strobes.Location = New Point(tbBeacon_On_Sec.Location.X + tbBeacon_On_Sec.Width + nMinor, n_tbHeight + lbl_tb)
        tbBeacon_Strobes.Location = New Point(lblBeacon_Strobes.Location.X + lblBeacon_Strobes.Width + (nMargin \ 8), n_tbHeight)

        lblSeed_Beacon.Location = New Point(tbBeacon_Strobes.Location.X + tbBeacon_Strobes.Width + nMinor, n_tbHeight + lbl_tb)
        cbSeed_Beacon.Location = New Point(lblSeed_Beacon.Location.X + lblSeed_Beacon.Width + (nMargin \ 8), n_tbHeight - 2)

    End Sub

    ''' <summary>
    ''' Sizes both colour boxes to the widest item of cbColor_Front, measured with the form font on
    ''' ds, plus 10 pixels. It then fixes the group height at three font heights and sets the group
    ''' width from its last control, so the group grows to fit its contents.
    ''' </summary>
    Private Sub Configure_gbColor(ByVal nMargin As Integer, ByVal lbl_tb As Integer, ByVal ds As Graphics)

        Dim n As Integer = 0
        For Each o As Object In cbColor_Front.Items
            ' If cbColor_Front has no items, n stays 0 and both boxes become 10 pixels wide.
            n = Math.Max(n, CInt(ds.MeasureString(o.ToString, Me.Font).Width))
        Next
        cbColor_Front.Width = n + 10
        cbColor_Back.Width = n + 10

        gbColor.Height = FontHeight * 3
        ' Centres the boxes vertically. With FontHeight 15 the group is 45 high and n_tbVert =
        ' (45-15)\2 - 1 = 14.
        Dim n_tbVert As Integer = (gbColor.Height - FontHeight) \ 2 - 1

        lblColor_Front.Location = New Point(nMargin \ 4, n_tbVert + lbl_tb)
        cbColor_Front.Location = New Point(lblColor_Front.Location.X + lblColor_Front.Width + (nMargin \ 4), n_tbVert)

        lblColor_Back.Location = New Point(cbColor_Front.Location.X + cbColor_Front.Width + (nMargin \ 2), n_tbVert + lbl_tb)
        cbColor_Back.Location = New Point(lblColor_Back.Location.X + lblColor_Back.Width + (nMargin \ 4), n_tbVert)

        gbColor.Width = cbColor_Back.Location.X + cbColor_Back.Width + (nMargin \ 4)

    End Sub

    ''' <summary>
    ''' The heading pair is left-aligned and the slope pair right-aligned against the group's
    ''' existing width. Each slope box is placed before its label because the label's X is taken
    ''' from the box's left edge.
    ''' </summary>
    Private Sub Configure_gbOrientation(ByVal nMargin As Integer, ByVal lbl_tb As Integer)

        Dim n_tbVert As Integer = (gbOrientation.Height - FontHeight) \ 2 - 1
        tbHeading.Width = FontHeight * 4
        tbSlope.Width = tbHeading.Width

        lblHeading.Location = New Point(nMargin \ 4, n_tbVert + lbl_tb)
        tbHeading.Location = New Point(lblHeading.Location.X + lblHeading.Width + (nMargin \ 4), n_tbVert)

        tbSlope.Location = New Point(gbOrientation.Width - tbSlope.Width - (nMargin \ 2), n_tbVert)
        lblSlope.Location = New Point(tbSlope.Location.X - lblSlope.Width - (nMargin \ 4), n_tbVert + lbl_tb)

    End Sub

    ''' <summary>
    ''' Uses the same left/right layout as orientation, with boxes three font heights wide. The left
    ''' label sits a fixed 2 pixels down, while the right label uses lbl_tb.
    ''' </summary>
    Private Sub Configure_gbVisibility(ByVal nMargin As Integer, ByVal lbl_tb As Integer)

        Dim n_tbVert As Integer = (gbVisLimits.Height - FontHeight) \ 2 - 1
        tbSpread_H.Width = FontHeight * 3
        tbSpread_V.Width = tbSpread_H.Width

        lblSpread_H.Location = New Point(nMargin \ 4, n_tbVert + 2)
        tbSpread_H.Location = New Point(lblSpread_H.Location.X + lblSpread_H.Width + (nMargin \ 4), n_tbVert)

        tbSpread_V.Location = New Point(gbVisLimits.Width - tbSpread_V.Width - (nMargin \ 2), n_tbVert)
        lblSpread_V.Location = New Point(tbSpread_V.Location.X - lblSpread_V.Width - (nMargin \ 4), n_tbVert + lbl_tb)

    End Sub

    ''' <summary>
    ''' The min and max pairs flow from the left with a full nMargin between them, and the range
    ''' pair is right-aligned. In a narrow group the range pair overlaps the max pair.
    ''' </summary>
    Private Sub Configure_gbLOD(ByVal nMargin As Integer, ByVal lbl_tb As Integer)

        Dim n_tbVert As Integer = (gbLOD.Height - FontHeight) \ 2 - 1
        tbLOD_Size_Min.Width = FontHeight * 4
        tbLOD_Size_Max.Width = tbLOD_Size_Min.Width
        tbLOD_Range.Width = tbLOD_Size_Min.Width

        lblLOD_Size_Min.Location = New Point(nMargin \ 4, n_tbVert + 2)
        tbLOD_Size_Min.Location = New Point(lblLOD_Size_Min.Location.X + lblLOD_Size_Min.Width + (nMargin \ 4), n_tbVert)

        lblLOD_Size_Max.Location = New Point(tbLOD_Size_Min.Location.X + tbLOD_Size_Min.Width + nMargin, n_tbVert + lbl_tb)
        tbLOD_Size_Max.Location = New Point(lblLOD_Size_Max.Location.X + lblLOD_Size_Max.Width + (nMargin \ 4), n_tbVert)

        tbLOD_Range.Location = New Point(gbLOD.Width - tbLOD_Range.Width - (nMargin \ 2), n_tbVert)
        lblLOD_Range.Location = New Point(tbLOD_Range.Location.X - lblLOD_Range.Width - (nMargin \ 4), n_tbVert + lbl_tb)

    End Sub

    ''' <summary>
    ''' Only sets Enabled properties, reading shared fields and current control text. Any handler
    ''' can therefore call it after a change and the whole form is brought up to date.
    ''' </summary>
    Private Sub EnableControls()

        Dim b As Boolean

        ' An empty path disables every library control. This is the state before any folder is
        ' chosen and after a missing folder has been dropped.
        Dim bLibrary As Boolean = (sPath_LibraryFolder <> "")
        btnMakeArray.Enabled = bLibrary
        btnMakeLibrary.Enabled = bLibrary

        btnElement_New.Enabled = bLibrary
        btnElement_Edit.Enabled = bLibrary
        cbElement.Enabled = bLibrary
        chkLightOnly.Enabled = bLibrary

        lblGuid.Enabled = bLibrary
        tbGuid.Enabled = bLibrary
        gbGuid.Enabled = bLibrary
        lblType_Light.Enabled = bLibrary
        cbType_Light.Enabled = bLibrary

        b = (cbElement.Text <> "")
        lblLOD.Enabled = b
        gbLOD.Enabled = b

        lblColor.Enabled = bEnable_Color_Front
        lblColor_Front.Enabled = bEnable_Color_Front
        cbColor_Front.Enabled = bEnable_Color_Front
        lblColor_Back.Enabled = bEnable_Color_Back
        cbColor_Back.Enabled = bEnable_Color_Back

        ' Bulb count applies to front-coloured, strobe or beacon lights, and never while the
        ' effect option is checked.
        b = ((bEnable_Color_Front Or bType_Strobe Or bType_Beacon) And Not rbUse_Effect.Checked)
        lblQtyBulbs.Enabled = b
        tbQtyBulbs.Enabled = b

        lblHeading.Enabled = bEnable_Heading
        tbHeading.Enabled = bEnable_Heading
        lblSlope.Enabled = bEnable_Slope
        tbSlope.Enabled = bEnable_Slope

        gbStrobe.Enabled = bEnable_Strobe
        lblStrobe.Enabled = bEnable_Strobe

        ' On-time depends on the period box's text being non-empty, not on the parsed
        ' nBeacon_Period.
        b = (tbBeacon_Period.Text <> "")
        lblBeacon_On_Sec.Enabled = b
        tbBeacon_On_Sec.Enabled = b

        gbOrientation.Enabled = (bEnable_Heading Or bEnable_Slope)
        lblOrientation.Enabled = gbOrientation.Enabled

        lblVisLimits.Enabled = bEnable_Visibility
        gbVisLimits.Enabled = bEnable_Visibility
        lblSpread_V.Enabled = bEnable_Spread_V
        tbSpread_V.Enabled = bEnable_Spread_V

        b = (cbPCL_Trigger.Text <> "")
        lblPCL_Value.Enabled = b
        tbPCL_Value.Enabled = b
        lblPCL_AutoOff.Enabled = b
        tbPCL_AutoOff.Enabled = b

        b = Not chkOpHours_24.Checked
        lblOpHours_UTCOffset.Enabled = b
        tbOpHours_UTCOffset.Enabled = b
        lblOpHours_From.Enabled = b
        tbOpHours_From.Enabled = b
        lblOpHours_To.Enabled = b
        tbOpHours_To.Enabled = b

        ' Kill-shadow is offered only when the output is not light-only.
        b = (sPath_LibraryFolder <> "" And Not bLightOnly)
        chkKillShadow.Enabled = b

        ' Each group's fields are required only while that group is enabled. For example, with
        ' bEnable_Strobe False an empty sequence still passes through Not bEnable_Strobe. A beacon
        ' needs a period above 0, an on-time above 0 and a strobe count of 0 or more. And/Or
        ' evaluate every term, and all terms are plain reads.
        btnGo.Enabled = (sPath_LibraryFolder <> "" And sName_Element <> "" And cbType_Light.SelectedIndex >= 0 And
        ((cbSequence.Text <> "" And cbSeed_Strobe.Text <> "") Or Not bEnable_Strobe) And
        (sColor_Front <> "" Or Not bEnable_Color_Front) And
        (sColor_Back <> "" Or Not bEnable_Color_Back) And
        (tbHeading.Text <> "" Or Not bEnable_Heading) And
        (nSlope >= 0.0F Or Not bEnable_Slope) And
        (Not bType_Beacon Or (nBeacon_Period > 0 And nBeacon_On_Sec > 0.0F And nBeacon_Strobes >= 0 And cbSeed_Beacon.Text <> "")))

    End Sub

    ''' <summary>
    ''' Opens the window for whichever mode button was clicked, then refreshes the enabled states.
    ''' </summary>
    Private Sub Mode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMakeArray.Click, btnMakeLibrary.Click

        If sender Is btnMakeLibrary Then
            MakeLibrary.Open()

        ElseIf sender Is btnMakeArray Then
            MakeArray.Open()

        End If
        EnableControls()
    End Sub


    ''' <summary>
    ''' Enter moves focus to the Select button, which takes focus away from the box and runs any
    ''' LostFocus handler it has. For cbPath_Library, that is what commits a typed path.
    ''' </summary>
    Private Sub tb_KeyDown_Library(ByVal sender As Object, ByVal e As KeyEventArgs _
    ) Handles cbPath_Library.KeyDown, tbPCL_AutoOff.KeyDown, tbPCL_Value.KeyDown, _
    tbOpHours_UTCOffset.KeyDown, tbOpHours_To.KeyDown, tbOpHours_From.KeyDown, _
    tbSimObjects_ID.KeyDown, tbPath_SceneryFolder.KeyDown, tbYBias_Wigwag.KeyDown, _
    tbYBias_PAPI_VASI.KeyDown, tbYBias_Approach.KeyDown

        If e.KeyCode = Keys.Enter Then
            btnSelect_Library.Focus()
        End If
        EnableControls()
    End Sub

    ''' <summary>
    ''' Order matters: the old library is saved, the new path is resolved, the MakeLibrary dialog is
    ''' closed, and the folder is checked or built. Then the scenery slots are reset, legacy INI
    ''' files rewritten, elements listed, Library.ini applied and scenery paths rebuilt.
    ''' </summary>
    Private Sub GetFolder_Library(ByVal sender As System.Object, ByVal e As System.EventArgs _
    ) Handles btnSelect_Library.Click, cbPath_Library.TextChanged

        Dim d As New FolderBrowserDialog
        Dim asLines As New List(Of String)
        Dim sINI_Lib As String
        Dim nLine As Integer
        Dim bIgnore As Boolean
        Dim nIndex As Integer
        Dim sIllum As String
        Dim sShadow As String
        Dim sName As String
        '----------------------------------------------------------------

        ' A path being typed into the box is taken when the box is left (Enter leaves it too), not
        ' key by key; a path picked from the list is taken at once.
        If sender Is cbPath_Library AndAlso cbPath_Library.Focused AndAlso cbPath_Library.FindStringExact(cbPath_Library.Text) < 0 Then Exit Sub

        ' Select saves before its dialog, since the box and the path change together after it.
        If (sPath_LibraryFolder <> "") And (sender Is btnSelect_Library Or sPath_LibraryFolder.Equals(cbPath_Library.Text) = False) Then
            ' These run while sPath_LibraryFolder still holds the folder being left.
            SaveGuidsUsed()
            SaveLibraryINI()
        End If

        If sender Is btnSelect_Library Then
            If (sPath_LibraryFolder <> "") Then
                ' The dialog starts in the parent of the current library, so a sibling folder is
                ' one click away.
                d.SelectedPath = Path.GetDirectoryName(sPath_LibraryFolder)
            End If
            d.ShowNewFolderButton = True
            If d.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' On Cancel the old path stays, and it is put back at the top of the history and
                ' reloaded below.
                sPath_LibraryFolder = d.SelectedPath
            End If
            d.Dispose()

            ' The path is pushed onto the top of the history. The loop removes only the first
            ' older entry that matches it exactly, case included; the later loop also drops
            ' entries that differ only in case.
            cbPath_Library.Items.Insert(0, sPath_LibraryFolder)

            For nLine = 1 To cbPath_Library.Items.Count - 1
                If cbPath_Library.Items(nLine).Equals(cbPath_Library.Items(0).ToString) = True Then
                    cbPath_Library.Items.RemoveAt(nLine)
                    Exit For
                End If
            Next

            ' Assigning Text can raise TextChanged and re-enter this handler with the box as
            ' sender. In that call the path already equals the box text, so nothing is saved
            ' twice.
            cbPath_Library.Text = sPath_LibraryFolder
        Else
            sPath_LibraryFolder = cbPath_Library.Text
        End If

        MakeLibrary.CloseDialog()

        ' The rest runs only for a folder that exists; a missing folder goes to the Else branch at
        ' the end.
        If Files_General_IO.FolderExists(sPath_LibraryFolder, False) = True Then

            sPath_Lights = sPath_LibraryFolder & "\Lights"
            sPath_Lights_INI = sPath_LibraryFolder & "\INI"
            sPath_Arrays = sPath_LibraryFolder & "\Arrays"

            ' An empty folder becomes a new library at once. A non-empty folder that lacks any of
            ' the three subfolders needs the user's confirmation first.
            If My.Computer.FileSystem.GetDirectories(sPath_LibraryFolder).Count = 0 And
            My.Computer.FileSystem.GetFiles(sPath_LibraryFolder).Count = 0 Then
                Files_General_IO.CreateFolder(sPath_Lights, False)
                Files_General_IO.CreateFolder(sPath_Lights_INI, False)
                Files_General_IO.CreateFolder(sPath_Arrays, False)
            Else
                If (Files_General_IO.FolderExists(sPath_Lights, False) = False Or
                Files_General_IO.FolderExists(sPath_Lights_INI, False) = False Or
                Files_General_IO.FolderExists(sPath_Arrays, False) = False) Then
                    If MsgBox("This does not appear to be a library folder.  Use it anyway?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Files_General_IO.CreateFolder(sPath_Lights, False)
                        Files_General_IO.CreateFolder(sPath_Lights_INI, False)
                        Files_General_IO.CreateFolder(sPath_Arrays, False)
                    Else
                        cbPath_Library.Text = ""
                        ' Clearing sPath_Lights_INI skips the whole loading block below.
                        sPath_Lights_INI = ""
                    End If
                End If
            End If

            Dim sPath_AddOn_P3D As String = Application.StartupPath & "\AFLT for P3D"
            Files_General_IO.CreateFolder(sPath_AddOn_P3D, False)

            'Clear Scenery Folders----------------------------------------------------------
            bIgnore = False
            ' Save flags and scenery save paths for every index 0 to FSVER_TOP are reset so
            ' nothing carries over from the previous library. Library.ini and the scenery folder
            ' refill them below.
            For nIndex = 0 To FSVER_TOP
                bSaveArray(nIndex) = False
                sPath_Scenery_Save(nIndex) = ""
            Next
            '--------------------------------------------------------------------------------
            If sPath_Lights_INI <> "" Then

                ' The current text goes to the top unless it is already there. The backward loop
                ' then removes later entries equal to it ignoring case; going backwards keeps
                ' RemoveAt from shifting indices not yet visited. SelectedIndex 0 then selects the
                ' current path.
                If cbPath_Library.Items.Count = 0 OrElse cbPath_Library.Text.Equals(cbPath_Library.Items(0).ToString) = False Then
                    cbPath_Library.Items.Insert(0, cbPath_Library.Text)
                End If
                For nIndex = cbPath_Library.Items.Count - 1 To 1 Step -1
                    If cbPath_Library.Text.Equals(cbPath_Library.Items(nIndex).ToString, StringComparison.OrdinalIgnoreCase) = True Then cbPath_Library.Items.RemoveAt(nIndex)
                Next
                cbPath_Library.SelectedIndex = 0

                ' Clearing these boxes, when they held text, runs their TextChanged handlers,
                ' which also reset sSimObjects_ID, sPath_SceneryFolder and every scenery save
                ' slot.
                tbPath_SceneryFolder.Text = ""
                tbSimObjects_ID.Text = ""
                ' Every file in the INI folder is scanned here, with no extension filter. Lines
                ' are walked backwards so RemoveAt is safe, and a file with any legacy key is
                ' rewritten.
                For Each sINI_Lib In My.Computer.FileSystem.GetFiles(sPath_Lights_INI, FileIO.SearchOption.SearchTopLevelOnly)
                    asLines.Clear()
                    If Files_Text.ReadTextFile_List(sINI_Lib, asLines) > 0 Then
                        sIllum = "" : sShadow = "" : bIgnore = False
                        For nLine = asLines.Count - 1 To 0 Step -1
                            If asLines.Item(nLine).StartsWith("Base Model for DX9=") = True Then
                                sIllum = asLines(nLine).Substring(asLines(nLine).IndexOf("=") + 1).Trim
                                asLines.RemoveAt(nLine)
                                bIgnore = True
                            ElseIf asLines.Item(nLine).StartsWith("Base Model for DX10+=") = True Then
                                If sIllum = "" Then
                                    sIllum = asLines(nLine).Substring(asLines(nLine).IndexOf("=") + 1).Trim
                                End If
                                asLines.RemoveAt(nLine)
                                bIgnore = True
                            ElseIf asLines.Item(nLine).StartsWith("Kill Shadow for DX9=") = True Then
                                sShadow = asLines(nLine).Substring(asLines(nLine).IndexOf("=") + 1).Trim
                                asLines.RemoveAt(nLine)
                                bIgnore = True
                            ElseIf asLines.Item(nLine).StartsWith("Kill Shadow for DX10+=") = True Then
                                If sShadow.Equals("False", StringComparison.OrdinalIgnoreCase) = True Then
                                    sShadow = asLines(nLine).Substring(asLines(nLine).IndexOf("=") + 1).Trim
                                End If
                                asLines.RemoveAt(nLine)
                                bIgnore = True
                            End If
                        Next

                        If bIgnore = True Then
                            ' Both new keys go into one list item joined by vbCrLf. Only the bare
                            ' file name is kept, so a value ending in "\light.mdl" becomes
                            ' "light". A missing shadow key leaves "Kill Shadow=" empty.
                            asLines.Add("Base Model Name=" & Path.GetFileNameWithoutExtension(sIllum) & vbCrLf &
                                      "Kill Shadow=" & sShadow)
                            Files_Text.WriteTextFile_List(sINI_Lib, asLines)
                        End If
                    End If

                Next sINI_Lib

                sPath_Array_Last = ""
                asLines.Clear() : cbElement.Items.Clear()
                ' Element names are the *.ini file names without extension, in the order the file
                ' system returns them.
                For Each sINI_Lib In My.Computer.FileSystem.GetFiles(sPath_Lights_INI, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
                    sName = Path.GetFileNameWithoutExtension(sINI_Lib)
                    cbElement.Items.Add(Path.GetFileNameWithoutExtension(sINI_Lib))
                Next sINI_Lib

                ' asLines was cleared above, so it holds only Library.ini. Save-array flags come
                ' from lines starting "Save Array to ", then every line goes to InitializeLibrary.
                ' DoEvents keeps the window responsive but lets other events run mid-load.
                If Files_Text.ReadTextFile_List(sPath_LibraryFolder & "\Library.ini", asLines) > 0 Then
                    'GET Save Array Data------------------------------------------------------
                    GetIni_FSVerItem(asLines, "Save Array to ", "", bSaveArray)

                    For Each s_LibrEntry As String In asLines
                        InitializeLibrary(s_LibrEntry)
                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If
                ' Called directly because the scenery box may not have changed and so raised no
                ' TextChanged, yet the save slots were reset above.
                tbSceneryFolderName_LostFocus(Nothing, Nothing)
            End If
        Else
            If sPath_LibraryFolder <> "" Then
                ' sINI_Lib is reused to keep the missing path for the message. If the path was
                ' already empty, the library is unloaded without any message.
                sINI_Lib = sPath_LibraryFolder
                sPath_LibraryFolder = "" : cbPath_Library.Text = "" : cbPath_Library.SelectedIndex = -1
                ' Mono keeps the text last matched to a list item and raises TextChanged only when it
                ' changes, so the library loaded before would not load again; it is cleared as well.
                GetType(Control).GetField("text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.SetValue(cbPath_Library, "")
                MsgBox("Library folder """ & sINI_Lib & """ does not exist")
            End If
        End If

        EnableControls()
    End Sub

    Private Sub cbPath_Library_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPath_Library.LostFocus
        ' Leaving the box with text different from the loaded library loads it. Passing Nothing as
        ' sender skips the typing guard and takes the path from the box.
        If Not cbPath_Library.Text.Equals(sPath_LibraryFolder) Then GetFolder_Library(Nothing, e)
    End Sub

    Private Sub tbSimobjects_ID_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbSimObjects_ID.TextChanged
        ' Setting Text again raises TextChanged once more. The text is already uppercase by then,
        ' so it does not loop.
        ' The caret stays where the user is typing.
        Dim nCaret As Integer = tbSimObjects_ID.SelectionStart
        tbSimObjects_ID.Text = tbSimObjects_ID.Text.ToUpper
        tbSimObjects_ID.SelectionStart = nCaret
        ' The stored ID is always the uppercased text.
        sSimObjects_ID = tbSimObjects_ID.Text
        EnableControls()
    End Sub

    ''' <summary>
    ''' For each index with an install path in sPathFS, the save slot is built as follows: the typed
    ''' folder if it is rooted, else that install's "Addon Scenery" plus the folder, with "\scenery"
    ''' appended unless the name already ends in "scenery". Example: install D:\Sim and typed KXYZ
    ''' give D:\Sim\Addon Scenery\KXYZ\scenery. A slot is kept only if the folder exists, and empty
    ''' text clears all slots.
    ''' </summary>
    Private Sub tbSceneryFolderName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbPath_SceneryFolder.TextChanged
        sPath_SceneryFolder = tbPath_SceneryFolder.Text
        Dim sFolder As String
        For nIndex As Integer = 0 To FSVER_TOP
            If (sPathFS(nIndex) <> "") And (sPath_SceneryFolder <> "") Then
                sFolder = tbPath_SceneryFolder.Text
                If Path.IsPathRooted(sPath_SceneryFolder) = False Then
                    sFolder = sPathFS(nIndex) & "\Addon Scenery\" & sPath_SceneryFolder
                End If
                If sFolder.EndsWith("scenery", StringComparison.OrdinalIgnoreCase) = False Then
                    sFolder = sFolder & "\scenery"
                End If
                If Files_General_IO.FolderExists(sFolder, False) = False Then
                    sFolder = ""
                End If
            Else
                sFolder = ""
            End If
            sPath_Scenery_Save(nIndex) = sFolder
        Next
    End Sub

    Private Sub cbPCL_Trigger_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles cbPCL_Trigger.SelectedIndexChanged
        ' Stored trimmed. EnableControls decides from the box text, so any trigger text enables
        ' the value and auto-off fields.
        sPCL_Trigger = cbPCL_Trigger.Text.Trim
        EnableControls()
    End Sub

    Private Sub cbPCL_Trigger_LostFocus(ByVal sender As Object, ByVal e As EventArgs) _
    Handles cbPCL_Trigger.LostFocus
        Dim nTrigger As Integer
        Dim bError As Boolean = False
        Dim s As String

        ' The check uses sPCL_Trigger, set only by SelectedIndexChanged. An empty value or one of
        ' the five named triggers passes as it is; anything else must parse as hexadecimal, with
        ' an optional trailing h.
        If Not (sPCL_Trigger = "" OrElse sPCL_Trigger.Equals("ADF Frequency") OrElse sPCL_Trigger.Equals("COMM Frequency") OrElse
                sPCL_Trigger.Equals("NAV1 Frequency") OrElse sPCL_Trigger.Equals("NAV2 Frequency") OrElse sPCL_Trigger.Equals("Transponder Code")) Then
            Try
                s = sPCL_Trigger : If s.EndsWith("h", StringComparison.OrdinalIgnoreCase) = True Then s = s.Substring(0, s.Length - 1)
                ' HexNumber allows no sign, so -1 fails, and h alone leaves an empty string that
                ' fails too. Either case shows the message and returns focus to the box.
                nTrigger = Int32.Parse(s, System.Globalization.NumberStyles.HexNumber)
                ' A typed value is rewritten as at least four lowercase hex digits plus h, so 1A
                ' becomes 001ah. Values above FFFF keep all their digits.
                If cbPCL_Trigger.SelectedIndex < 0 Then cbPCL_Trigger.Text = nTrigger.ToString("x4") & "h"
            Catch ex As Exception
                MsgBox("Must be a valid positive 4-character hexadecimal number.", MsgBoxStyle.SystemModal)
                cbPCL_Trigger.Focus()
            End Try
        End If
        EnableControls()
    End Sub

    Private Sub tbPCL_Value_LostFocus(ByVal sender As Object, ByVal e As EventArgs) _
    Handles tbPCL_Value.LostFocus
        ' Stored exactly as typed, with no checking.
        sPCL_Value = tbPCL_Value.Text
        EnableControls()
    End Sub

    Private Sub chkOpHours_24_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs _
    ) Handles chkOpHours_24.CheckedChanged
        ' Checking the box sets opening to 0 and closing to 2359. Unchecking keeps those values
        ' until new times are entered.
        bAirport_24Hr = chkOpHours_24.Checked
        If bAirport_24Hr = True Then
            nAirport_Opens = 0
            nAirport_Closes = 2359
        End If
        EnableControls()
    End Sub

    Private Sub tbAirport_Operates_LostFocus(ByVal sender As Object, ByVal e As EventArgs _
    ) Handles tbOpHours_From.LostFocus, tbOpHours_To.LostFocus

        Dim nTime As Integer
        Dim sTime As String = ""
        Dim tb As TextBox = DirectCast(sender, TextBox)
        '----------------------------------------------------------------

        If tb.Text <> "" Then
            ' An empty box stores -1. A valid entry is replaced by the normalised text from
            ' ValidateUserEnteredTime and converted by TimeValue. An invalid one is marked with
            ' "*", which shows a message, returns focus to the box and leaves the stored time
            ' unchanged.
            sTime = Utilities.ValidateUserEnteredTime(tb.Text, True)
            If sTime <> "" Then
                tb.Text = sTime
                nTime = Utilities.TimeValue(sTime)
            Else
                sTime = "*"
            End If
        Else
            nTime = -1
        End If

        If sTime = "*" Then
            MsgBox("Invalid time entry")
            tb.Focus()
        Else
            ' The sender decides which field is set: the From box sets the opening time and the To
            ' box sets the closing time.
            If sender Is tbOpHours_From Then
                nAirport_Opens = nTime
            Else
                nAirport_Closes = nTime
            End If
        End If
        EnableControls()
    End Sub
#End Region

End Class
