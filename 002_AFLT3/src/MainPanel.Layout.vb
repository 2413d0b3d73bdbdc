' Loads one light element's settings from "key = value" lines into the form's controls and
' variables, collects the "Guid to Call" value of every light INI file into a single list, and
' lays out the dialog in code from font and control sizes. InitializeElement handles one line per
' call, so loading a whole element means calling it once for each line. ConfigureDialog walks down
' the form with a running Y offset and hands each group box to a Configure_ helper, which places
' the group's child controls relative to the group itself. The helpers read sizes that
' ConfigureDialog has just set, so the order of those calls matters.
Option Strict Off
Option Explicit On
Imports System.IO
Imports VB = Microsoft.VisualBasic
Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Private Sub InitializeElement(ByVal sLine As String)
        Dim i As Integer
        Dim n As Single

        Dim sLeft As String
        Dim sRight As String

        ' Splits only at the first "=", so a value may itself contain "=". A line with no "=" or
        ' starting with "=" gives i <= 0 and is ignored.
        i = sLine.IndexOf("=")

        If i > 0 Then
            ' extract element value
            sLeft = sLine.Substring(0, i).Trim
            sRight = sLine.Substring(i + 1).Trim
            ' Keys are compared exactly and case-sensitively. An unknown key falls through every
            ' branch and changes nothing.
            If sLeft.Equals("Use Effect") Then
                sUseEffect = sRight
                ' An empty value selects the BGL_LIGHT option instead of the effect option.
                If sUseEffect <> "" Then
                    rbUse_Effect.Checked = True
                Else
                    rbUse_BGL_LIGHT.Checked = True
                End If
            ElseIf sLeft.Equals("No. Bulbs") Then
                ' A value that fails to parse or is negative becomes 1, while zero is kept; for
                ' example "-2" shows as 1.
                If Not Int32.TryParse(sRight, nQtyBulbs) OrElse Not nQtyBulbs >= 0 Then nQtyBulbs = 1
                tbQtyBulbs.Text = nQtyBulbs.ToString
            ElseIf sLeft.Equals("Kill Shadow") Then
                chkKillShadow.Checked = sRight.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sLeft.Equals("Attach to Scenery") Then
                chkAttToScenery.Checked = sRight.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sLeft.Equals("All in One") Then
                chkAttToScenery.Checked = sRight.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sLeft.Equals("Light Only") Then
                chkLightOnly.Checked = sRight.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sLeft.Equals("Guid to Call") Then
                sGuid_Call = sRight
            ElseIf sLeft.Equals("Guid to Attach") Then
                sGuid_Attach = sRight
            ElseIf sLeft.Equals("Color_Front") Then
                cbColor_Front.Text = sRight
                sColor_Front = sRight
                sColor_Front_File = sRight
            ElseIf sLeft.Equals("Color_Back") Then
                cbColor_Back.Text = sRight
                sColor_Back = sRight
                sColor_Back_File = sRight
            ElseIf sLeft.Equals("Strobe Firing Sequence") Then
                ' i is reused as the parse target; TryParse sets it to 0 on failure, and the sign
                ' is dropped, so "-3" shows as "3".
                Int32.TryParse(sRight, i)
                cbSequence.Text = Math.Abs(i).ToString
            ElseIf sLeft.Equals("Total Strobe Flashes") Then
                ' Only the exact text "8" selects 8 flashes; any other value, including an empty
                ' one, selects 16.
                If sRight = "8" Then
                    rbStrobes_8.Checked = True
                Else
                    rbStrobes_16.Checked = True
                End If
            ElseIf sLeft.Equals("Strobe Seed") Or sLeft.Equals("Start Seed") Then
                Int32.TryParse(sRight, i)
                cbSeed_Strobe.Text = Math.Abs(i).ToString
                cbSeed_Beacon.Text = Math.Abs(i).ToString
            ElseIf sLeft.Equals("Beacon Period (sec.)") Then
                Int32.TryParse(sRight, i)
                tbBeacon_Period.Text = i.ToString
            ElseIf sLeft.Equals("Beacon On (sec.)") Then
                ' The "." in the file is replaced with sDecSep before parsing with the current
                ' culture's rules. A failed parse leaves n at 0, so the box shows "0".
                Single.TryParse(sRight.Replace(".", sDecSep), n)
                tbBeacon_On_Sec.Text = n.ToString
            ElseIf sLeft.Equals("Beacon Strobes/min.") Then
                Int32.TryParse(sRight, i)
                tbBeacon_Strobes.Text = i.ToString
            ElseIf sLeft.Equals("Base Model Name") Then
                sName_BaseModel = sRight
            ElseIf sLeft.Equals("Type") Then
                cbType_Light.Text = sRight
            ElseIf sLeft.Equals("Heading (deg.)") Then
                tbHeading.Text = sRight.Replace(".", sDecSep)
                ' Runs the orientation handler with the text box as sender, so the loaded value
                ' goes through that handler's processing; e is Nothing, so the handler must not
                ' rely on it.
                tbOrientation_LostFocus(tbHeading, Nothing)
            ElseIf sLeft.Equals("Slope (deg.)") Then
                tbSlope.Text = sRight.Replace(".", sDecSep)
                tbOrientation_LostFocus(tbSlope, Nothing)
            ElseIf sLeft.Equals("Horizontal Spread (deg.)") Then
                tbSpread_H.Text = sRight.Replace(".", sDecSep)
                tbVisibility_LostFocus(tbSpread_H, Nothing)
                ' This compares the raw text, so only the exact string "0" leaves the box alone
                ' ("0.0" still checks it). The box is only ever checked here, never cleared.
                If bType_Strobe And sRight <> "0" Then chkStrobe_LimitVis.Checked = True
            ElseIf sLeft.Equals("Vertical Spread (deg.)") Then
                tbSpread_V.Text = sRight.Replace(".", sDecSep)
                tbVisibility_LostFocus(tbSpread_V, Nothing)
                If bType_Strobe And sRight <> "0" Then chkStrobe_LimitVis.Checked = True
            ElseIf sLeft.Equals("LOD-Variable Size - Min (m.)") Then
                tbLOD_Size_Min.Text = sRight.Replace(".", sDecSep)
                ' Each LOD box is passed through tbLOD_LostFocus as it is loaded, one box per
                ' call, in the order the lines appear.
                tbLOD_LostFocus(tbLOD_Size_Min, Nothing)
            ElseIf sLeft.Equals("LOD-Variable Size - Max (m.)") Then
                tbLOD_Size_Max.Text = sRight.Replace(".", sDecSep)
                tbLOD_LostFocus(tbLOD_Size_Max, Nothing)
            ElseIf sLeft.Equals("LOD-Variable Range (nm.)") Then
                tbLOD_Range.Text = sRight.Replace(".", sDecSep)
                tbLOD_LostFocus(tbLOD_Range, Nothing)
            End If
        End If

    End Sub
    Private Sub SaveGuidsUsed()

        Dim sLineList As New List(Of String)
        Dim sLines As New List(Of String)
        Dim sGuid, sLine As String

        ' Returns early when FolderExists reports that the lights INI folder is not there.
        If Not FolderExists(sPath_Lights_INI, True) Then Exit Sub
        For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath_Lights_INI, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
            ' sLineList is cleared for each file, but sLines is not, so entries accumulate across
            ' files. Each write therefore holds every entry found so far, and the last write holds
            ' them all.
            sLineList.Clear()
            If ReadTextFile_List(sFile, sLineList) > 0 Then
                ' search for Guid to call
                For Each sLine In sLineList
                    ' Scanning stops at the first line beginning with "Guid to Call", ignoring
                    ' case. If the text after that prefix does not start with "=", as in "Guid to
                    ' Call2 = X", nothing is added for that file.
                    If sLine.StartsWith("Guid to Call", StringComparison.OrdinalIgnoreCase) Then
                        sGuid = sLine.Substring("Guid to Call".Length).Trim
                        ' Each entry is the GUID, a space, and the INI file name; "Guid to Call =
                        ' X" in Edge.ini adds "X Edge".
                        If sGuid.StartsWith("=") Then sLines.Add(sGuid.Substring(1).Trim + " " + Path.GetFileNameWithoutExtension(sFile))
                        Exit For
                    End If
                Next
                ' The list is written only for files where ReadTextFile_List returned more than
                ' zero.
                WriteTextFile_List(sPath_LibraryFolder + "\GuidsUsed.txt", sLines, 0)
            End If
        Next

    End Sub
    Private Sub ConfigureDialog()

        Dim X1, X1Spc, X2, X3, X4 As Integer
        Dim Y As Integer
        Dim nMargin As Integer
        Dim room4lbl As Integer
        Dim item As Object
        Dim wmax, m As Integer
        Dim ds As Drawing.Graphics = Me.CreateGraphics

        ' The base margin is two font heights; with FontHeight 13, nMargin is 26.
        nMargin = Me.FontHeight + Me.FontHeight
        ' Half the height difference between a text box and a label. The Configure_ helpers add it
        ' to a label's Y (as lbl_tb) so the label centres beside its text box; for example (20 -
        ' 13) \ 2 = 3.
        room4lbl = (tbQtyBulbs.Height - lblQtyBulbs.Height) \ 2

        ' right side...
        X1Spc = lblYBias.Width - nMargin \ 2
        X4 = X1Spc + nMargin * 3 \ 2

        ' The select button is at least as wide as the text "Select" plus two font heights of
        ' padding.
        X3 = Math.Max(CInt(ds.MeasureString("Select", Me.Font).Width) + Me.FontHeight + Me.FontHeight, btnSelect_Library.Width)
        X2 = Me.ClientSize.Width - nMargin - btnSelect_Library.Width - nMargin \ 2
        X2 = Me.ClientSize.Width - nMargin
        ' X2 is the right margin and X1 the width of each group box. With a client width of 600,
        ' X2 = 574 and X1 = 574 - 126 = 448.
        X1 = X2 - X4

        Y = Me.FontHeight * 2
        btnSelect_Library.Location = New Point(X2 - btnSelect_Library.Width, Y - 5)
        btnSelect_Library.Width = X3
        cbPath_Library.Location = New Point(X4, Y)
        cbPath_Library.Width = X1 - btnSelect_Library.Width - nMargin
        lblFolder_Library.Location = New Point(X4 + (cbPath_Library.Width - lblFolder_Library.Width) \ 2, Y - Me.FontHeight - Me.FontHeight \ 2)
        Y = Y + cbPath_Library.Height + CInt(Me.FontHeight * 5 / 2)

        ' position Simobjects filename and SceneryFolder
        m = (Me.ClientSize.Width - tbPath_SceneryFolder.Width - tbSimObjects_ID.Width - Me.FontHeight * 3) \ 2
        tbSimObjects_ID.Location = New Point(m, Y)
        lblSimObjects_ID.Location = New Point(m + (tbSimObjects_ID.Width - lblSimObjects_ID.Width) \ 2, Y - Me.FontHeight * 3 \ 2)
        tbPath_SceneryFolder.Location = New Point(tbSimObjects_ID.Location.X + tbSimObjects_ID.Width + Me.FontHeight * 3, Y)
        lblSceneryFolderName.Location = New Point(tbPath_SceneryFolder.Location.X + (tbPath_SceneryFolder.Width - lblSceneryFolderName.Width) \ 2, lblSimObjects_ID.Location.Y)

        Y = Y + Me.FontHeight * 2
        lblDivider_LibraryFolder.Location = New Point((Me.ClientSize.Width - lblDivider_LibraryFolder.Width) \ 2, Y)
        Y = Y + Me.FontHeight * 2

        ' PreCodedLight
        gbPCL.Location = New Point(X4, Y - 5)
        gbPCL.Width = X1
        gbPCL.Height = Me.FontHeight * 3
        ' Configure_gbPCL places controls inside gbPCL, so gbPCL's width and height are set just
        ' before it.
        Configure_gbPCL(nMargin, room4lbl, ds)
        lblPCL.Location = New Point(X4 - lblPCL.Width - nMargin \ 4, Y + Me.FontHeight - 4)
        Y = Y + gbPCL.Height

        ' Operating Hours
        gbOpHours.Location = New Point(X4, Y - 5)
        gbOpHours.Width = X1
        gbOpHours.Height = Me.FontHeight * 3
        Configure_gbOpHours(nMargin, room4lbl)
        lblOpHours.Location = New Point(X4 - lblOpHours.Width - nMargin \ 4, Y + Me.FontHeight - 4)
        Y = Y + gbOpHours.Height


        ' Y-Bias pairs
        gbYBias.Location = New Point(X4, Y - 5)
        gbYBias.Width = X1
        gbYBias.Height = Me.FontHeight * 3
        Configure_gbYBias(nMargin, room4lbl)
        lblYBias.Location = New Point(X4 - lblYBias.Width - nMargin \ 4, Y + Me.FontHeight - 4)
        Y = Y + gbYBias.Height + Me.FontHeight \ 2

        ' Position Library Buttons
        m = (Me.ClientSize.Width - btnMakeLibrary.Width - btnMakeArray.Width - Me.FontHeight * 4) \ 2
        btnMakeLibrary.Location = New Point(m, Y)
        btnMakeArray.Location = New Point(btnMakeLibrary.Location.X + btnMakeLibrary.Width + Me.FontHeight * 4, Y)
        Y = Y + Me.FontHeight * 5 \ 2
        lblDivider_PCL.Location = New Point((Me.ClientSize.Width - lblDivider_PCL.Width) \ 2, Y)
        Y = Y + btnMakeLibrary.Height + Me.FontHeight


        ' LightOnly, KillShadow
        m = Me.ClientSize.Width - nMargin - Math.Max(chkLightOnly.Width, chkKillShadow.Width)
        chkLightOnly.Location = New Point(m, Y)
        chkKillShadow.Location = New Point(m, Y + Me.FontHeight * 7 \ 4)
        chkAttToScenery.Location = New Point(m, Y + Me.FontHeight * 7 \ 2)

        ' Position New Element button
        btnElement_New.Width = X1Spc
        btnElement_New.Location = New Point(nMargin, Y - 4)
        cbElement.Location = New Point(X4, Y)
        ' The element combo stretches from X4 up to one margin before the checkbox column.
        cbElement.Width = m - nMargin - cbElement.Location.X
        lblElement.Location = New Point(cbElement.Location.X + (cbElement.Width - lblElement.Width) \ 2, Y - Me.FontHeight - Me.FontHeight \ 2)
        Y = Y + cbElement.Height

        ' gbLight is placed so that it ends one margin left of the checkbox column. The Edit
        ' button is then centred vertically against the group's height.
        Configure_gbLight(m, Y, nMargin)
        btnElement_Edit.Location = New Point(X4, Y + (gbLight.Height - btnElement_Edit.Height) \ 2 + Me.FontHeight \ 4)
        Y = gbLight.Location.Y + gbLight.Height + Me.FontHeight * 2

        ' Guid
        btnNewGuid.Width = X1Spc
        btnNewGuid.Location = New Point(nMargin, Y - 5)
        ' This must run before tbGuid is sized, because the text box's width is measured up to
        ' lblGuidFormat, which Configure_gbGuid positions.
        Configure_gbGuid(X2, Y, nMargin, room4lbl)
        tbGuid.Location = New Point(X4, Y)
        tbGuid.Width = lblGuidFormat.Location.X - tbGuid.Location.X - nMargin
        lblGuid.Location = New Point(X4 + (tbGuid.Width - lblGuid.Width) \ 4, Y - Me.FontHeight - Me.FontHeight \ 2)


        ' Type_Light
        wmax = 0
        ' Sizes the combo to its widest item's measured text width plus 10 pixels.
        For Each item In cbType_Light.Items
            wmax = Math.Max(wmax, CInt(ds.MeasureString(item.ToString, Me.Font).Width))
        Next
        cbType_Light.Width = wmax + 10
        Y = Y + Me.FontHeight * 3

        lblType_Light.Location = New Point(X4 - lblType_Light.Width - nMargin \ 4, Y + 4)
        cbType_Light.Location = New Point(X4, Y)

        ' Color
        Configure_gbColor(nMargin, room4lbl, ds)
        gbColor.Location = New Point(Me.ClientSize.Width - nMargin - gbColor.Width, Y - Me.FontHeight + 2)
        lblColor.Location = New Point(gbColor.Location.X - lblColor.Width - nMargin \ 4, Y + 2)

        Y = Y + Me.FontHeight * 5 \ 2
        ' The beacon and strobe groups share one slot. Only the one matching bType_Beacon is laid
        ' out here, and the next four lines show it and hide the other.
        If bType_Beacon Then
            lblBeacon.Location = New Point(X4 - lblBeacon.Width - nMargin \ 4, Y + (gbBeacon.Height - Me.FontHeight) \ 2 - 4)
            gbBeacon.Location = New Point(X4, Y - 5)
            gbBeacon.Width = X1
            gbBeacon.Height = Me.FontHeight * 3
            Configure_Beacon(nMargin, room4lbl)
        Else
            lblStrobe.Location = New Point(X4 - lblStrobe.Width - nMargin \ 4, Y + (gbStrobe.Height - Me.FontHeight) \ 2 - 4)
            gbStrobe.Location = New Point(X4, Y - 5)
            gbStrobe.Width = X1
            gbStrobe.Height = Me.FontHeight * 3
            Configure_Strobe(nMargin, room4lbl)
        End If
        lblStrobe.Visible = Not bType_Beacon
        gbStrobe.Visible = Not bType_Beacon
        lblBeacon.Visible = bType_Beacon
        gbBeacon.Visible = bType_Beacon

        ' Orientation
        Y = Y + Me.FontHeight * 3
        gbOrientation.Location = New Point(X4, Y - 5)
        gbOrientation.Width = X1
        gbOrientation.Height = Me.FontHeight * 3
        lblOrientation.Location = New Point(X4 - lblOrientation.Width - nMargin \ 4, Y + (gbOrientation.Height - Me.FontHeight) \ 2 - 4)
        Configure_gbOrientation(nMargin, room4lbl)

        ' Visibility
        Y = Y + Me.FontHeight * 3
        gbVisLimits.Location = New Point(X4, Y - 5)
        gbVisLimits.Width = X1
        gbVisLimits.Height = Me.FontHeight * 3
        lblVisLimits.Location = New Point(X4 - lblVisLimits.Width - nMargin \ 4, Y + (gbVisLimits.Height - Me.FontHeight) \ 2 - 4)
        Configure_gbVisibility(nMargin, room4lbl)

        ' LOD
        Y = Y + Me.FontHeight * 3
        gbLOD.Location = New Point(X4, Y - 5)
        gbLOD.Width = X1
        gbLOD.Height = Me.FontHeight * 3
        lblLOD.Location = New Point(X4 - lblLOD.Width - nMargin \ 4, Y + (gbLOD.Height - Me.FontHeight) \ 2 - 4)
        Configure_gbLOD(nMargin, room4lbl)

        ' Position Go Button
        Y = Y + Me.FontHeight * 7 \ 2
        btnGo.Width = Math.Max(CInt(ds.MeasureString(btnGo.Text, Me.Font).Width) + Me.FontHeight + Me.FontHeight, btnGo.Width)
        btnGo.Location = New Point((Me.ClientSize.Width - btnGo.Width) \ 2, Y)
        ' compute additional vertical need
        Me.Size = New Size(Me.Size.Width, btnGo.Location.Y + btnGo.Height + Me.FontHeight + Me.Size.Height - Me.ClientSize.Height)

    End Sub
    Private Sub Configure_gbGuid(ByVal xRight As Integer, ByVal y As Integer, ByVal nMargin As Integer, ByVal lbl_tb As Integer)

        Dim nMargin2 As Integer

        nMargin2 = nMargin \ 4

        ' The group fits the two radio buttons with three gaps of a quarter margin each.
        gbGuid.Width = nMargin2 + rbGuid_FS9.Width + nMargin2 + rbGuid_Std.Width + nMargin2
        gbGuid.Height = Me.FontHeight * 3

        ' Centres the group vertically on tbGuid's row, then places the format label a quarter
        ' margin to its left.
        gbGuid.Location = New Point(xRight - gbGuid.Width, y + tbGuid.Height \ 2 - gbGuid.Height \ 2 - 2)
        lblGuidFormat.Location = New Point(gbGuid.Location.X - nMargin2 - lblGuidFormat.Width, y + lbl_tb)

        ' y is reused as an offset inside the group: (3 * FontHeight - FontHeight) \ 2 equals one
        ' font height.
        y = (gbGuid.Height - Me.FontHeight) \ 2
        rbGuid_FS9.Location = New Point(nMargin2, y)
        rbGuid_Std.Location = New Point(nMargin2 + rbGuid_FS9.Width + nMargin2, y)

    End Sub
    Private Sub Configure_gbLight(ByVal x As Integer, ByVal y As Integer, ByVal nMargin As Integer)
        Dim nMargin2 As Integer

        nMargin2 = nMargin \ 4
        ' The width is the sum of both radio buttons, the bulb label and the bulb box, plus their
        ' gaps.
        gbLight.Width = nMargin2 + rbUse_Effect.Width + nMargin2 + rbUse_BGL_LIGHT.Width + nMargin2 + lblQtyBulbs.Width + Me.FontHeight \ 2 + tbQtyBulbs.Width + nMargin2
        gbLight.Height = Me.FontHeight * 3

        gbLight.Location = New Point(x - nMargin - gbLight.Width, y)

        y = Me.FontHeight
        rbUse_Effect.Location = New Point(nMargin2, y)
        rbUse_BGL_LIGHT.Location = New Point(rbUse_Effect.Location.X + rbUse_Effect.Width + nMargin2, y)
        ' The label and the text box are each shifted up by half their height difference with the
        ' radio button, so all sit on one line.
        lblQtyBulbs.Location = New Point(rbUse_BGL_LIGHT.Location.X + rbUse_BGL_LIGHT.Width + nMargin2, y - (lblQtyBulbs.Height - rbUse_BGL_LIGHT.Height) \ 2)
        tbQtyBulbs.Location = New Point(lblQtyBulbs.Location.X + lblQtyBulbs.Width + Me.FontHeight \ 4, y - (tbQtyBulbs.Height - rbUse_BGL_LIGHT.Height) \ 2)

    End Sub
    Private Function Configure_gbPCL(ByVal nMargin As Integer, ByVal lbl_tb As Integer, ByVal ds As Drawing.Graphics) As Integer

        Dim y As Integer
        Dim item As Object
        Dim wmax As Integer

        y = Me.FontHeight

        tbPCL_Value.Width = Me.FontHeight * 4
        tbPCL_AutoOff.Width = Me.FontHeight + Me.FontHeight

        lblPCL_Trigger.Location = New Point(nMargin \ 4, y + lbl_tb)
        cbPCL_Trigger.Location = New Point(lblPCL_Trigger.Location.X + lblPCL_Trigger.Width + nMargin \ 4, y)

        wmax = 0
        For Each item In cbPCL_Trigger.Items
            wmax = Math.Max(wmax, CInt(ds.MeasureString(item.ToString, Me.Font).Width))
        Next
        ' The trigger combo is sized to its widest item plus 20 pixels.
        cbPCL_Trigger.Width = wmax + 20

        lblPCL_Value.Location = New Point(cbPCL_Trigger.Location.X + cbPCL_Trigger.Width + (nMargin \ 2), y + lbl_tb)
        tbPCL_Value.Location = New Point(lblPCL_Value.Location.X + lblPCL_Value.Width + nMargin \ 4, y)
        ' The AutoOff box is anchored to a right edge, and its label is placed to its left.
        tbPCL_AutoOff.Location = New Point(gbOpHours.Width - nMargin \ 2 - tbPCL_AutoOff.Width, y)
        lblPCL_AutoOff.Location = New Point(tbPCL_AutoOff.Location.X - nMargin \ 4 - lblPCL_AutoOff.Width, y + lbl_tb)

        ' Returns the y for a following row, 9/4 font heights below the first; with FontHeight 13
        ' that is 13 + 29 = 42.
        Configure_gbPCL = y + Me.FontHeight * 9 \ 4

    End Function
    Private Function Configure_gbOpHours(ByVal nMargin As Integer, ByVal lbl_tb As Integer) As Integer

        Dim y As Integer

        y = Me.FontHeight

        ' Placed right to left from the group's right edge: UTC offset, then To, then From, each
        ' label just left of its box. The 24-hour checkbox sits at the left.
        tbOpHours_UTCOffset.Location = New Point(gbOpHours.Width - nMargin \ 2 - tbOpHours_UTCOffset.Width, y)
        lblOpHours_UTCOffset.Location = New Point(tbOpHours_UTCOffset.Location.X - nMargin \ 4 - lblOpHours_UTCOffset.Width, y + lbl_tb)
        tbOpHours_To.Location = New Point(lblOpHours_UTCOffset.Location.X - nMargin - tbOpHours_To.Width, y)
        lblOpHours_To.Location = New Point(tbOpHours_To.Location.X - nMargin \ 4 - lblOpHours_To.Width, y + lbl_tb)
        tbOpHours_From.Location = New Point(lblOpHours_To.Location.X - nMargin \ 2 - tbOpHours_From.Width, y)
        lblOpHours_From.Location = New Point(tbOpHours_From.Location.X - nMargin \ 4 - lblOpHours_From.Width, y + lbl_tb)
        chkOpHours_24.Location = New Point(nMargin \ 4, y + 2)

        Configure_gbOpHours = y + Me.FontHeight * 9 \ 4

    End Function
    Private Function Configure_gbYBias(ByVal nMargin As Integer, ByVal lbl_tb As Integer) As Integer

        Dim y, X As Integer

        y = Me.FontHeight

        lblYBias_Approach.Location = New Point(nMargin \ 2, y + lbl_tb)
        tbYBias_Approach.Location = New Point(lblYBias_Approach.Location.X + lblYBias_Approach.Width + nMargin \ 4, y)

        ' Approach is placed at the left edge and Wigwag at the right edge.
        tbYBias_Wigwag.Location = New Point(gbYBias.Width - nMargin \ 2 - tbYBias_Wigwag.Width, y)
        lblYBias_Wigwag.Location = New Point(tbYBias_Wigwag.Location.X - nMargin \ 4 - lblYBias_Wigwag.Width, y + lbl_tb)

        X = tbYBias_Approach.Location.X + tbYBias_Approach.Width
        ' Centres the PAPI/VASI label and box in the gap between the Approach box and the Wigwag
        ' label. For example, a gap from 200 to 400 with a pair 136 wide puts the label at 200 +
        ' 32 = 232.
        lblYBias_PAPI_VASI.Location = New Point(X + (lblYBias_Wigwag.Location.X - X - (lblYBias_PAPI_VASI.Width + nMargin \ 4 + tbYBias_PAPI_VASI.Width)) \ 2, y + lbl_tb)
        tbYBias_PAPI_VASI.Location = New Point(lblYBias_PAPI_VASI.Location.X + lblYBias_PAPI_VASI.Width + nMargin \ 4, y)

        ' Returns the y for a following row, 5/2 font heights below this one.
        Configure_gbYBias = y + Me.FontHeight * 5 \ 2

    End Function


End Class
