' Turns a light-array definition file into scenery XML, compiles it into a BGL file for each
' ticked simulator version, and copies the result to that version's scenery folder. btnGo_Click
' calls OBJsFromDef, which reads the file line by line. Header lines go through GetHeaderLine,
' which sets a reference latitude, longitude, elevation and heading. Each light line then goes
' through GetLightDef, MakeFileName and CreateModel, which write a model .ini when it has changed
' and add one SceneryObject placed at the light's offset from the reference. These methods pass
' their results through the form's private fields rather than through parameters, so that call
' order has to be kept.
Imports System.IO

Public Class MakeArray

#Region "Variables"

  ''' <summary>
  ''' Simulator-version checkboxes, registered in Form_Load; a list index doubles as the version
  ''' number used with bSaveArray and sPath_Scenery_Save.
  ''' </summary>
  Friend listChks As List(Of FSControl) = New List(Of FSControl)
  Private bKillShadow As Boolean = False
  ''' <summary>
  ''' Reference point and heading taken from the current header line; each light's offset is
  ''' measured from here and turned by nHdg_Ref.
  ''' </summary>
  Private nLat_Ref As Double
  Private nLon_Ref As Double
  ''' <summary>
  ''' Light offset from the current line's X, Y and Z fields, in meters after any feet conversion;
  ''' nZ is added to nElev for the written altitude.
  ''' </summary>
  Private nX As Double
  Private nY As Double
  Private nZ As Double
  Private nHdg_Ref As Double
  Private nElev As Double
  ''' <summary>
  ''' Slash-separated specifiers from the light line's fifth field, filled in order; what each one
  ''' means depends on the model type chosen in GetLightDef.
  ''' </summary>
  Private sParam1 As String
  Private sParam2 As String
  Private sParam3 As String
  Private sParam4 As String
  Private sParam5 As String
  Private sParam6 As String
  Private sParam7 As String
  Private sColor_Front As String
  Private sColor_Back As String
  ''' <summary>
  ''' Name suffix for the current light: the header's tag, or a per-line tag when the line has a
  ''' sixth field.
  ''' </summary>
  Private sTag As String
  Private sTag_Header As String
  Private sFileName As String
  Private sPath_BaseModels As String
  Private sModelName As String
  Private sLightType As String
  Private sINI_New As String
  Private nSequence As Integer
  Private nFlashes As Integer
  Private nSeed As Integer
  Private nSpread_H As Integer
  Private nSpread_V As Integer
  Private nQty_Bulbs As Integer
  ''' <summary>
  ''' Position in listLights of the matched light type, set by GetLightDef and read by CreateModel
  ''' for spread, range and base-model defaults.
  ''' </summary>
  Private iIndex_LightList As Integer
  Private nBeacon_Period As Integer
  Private nBeacon_Strobes As Integer
  Private nRange_NM As Integer
  Private nBeacon_On_Sec As Single
  Private nTilt As Single
  ''' <summary>
  ''' Set when any model .ini had to be written during the last OBJsFromDef run; it adds the
  ''' library-file reminder to the final message.
  ''' </summary>
  Private bModelsCreated As Boolean
  Private bLightOnly As Boolean
  ''' <summary>
  ''' Lines of the existing .ini for the current light, or empty when none was found; CreateModel
  ''' takes GUIDs from it and OBJsFromDef compares new .ini text against it.
  ''' </summary>
  Private listINI_This As List(Of String) = New List(Of String)

  ''' <summary>
  ''' Single open instance of the form; Open reuses it and Form_Closing clears it.
  ''' </summary>
  Private Shared frmMakeArray As MakeArray = Nothing
  ''' <summary>
  ''' Library folder seen on the last activation; the .def list is rebuilt only when
  ''' sPath_LibraryFolder differs from it.
  ''' </summary>
  Private Shared sPath_LibraryFolder_Last As String = ""

#End Region

#Region "Screen Form Subs"

  ''' <summary>
  ''' Creates and shows the form on the first call, and only brings the existing window forward on
  ''' later calls, so at most one copy is open.
  ''' </summary>
  Friend Shared Sub Open()

    If frmMakeArray Is Nothing Then
      frmMakeArray = New MakeArray
      frmMakeArray.Show()
    Else
      frmMakeArray.BringToFront()
    End If

  End Sub

  ''' <summary>
  ''' Registers the version checkboxes with Version_CheckedChanged, then pre-ticks each version that
  ''' was saved before and still has a scenery save path.
  ''' </summary>
  Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    FSControls_Register_Chk(listChks, {4}, AddressOf Version_CheckedChanged, Me)
    Me.Text = "Airfield Lights Toolkit - Make Light Arrays"

    'Enable/disable  _
    EnableControls()
    For iChk As Integer = 0 To FSVER_TOP
      If bSaveArray(iChk) And sPath_Scenery_Save(iChk) <> "" Then
        FSControls_Select(listChks, iChk, True)
      End If
    Next

    ' Clearing this forces the first Form_Activated to fill the .def list.
    sPath_LibraryFolder_Last = ""
    ConfigureDialog()
    EnableControls()

  End Sub

  ''' <summary>
  ''' Runs each time the window gains focus, so it picks up library-folder and complexity changes
  ''' made elsewhere while the form was open.
  ''' </summary>
  Private Sub Form_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated

    Dim sPath As String

    FSControls_FillTB(listChks)
    If sArrayComplexity <> "" Then cbComplexity.Text = sArrayComplexity

    'Populate the path_xml combobox only if there has been a Library Folder change  _
    If Not sPath_LibraryFolder.Equals(sPath_LibraryFolder_Last) Then
      ' Recording the folder before filling keeps later activations from rescanning an unchanged
      ' folder; only top-level *.def files in its Arrays subfolder are listed, each once.
      sPath_LibraryFolder_Last = sPath_LibraryFolder
      cbPath_Def.Items.Clear()
      Dim sPath_ArrayFolder As String = sPath_LibraryFolder & "\Arrays"
      If FolderExists(sPath_ArrayFolder) Then
        For Each sPath In My.Computer.FileSystem.GetFiles(sPath_LibraryFolder & "\Arrays", _
                                    FileIO.SearchOption.SearchTopLevelOnly, "*.def")
          If cbPath_Def.Items.IndexOf(sPath) < 0 Then
            cbPath_Def.Items.Add(sPath)
          End If
        Next
      End If
    End If

    ' Restores the last chosen .def path; when that path is not one of the listed items, nothing
    ' is selected and the text is cleared, which also keeps Go disabled.
    cbPath_Def.Text = sPath_Array_Last
    If cbPath_Def.SelectedIndex < 0 Then
      cbPath_Def.Text = ""
    End If

    EnableControls()

  End Sub

  ''' <summary>
  ''' Disposing the shared instance and setting it to Nothing makes the next Open build a fresh
  ''' form.
  ''' </summary>
  Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing

    frmMakeArray.Dispose()
    frmMakeArray = Nothing

  End Sub

  Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    ConfigureDialog()

  End Sub

#End Region

#Region "Configuration and Enabling Subs"

  ''' <summary>
  ''' Lays out the controls top to bottom in FontHeight units and then sets the client height to end
  ''' one font height below the Go button. For example, with FontHeight 12 the path row starts at y
  ''' 30 and its label sits 18 higher, at y 12.
  ''' </summary>
  Private Sub ConfigureDialog()

    Dim nXPos As Integer
    Dim nY As Integer = FontHeight * 5 \ 2

    'Xref_Files_Paths_L1  _
    cbPath_Def.Location = New Point(2 * FontHeight, nY)
    ' The combobox takes the width left over after the browse button and five font heights of
    ' margin, so it stretches with the window.
    cbPath_Def.Width = ClientSize.Width - btnSelect_Def.Width - 5 * FontHeight
    btnSelect_Def.Location = New Point(ClientSize.Width - 2 * FontHeight - btnSelect_Def.Width, _
      nY - (btnSelect_Def.Height - cbPath_Def.Height) \ 2)
    lblPath_Def.Location = New Point(cbPath_Def.Location.X + (cbPath_Def.Width - lblPath_Def.Width) \ 2, _
                                       nY - FontHeight * 3 \ 2)
    nY += FontHeight * 3

    'Complexity  _
    nXPos = (ClientSize.Width - lblComplexity.Width - (FontHeight \ 2) - cbComplexity.Width) \ 2
    lblComplexity.Location = New Point(nXPos, nY)
    cbComplexity.Location = New Point(lblComplexity.Location.X + lblComplexity.Width + (FontHeight \ 2), _
                                      nY - (cbComplexity.Height - lblComplexity.Height) \ 2)
    nY += FontHeight * 5 \ 2

    lbl_Save.Location = New Point((ClientSize.Width - lbl_Save.Width) \ 2, nY)
    nY += FontHeight * 3 \ 2

    'FS Versions  _
    nY = FSControls_Configure_Chks(Nothing, listChks, -1, nY, ClientSize.Width, Me)
    nY += FontHeight * 5 \ 2

    btnGo.Location = New Point((ClientSize.Width - btnGo.Width) \ 2, nY)
    ' Only the height is recalculated; the width stays whatever the user resized it to.
    Me.ClientSize = New Size(ClientSize.Width, nY + btnGo.Height + FontHeight)

  End Sub

  ''' <summary>
  ''' Go needs at least one ticked version (FSControls_IsChecked returns -1 when none is ticked) and
  ''' a .def path that exists on disk.
  ''' </summary>
  Private Sub EnableControls()

    FSControls_Enable(listChks, True)
    btnGo.Enabled = (FSControls_IsChecked(listChks) <> -1) And FileExists(cbPath_Def.Text, False)

  End Sub

  ''' <summary>
  ''' Shared handler: the browse button opens a file dialog starting in the folder of the last
  ''' array, or in sPath_Arrays when there is none; picking from the combobox just adopts its text
  ''' as the last array path.
  ''' </summary>
  Private Sub GetPath_Def(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelect_Def.Click, cbPath_Def.SelectedIndexChanged


    Dim ofd As New OpenFileDialog

    If sender Is btnSelect_Def Then
      If sPath_Array_Last <> "" Then
        ofd.InitialDirectory = System.IO.Path.GetDirectoryName(sPath_Array_Last)
      Else
        ofd.InitialDirectory = sPath_Arrays
      End If
      ofd.Filter = ".def files|*.def"

      If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
        sPath_Array_Last = ofd.FileName
      End If

      ofd.Dispose()

      cbPath_Def.Items.Add(sPath_Array_Last)
      cbPath_Def.Text = sPath_Array_Last
    Else
      sPath_Array_Last = cbPath_Def.Text
    End If

    EnableControls()

  End Sub

  ''' <summary>
  ''' Keeps bSaveArray in step with the ticked versions and refuses a tick for a version that has no
  ''' scenery save path.
  ''' </summary>
  Private Sub Version_CheckedChanged(sender As Object, ByVal e As System.EventArgs)

    Dim chk As CheckBox = CType(sender, CheckBox)
    Dim iVer As Integer = FSControls_MakeFSVerFlag(listChks, sender)

    If chk.Checked Then
      'Check to see if there's a Scenery Folder  _
      If sPath_Scenery_Save(iVer) = "" Then
        MsgBox("""" & sPath_SceneryFolder & " does not exist in " & _
               FSControls_MakeFSVerString(iVer) & "\Addon Scenery")
        ' Unticking here raises this handler again with Checked false, which stores False before
        ' the outer call stores the same value.
        chk.Checked = False
      End If
    End If

    'Update AppOptions  _
    bSaveArray(iVer) = chk.Checked

    EnableControls()

  End Sub

  ''' <summary>
  ''' Kept in a shared setting so Form_Activated can restore it; its text becomes imageComplexity on
  ''' every SceneryObject written.
  ''' </summary>
  Private Sub cbComplexity_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbComplexity.SelectedIndexChanged

    sArrayComplexity = cbComplexity.Text

  End Sub

#End Region

#Region "Working Subs"

  ''' <summary>
  ''' Builds both XML files and stops at the first failure, because AndAlso skips the later steps
  ''' once one returns False.
  ''' </summary>
  Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click

    Dim nFSver As Integer
    Dim listDef As New List(Of String)
    Dim listXML As New List(Of String)
    ' Outputs go to sPath_Arrays under the .def's base name; for example, runway.def gives
    ' runway_SO.xml and runway.xml there.
    Dim sCompiledName As String = sPath_Arrays & "\" & Path.GetFileNameWithoutExtension(cbPath_Def.Text)

    'Create the array  _
    If OBJsFromDef(cbPath_Def.Text, listDef, True) AndAlso _
       WriteTextFile_List(sCompiledName & "_SO.xml", listDef, 0) AndAlso _
       OBJsFromDef(cbPath_Def.Text, listDef, False) AndAlso _
       WriteTextFile_List(sCompiledName & ".xml", listDef, 0) Then

      'Compile and copy the array to the appropriate Scenery Folders  _
      For nFSver = FSVER_TOP To 0 Step -1
        ' Versions are processed from FSVER_TOP down to 0, and the first failed compile or copy
        ' leaves the loop early. A full pass ends with nFSver at -1, which is the only case that
        ' shows the success message below.
        If FSControls_IsChecked(listChks, nFSver) AndAlso _
           Not SaveArray(sCompiledName, nFSver, sPath_Scenery_Save(nFSver)) Then Exit For
      Next
      'Display new message  _
      If nFSver < 0 Then
        ' sCompiledName is reused here to hold the message text.
        sCompiledName = "Light array for selected FlightSim versions created and saved to specified folders. "
        If bModelsCreated Then
          sCompiledName += " Don't forget to make new library files."
        End If
        MessageBox_NonModal.MsgBox_NonModal(sCompiledName, 0, 5000)
      End If
    End If
  End Sub


  ''' <summary>
  ''' Compiles sXML.xml into sXML.bgl for the given version. An empty save path counts as success
  ''' without copying; otherwise the copy must report more than zero files.
  ''' </summary>
  Private Function SaveArray(ByVal sXML As String, _
                             ByVal fFSver As Integer, _
                             ByVal sPath_Save As String) As Boolean
    'Compile the Array  _
    If CompileBGL(sXML & ".xml", fFSver) AndAlso _
        (sPath_Save = "" OrElse CopyFileToFolder(sXML & ".bgl", sPath_Save, True) > 0) Then

      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Parses the .def file into SceneryObject XML in listXML and returns True when no line gave an
  ''' error. Lines before the first header marker are ignored. On an error it shows the error word
  ''' and the count of non-blank, non-comment lines up to it, clears listXML, and returns False. An
  ''' unreadable or empty file leaves sEndStart at "*", so it returns False with no message.
  ''' </summary>
  Private Function OBJsFromDef(ByVal sPath_Def As String, _
                               ByRef listXML As List(Of String), _
                               ByVal bSimObjects As Boolean) As Boolean

    Dim bAltitudeIsAgl As Boolean
    Dim bFoundHeader As Boolean
    Dim bFirstTime As Boolean
    Dim nLoc_Lon As Double
    Dim nLoc_Lat As Double
    Dim nDistance_Meters As Double
    Dim nAngle As Double
    Dim nIndex_ini As Integer
    Dim nLine As Integer
    Dim listLine As New List(Of String)
    Dim listINI As New List(Of String)
    Dim sLine As String
    Dim s1, sParamName As String
    Dim lightModel As Model = New Model
    Dim sLat As String, sLon As String
    Dim sLine_INI As String
    Dim sEndStart As String

    bModelsCreated = False
    sEndStart = "*"
    listXML.Clear()

    If ReadTextFile_List(sPath_Def, listLine) > 0 Then
      nHdg_Ref = -1
      bFoundHeader = False
      bFirstTime = False

      'Get list of INI Files  _
      For Each sLine In My.Computer.FileSystem.GetFiles(sPath_Lights_INI)
        listINI.Add(Path.GetFileNameWithoutExtension(sLine))
      Next
      ' AsciiCompare is used both to sort and in every BinarySearch below; BinarySearch results
      ' are only valid when the same comparer did the sorting.
      listINI.Sort(New Utilities.AsciiCompare)

      '  Loop through light list  _
      bFoundHeader = False
      ' bFirstTime means a header marker is expected next; it becomes true again after a line
      ' ending in "/>".
      bFirstTime = True
      sEndStart = ""
      nLine = 1
      For Each sLine_INI In listLine
        sLine_INI = sLine_INI.Trim
        ' Blank lines and lines starting with ";" or "\\" are skipped and do not count toward
        ' nLine.
        If sLine_INI <> "" And Not ( _
           sLine_INI.StartsWith(";") Or sLine_INI.StartsWith("\\")) Then

          ' A "<" starts a header. The rest of that line is the header when not empty; otherwise
          ' bFoundHeader stays set and the next line is read as the header.
          If bFirstTime And sLine_INI.StartsWith("<") Then
            sLine_INI = sLine_INI.Substring(1).Trim
            bFoundHeader = True
            bFirstTime = False
          End If
          If bFoundHeader Then
            If sLine_INI.Trim <> "" Then
              sEndStart = GetHeaderLine(sLine_INI)
              bFoundHeader = False
            End If
          Else
            If Not bFirstTime Then
              ' A bare "/>" adds no light; the check at the end of this branch then ends the
              ' group, so a following "<" line can set a new reference point and heading.
              If Not sLine_INI.StartsWith("/>") Then
                '  Create a model for each line in the DEF File  _
                sTag = sTag_Header
                ' The header tag is restored before each line, so a sixth-field tag on one line
                ' does not carry over to the next.
                sEndStart = GetLightDef(sLine_INI)
                If sEndStart = "" Then

                  ' MakeFileName returns "" on success and builds the model name into sFileName;
                  ' an exception message comes back as the error word instead.
                  sEndStart = MakeFileName(sFileName)
                  If sEndStart = "" And sFileName <> "" Then

                    'Create an .ini file for the new light type if necessary  _
                    'Create listINI_This list with items from (1) if (2) or (1) is found  _
                    '(1) Master Light File  _
                    '(2) Individual Light Types File  _
                    listINI_This.Clear()
                    nIndex_ini = listINI.BinarySearch(sFileName, New Utilities.AsciiCompare)

                    'If at end of ini file search exact name, search for name with % as string from above BinarySearch is BIG.  _
                    'This way you find string in middle of list after sensing if its too big  _
                    If nIndex_ini < 0 Then
                      sFileName = "%" & sFileName
                      nIndex_ini = listINI.BinarySearch(sFileName, New Utilities.AsciiCompare)
                    End If

                    ' After the "%" retry, a hit loads the existing .ini; a miss leaves
                    ' listINI_This empty, so the comparison below always writes a new file.
                    If nIndex_ini >= 0 Then
                      ReadTextFile_List(sPath_Lights_INI & "\" & sFileName & ".ini", listINI_This)
                    End If

                    ' CreateModel replaces lightModel with a new Model, so no settings carry over
                    ' from the previous line.
                    CreateModel(lightModel)
                    sINI_New = MakeModelIni(lightModel)

                    ' The file is rewritten only when the new text differs from the stored lines
                    ' joined with CRLF, so an unchanged light leaves its .ini and GUIDs alone.
                    If Not sINI_New.Equals(Join(listINI_This.ToArray, vbCrLf)) Then
                      bModelsCreated = True
                      If WriteTextFile(sPath_Lights_INI & "\" & lightModel.ElementName & ".ini", sINI_New, False) Then
                        ' A negative BinarySearch result n means "not found, insert at -n-1"; for
                        ' example, -3 inserts at index 2, which keeps listINI sorted so later
                        ' lines naming the same model find it.
                        nIndex_ini = listINI.BinarySearch(sFileName, New Utilities.AsciiCompare)
                        If nIndex_ini < 0 Then
                          listINI.Insert(-nIndex_ini - 1, sFileName)
                        End If
                      End If
                    End If

                    'Get angle and direction to translate lat/lon to save screen X,Y by
                    If nX = 0 Then
                      ' With X zero the offset lies straight along Y: positive Y gives bearing 0
                      ' and negative Y gives π. This case also avoids dividing by zero in Atan.
                      nDistance_Meters = Math.Abs(nY)
                      If nY < 0 Then
                        nAngle = Math.PI
                      Else
                        nAngle = 0
                      End If
                    Else
                      ' Atan only returns -π/2 to π/2, so π is added when X is negative. π/2 minus
                      ' the angle then gives a clockwise bearing from the +Y axis. For example, X
                      ' 3, Y 4 gives distance 5 and about 36.87°; with heading 90 the point is
                      ' placed 5 m away on a bearing of about 126.87°.
                      nDistance_Meters = Math.Sqrt(nX * nX + nY * nY)
                      nAngle = Math.Atan(nY / nX)
                      If nX < 0 Then
                        nAngle += Math.PI
                      End If
                      nAngle = Math.PI / 2 - nAngle
                    End If

                    ' Add heading to get arrays going in different directions  _
                    ' Get new lat/lon  _


                    PositionFromDistAndHeading(nLat_Ref, nLon_Ref, nDistance_Meters, _
                                                                    nHdg_Ref + nAngle * (180 / Math.PI), _
                                                                    nLoc_Lat, nLoc_Lon)
                    ' The coordinates are written with the current culture's number format.
                    ' altitudeIsAgl, set next, is TRUE only when the model name starts with
                    ' "%Beacon", which happens only after the "%" retry above.
                    sLat = nLoc_Lat.ToString
                    sLon = nLoc_Lon.ToString

                    'Marker Beacon  _
                    bAltitudeIsAgl = lightModel.ElementName.StartsWith("%Beacon", StringComparison.OrdinalIgnoreCase)

                    'Write the scenery object here  _
                    listXML.Add("" & vbCrLf & _
                                    "<SceneryObject" & vbCrLf & _
                                    "  lat=""" & sLat & """" & vbCrLf & _
                                    "  lon=""" & sLon & """" & vbCrLf & _
                                    "  alt=""" & (nElev + nZ).ToString("0.0##") & """" & vbCrLf & _
                                    "  altitudeIsAgl=""" & bAltitudeIsAgl.ToString.ToUpper & """" & vbCrLf & _
                                    "  pitch=""0.0""" & vbCrLf & _
                                    "  bank=""0.0""" & vbCrLf & _
                                    "  heading=""" & nHdg_Ref.ToString("0.0") & """" & vbCrLf & _
                                    "  imageComplexity=""" & cbComplexity.Text & """>")

                    'Get the Guid to Call For the Object and fill it in the SceneryObject - Mar 2012  _
                    'ONLY FOR GUID TO CALL - GUID TO ATTACH NOT INPUT  _
                    listINI_This.Clear()
                    ' The .ini is read again, possibly just after being written above, and the
                    ' first "Guid to Call" value becomes the LibraryObject name. When the key is
                    ' absent, the SceneryObject is written without a LibraryObject.
                    If ReadTextFile_List(sPath_Lights_INI & "\" & sFileName & ".ini", listINI_This) > 0 Then
                      For Each sParamName In listINI_This
                        nIndex_ini = sParamName.IndexOf("=")
                        If nIndex_ini > 0 Then
                          s1 = sParamName.Substring(0, nIndex_ini).Trim
                          If s1.Equals("Guid to Call", StringComparison.OrdinalIgnoreCase) Then
                            listXML.Add("  <LibraryObject name=""" & sParamName.Substring(nIndex_ini + 1).Trim & """ scale=""1.0"" />")
                            Exit For
                          End If
                        End If
                      Next
                    End If


                    'End of Scenery Object  _
                    listXML.Add("</SceneryObject>")

                    sEndStart = ""
                    bFirstTime = sLine_INI.EndsWith("/>")

                  End If
                End If
              End If
              ' A line ending in "/>" ends the current group, so only a new "<" header can follow.
              bFirstTime = sLine_INI.EndsWith("/>")
            End If
          End If

          ' Any non-empty result from the helpers is an error word and stops parsing at this line.
          If sEndStart <> "" Then
            Exit For
          End If
          nLine += 1
        End If
      Next

      ' "*" means the file was never read, so no line number is reported for it.
      If sEndStart <> "" And sEndStart <> "*" Then
        MsgBox("Invalid " & sEndStart & " at Line " & nLine.ToString)
        listXML.Clear()
      End If
    End If

    'Write final part of the .Xml File  _
    If listXML.Count > 0 Then
      ' The XML declaration and FSData root are added only when at least one object was written,
      ' so a failed or empty run leaves an empty list.
      listXML.Insert(0, "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "ISO-8859-1" & Chr(34) & "?><FSData version=""9.0""" & vbCrLf & _
                        "   xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'" & vbCrLf & _
                        "   xsi:noNamespaceSchemaLocation=" & Chr(34) & _
                        "bglcomp.xsd" & Chr(34) & ">")
      listXML.Add("</FSData>")
    End If

    ' A file with only comments also returns True, with listXML empty.
    Return (sEndStart = "")

  End Function

  ''' <summary>
  ''' Parses a header of the form lat|lon|elevation|heading[|tag] into the reference fields and
  ''' returns "" on success. Otherwise it returns the name of the first field that failed: "header"
  ''' when fewer than four fields are present, and "latitude", "longitude", "elevation" or "heading"
  ''' when that value cannot be parsed.
  ''' </summary>
  Private Function GetHeaderLine(ByVal line As String) As String

    Dim listTokens() As String
    Dim nMult As Double
    Dim sElev As String

    'Find a line in Light.ini File that has latitude, longitude, altitude and heading  _
    'Get the latitude, longitude, altitude and heading of each light point (if they exist)  _

    GetHeaderLine = ""

    If line.Trim <> "" Then

      listTokens = Split(line, "|")
      GetHeaderLine = "header"

      '  Get latitude, longitute, altitude and heading from header  _
      If listTokens.Count >= 4 Then
        GetHeaderLine = "latitude"
        ' Decimal points are changed to the local separator before parsing; the 90/"NS" and
        ' 180/"EW" arguments give the limit and hemisphere letters for each coordinate.
        If EvaluatePos(listTokens(0).Trim.Replace(".", sDecSep), nLat_Ref, 90, "NS", False) Then
          GetHeaderLine = "longitude"
          If EvaluatePos(listTokens(1).Trim.Replace(".", sDecSep), nLon_Ref, 180, "EW", False) Then
            GetHeaderLine = ""

            'Get the Elevation of the scenery feature  _
            sElev = listTokens(2).Trim
            nMult = 1
            ' A trailing F marks feet and applies the 0.304801 factor; for any value without F or
            ' M a space is appended, so removing the last character always takes off exactly the
            ' suffix. For example, "120F" gives 36.576 and "35" stays 35.
            If sElev.EndsWith("F", StringComparison.Ordinal) Then
              nMult = 0.304801
            ElseIf Not sElev.EndsWith("M", StringComparison.Ordinal) Then
              sElev += " "
            End If
            Try
              nElev = (Single.Parse(sElev.Substring(0, sElev.Length - 1).Trim.Replace(".", sDecSep))) * nMult
            Catch ex As Exception
              GetHeaderLine = "elevation"
            End Try

            If GetHeaderLine = "" Then
              Try
                nHdg_Ref = (Single.Parse(listTokens(3).Trim.Replace(".", sDecSep)))
              Catch ex As Exception
                GetHeaderLine = "heading"
              End Try

              'Get optional tag from header line  _
              If GetHeaderLine = "" And listTokens.Count = 5 Then
                ' Without a fifth field the tag is the heading rounded to a whole number; for
                ' example, 274.6 gives "_275".
                sTag_Header = "_" & listTokens(4).Trim
              Else
                sTag_Header = "_" & CInt(nHdg_Ref).ToString
              End If
            End If

          End If
        End If
      End If
    End If

  End Function

  ''' <summary>
  ''' Parses name|X|Y|Z|specifiers[|tag] into the shared fields and returns "" when the line is
  ''' usable. On failure it returns the part that failed, or an exception message. The name must
  ''' match an entry in listLights; coordinates accept F or M suffixes like the header. Specifier
  ''' order and defaults then depend on the model type.
  ''' </summary>
  Private Function GetLightDef(ByVal line As String) As String

    Dim nIndex As Integer
    Dim nEnd As Integer
    Dim nMult As Double
    Dim sInfo As String
    Dim nVal As Double
    Dim rnd As Random = New Random
    Dim ex As Exception
    Dim nParam As Integer
    Dim listTokens() As String

    GetLightDef = ""
    If line <> "" Then
      listTokens = Split(line, "|")

      'removes leading and trailing spaces  _
      For iToken As Integer = 0 To listTokens.Count - 1
        listTokens(iToken) = listTokens(iToken).Trim
      Next

      ' Only five or six fields are accepted; any other count returns "light definition".
      If listTokens.Count = 5 Or listTokens.Count = 6 Then
        'Get name of optional tag to line (after |)  _
        sModelName = listTokens(0)

        ' A trailing "_LO" is removed before the lookup and remembered; MakeFileName adds it back
        ' to the model name.
        bLightOnly = sModelName.EndsWith("_LO", StringComparison.OrdinalIgnoreCase)
        If bLightOnly Then
          sModelName = sModelName.Substring(0, sModelName.Length - 3)
        End If

        ' The search runs from the end of the list, so when names repeat, the last entry wins; the
        ' match ignores case.
        nIndex = listLights.Count - 1
        Do Until nIndex < 0
          If listLights(nIndex).Name.Equals(sModelName, _
             StringComparison.OrdinalIgnoreCase) Then
            Exit Do
          End If
          nIndex -= 1
        Loop

        ' Name of ini file  _
        If nIndex >= 0 Then
          iIndex_LightList = nIndex
          nQty_Bulbs = listLights(iIndex_LightList).Qty_Bulbs
          ' The light type is the name up to its first "-"; for example, "Strobe-W" gives
          ' "Strobe".
          nIndex = (sModelName & "-").IndexOf("-")
          If nIndex < 0 Then
            sLightType = sModelName
          Else
            sLightType = sModelName.Substring(0, nIndex)
          End If

          'Get light point (from sim coordinates) and bank angle  _
          ' These variables aren't necessarily in feet - need to find units to convert to feet  _
          nIndex = 1
          Try
            ' Reads fields 1 to 3 into nX, nY and nZ; a value that Single.Parse rejects is caught
            ' below and reported as "light position specification".
            Do Until nIndex >= 4
              sInfo = listTokens(nIndex)

              If sInfo = "" Then Exit Do
              nMult = 1
              If sInfo.EndsWith("F", StringComparison.Ordinal) Then
                nMult = 0.304801
              ElseIf Not sInfo.EndsWith("M", StringComparison.Ordinal) Then
                sInfo += " "
              End If
              nVal = Single.Parse(sInfo.Substring(0, sInfo.Length - 1).Trim.Replace(".", sDecSep)) * nMult
              If nIndex = 1 Then
                nX = nVal
              ElseIf nIndex = 2 Then
                nY = nVal
              Else
                nZ = nVal
              End If
              nIndex += 1
            Loop

            'Get light specifiers  _
            If nIndex = 4 Then
              sParam1 = ""
              sParam2 = ""
              sParam3 = ""
              sParam4 = ""
              sParam5 = ""
              sParam6 = ""
              sParam7 = ""

              nParam = 0
              ' "K" alone or a leading "K/" sets the kill-shadow flag and is removed; for example,
              ' "K/red/2" leaves "red/2".
              bKillShadow = (listTokens(4) & "/").StartsWith("K/", StringComparison.OrdinalIgnoreCase)
              If bKillShadow Then
                If listTokens(4).StartsWith("K/", StringComparison.OrdinalIgnoreCase) Then
                  nEnd = 2
                Else
                  nEnd = 1
                End If
                listTokens(4) = listTokens(4).Substring(nEnd)
              End If

              ' Each pass takes the text before the next "/" and stores the remainder in the
              ' following parameter, which the next pass overwrites. For example, "red/3/5" gives
              ' red, 3 and 5. The seventh parameter keeps everything left, slashes included.
              Do
                nEnd = listTokens(4).IndexOf("/")
                If nEnd >= 0 Then
                  sInfo = listTokens(4).Substring(0, nEnd).Trim
                  listTokens(4) = (listTokens(4) & " ").Substring(nEnd + 1).Trim
                Else
                  sInfo = listTokens(4).Trim
                  listTokens(4) = ""
                End If

                If nParam = 0 Then
                  sParam1 = sInfo
                  sParam2 = listTokens(4)
                ElseIf nParam = 1 Then
                  sParam2 = sInfo
                  sParam3 = listTokens(4)
                ElseIf nParam = 2 Then
                  sParam3 = sInfo
                  sParam4 = listTokens(4)
                ElseIf nParam = 3 Then
                  sParam4 = sInfo
                  sParam5 = listTokens(4)
                ElseIf nParam = 4 Then
                  sParam5 = sInfo
                  sParam6 = listTokens(4)
                ElseIf nParam = 5 Then
                  sParam6 = sInfo
                  sParam7 = listTokens(4)
                  Exit Do
                End If
                If listTokens(4).Trim = "" Then Exit Do
                nParam += 1
              Loop
            End If

          Catch ex
            GetLightDef = "light position specification"
          End Try
        Else
          GetLightDef = "light name"
        End If

        'Get Tag if an extra Bar is passed in in the line  _
        If listTokens.Count = 6 AndAlso listTokens(5) <> "" Then
          ' A non-empty sixth field replaces the header tag for this line only.
          sTag = "_" & listTokens(5).Trim
        End If
      Else
        GetLightDef = "light definition"
      End If
    End If

    'Create the Light Model File if light string is good  _
    'Set optional values to zero - if in Object Files * will be sent in - if in .def file will be ""  _
    If GetLightDef = "" Then
      ' Defaults for this line; each type branch below overrides them only with the specifiers
      ' present.
      nQty_Bulbs = 1
      nRange_NM = 0
      nSpread_H = 0
      nSpread_V = 0
      nTilt = 0
      Try

        ' Omni reads color/quantity/range. A TryParse that fails stores 0; for example, a quantity
        ' of "x" becomes 0 bulbs.
        If sModelName.Equals("Omni", StringComparison.OrdinalIgnoreCase) Then
          sColor_Front = sParam1

          'Get Qty_Bulbs from Object File  _
          If sParam2 <> "" Then
            Integer.TryParse(sParam2, nQty_Bulbs)
          End If

          'Get Range from Object File  _
          If sParam3 <> "" Then
            Integer.TryParse(sParam3.Replace(".", sDecSep), nRange_NM)
          End If

          'Get Xml Light Name
          If sColor_Front = "" OrElse listColor.BinarySearch(New Color(sColor_Front), New Compare_Color) < 0 Then
            ' listColor must be sorted by Compare_Color for this BinarySearch test to be reliable.
            GetLightDef = "color"
          End If

        ElseIf sModelName.Equals("Split", StringComparison.OrdinalIgnoreCase) Then
          sColor_Front = sParam1
          sColor_Back = sParam2

          'Get Qty_Bulbs from Object File  _
          If sParam3 <> "" Then
            Integer.TryParse(sParam3, nQty_Bulbs)
          End If

          'Get Range from Object File  _
          If sParam4 <> "" Then
            Integer.TryParse(sParam4.Replace(".", sDecSep), nRange_NM)
          End If

          ' Split reads front color/back color/quantity/range, and both colors must be known.
          If (sColor_Front = "" OrElse listColor.BinarySearch(New Color(sColor_Front), New Compare_Color) < 0) Or _
             (sColor_Back = "" OrElse listColor.BinarySearch(New Color(sColor_Back), New Compare_Color) < 0) Then
            GetLightDef = "color"
          End If

        ElseIf sModelName.StartsWith("Approach", StringComparison.OrdinalIgnoreCase) Then
          nTilt = 0
          ' Approach types read color/quantity/horizontal spread/vertical spread/tilt/range; the
          ' tilt is 3 when none is given.
          sColor_Front = sParam1

          'Get Qty_Bulbs from Object File  _
          If sParam2 <> "" Then
            Integer.TryParse(sParam2, nQty_Bulbs)
          End If

          'Get nSpread_H from Object File  _
          If sParam3 <> "" Then
            Integer.TryParse(sParam3, nSpread_H)
          End If

          'Get nSpread_V from Object File  _
          If sParam4 <> "" Then
            Integer.TryParse(sParam4, nSpread_V)
          End If

          'Get Tilt from Object File  _
          If sParam5 <> "" Then
            Single.TryParse(sParam5.Replace(".", sDecSep), nTilt)
          Else
            nTilt = 3
          End If

          'Get Range from Object File  _
          If sParam6 <> "" Then
            Integer.TryParse(sParam6.Replace(".", sDecSep), nRange_NM)
          End If

          If sColor_Front = "" OrElse listColor.BinarySearch(New Color(sParam1), New Compare_Color) < 0 Then
            GetLightDef = "color"
          End If

        ElseIf sModelName.StartsWith("Strobe", StringComparison.OrdinalIgnoreCase) Then

          'Only use First Letter of color: R, G, B, W, Y  _
          sColor_Front = (sModelName & "-").Substring(0, (sModelName & "-").IndexOf("-"))
          ' Strobe types take their color from the name and read sequence/flashes, then
          ' seed/quantity/spreads/range. Int32.Parse throws on bad text, and the exception message
          ' is returned as the error.
          nSequence = Int32.Parse(sParam1)
          nFlashes = Int32.Parse(sParam2)

          ' A negative sequence number fixes the spreads at 120 by 180 and the seed at 1, and the
          ' later specifiers are ignored; for example, -3 becomes step 3.
          If nSequence < 0 Then
            nSequence = -nSequence
            nSpread_H = 120
            nSpread_V = 180
            nSeed = 1
          Else
            If sParam3 <> "" Then
              Integer.TryParse(sParam3, nSeed)
            End If

            If sParam4 <> "" Then
              Integer.TryParse(sParam4, nQty_Bulbs)
            End If
            If sParam5 <> "" Then
              Integer.TryParse(sParam5, nSpread_H)
            End If
            If sParam6 <> "" Then
              Integer.TryParse(sParam6, nSpread_V)
            End If

            If sParam7 <> "" Then
              Integer.TryParse(sParam7.Replace(".", sDecSep), nRange_NM)
            End If
          End If

          ' The flash count must be 8, 16 or 32, and the sequence must not exceed it; 5 of 16
          ' passes, while 20 of 16 or 4 of 10 fail.
          If Not (nFlashes = 8 Or nFlashes = 16 Or nFlashes = 32) Or nSequence > nFlashes Then
            GetLightDef = "sequence/flashes number"
          End If

        ElseIf sModelName.StartsWith("PAPI", StringComparison.OrdinalIgnoreCase) Or _
               sModelName.StartsWith("VASI", StringComparison.OrdinalIgnoreCase) Then

          ' PAPI and VASI start from 120/45 spread and a 3.5 tilt and read
          ' quantity/tilt/range/horizontal spread/vertical spread; their color is not checked.
          nSpread_H = 120
          nSpread_V = 45
          nTilt = 3.5

          'Get Qty_Bulbs from Object File  _
          If sParam1 <> "" Then
            Integer.TryParse(sParam1, nQty_Bulbs)
          End If

          'Get nTilt from Object File  _
          If sParam2 <> "" Then
            Single.TryParse(sParam2.Replace(".", sDecSep), nTilt)
          End If

          'Get Range from Object File  _
          If sParam3 <> "" Then
            Integer.TryParse(sParam3.Replace(".", sDecSep), nRange_NM)
          End If

          If sParam4 <> "" Then
            Integer.TryParse(sParam4, nSpread_H)
          End If

          If sParam5 <> "" Then
            Integer.TryParse(sParam5, nSpread_V)
          End If

        ElseIf sModelName.StartsWith("Beacon", StringComparison.OrdinalIgnoreCase) Then

          ' Beacon types read period/on seconds/strobes/quantity/seed/range, with no color check.
          Int32.TryParse(sParam1, nBeacon_Period)
          If sParam2 <> "" Then
            Single.TryParse(sParam2.Replace(".", sDecSep), nBeacon_On_Sec)
          End If
          If sParam3 <> "" Then
            Int32.TryParse(sParam3, nBeacon_Strobes)
          End If
          If sParam4 <> "" Then
            Int32.TryParse(sParam4, nQty_Bulbs)
          End If
          If sParam5 <> "" Then
            Int32.TryParse(sParam5, nSeed)
          End If
          If sParam6 <> "" Then
            Int32.TryParse(sParam6.Replace(".", sDecSep), nRange_NM)
          End If
          ' The name Beacon_S always gets 30 strobes, whatever the third specifier says.
          If sModelName.Equals("Beacon_S", StringComparison.OrdinalIgnoreCase) Then
            nBeacon_Strobes = 30
          End If

        Else  ' Default Lights here                                      COLOR                Qty                    Range_NM  _

          'Get Xml Light Name
          sColor_Front = sParam1

          'Get Qty_Bulbs from Object File  _
          If sParam2 <> "" Then
            Integer.TryParse(sParam2, nQty_Bulbs)
          End If

          'Get Range from Object File  _
          If sParam3 <> "" Then
            Integer.TryParse(sParam3.Replace(".", sDecSep), nRange_NM)
          End If

          'Get Xml Light Name
          If sColor_Front = "" OrElse listColor.BinarySearch(New Color(sColor_Front), New Compare_Color) < 0 Then
            GetLightDef = "color"
          End If

        End If

        ' Range values over 100 are divided by 1670 and rounded, with a minimum of 1; for example,
        ' 5000 becomes 3 and 150 becomes 1.
        If nRange_NM > 100 Then
          nRange_NM = Math.Max(CInt(nRange_NM / 1670), 1)

        End If

      Catch ex
        ' Any exception in the type-specific parsing becomes the error word reported at this line.
        GetLightDef = ex.Message
      End Try

    End If

  End Function

  ''' <summary>
  ''' Builds the same Omni, Split and Approach names as MakeFileName, without the "_LO" suffix. For
  ''' other types it leaves sFileName_New as it was, and it returns "" unless an exception occurs.
  ''' </summary>
  Private Function MakeFileName_SO(ByRef sFileName_New As String) As String

    'sColor_Front and sColor_Back come in as LIBRARY LIGHTS  -  yellow-TDZL  _
    Dim sColor_Front_Short As String
    Dim sColor_Back_Short As String

    Dim nIndex As Integer

    MakeFileName_SO = ""

    If sColor_Front IsNot Nothing Then
      sColor_Front_Short = sColor_Front
      nIndex = sColor_Front_Short.IndexOf("-")
      If nIndex > 0 Then
        sColor_Front_Short = (sColor_Front_Short & " ").Substring(nIndex + 1).Trim
      End If
    Else
      sColor_Front_Short = ""
    End If

    If sColor_Back IsNot Nothing Then
      sColor_Back_Short = sColor_Back
      nIndex = sColor_Back_Short.IndexOf("-")
      If nIndex > 0 Then
        sColor_Back_Short = (sColor_Back_Short & " ").Substring(nIndex + 1).Trim
      End If
    Else
      sColor_Back_Short = ""
    End If

    Try

      'Omni  _
      If sModelName.Equals("Omni", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & (sColor_Front_Short)

        'Split  _
        'Add _ between model name and color code  _
        'Add optional tag  _
      ElseIf sModelName.Equals("Split", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & sColor_Front_Short & "-" & sColor_Back_Short
        If Not sColor_Front_Short.Equals(sColor_Back_Short, StringComparison.OrdinalIgnoreCase) Then
          sFileName_New = sFileName_New & sTag
        End If

        'Approach  _
        'Add _ between model name and color code  _
        'Add optional tag  _
      ElseIf sModelName.StartsWith("Approach", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & sColor_Front_Short & sTag
      End If

    Catch ex As Exception
      MakeFileName_SO = ex.Message
    End Try

  End Function

  ''' <summary>
  ''' Builds the model name that is also used for the .ini file and the model's ElementName. It
  ''' returns "" on success, or an exception message, for example when no model name has been set.
  ''' </summary>
  Private Function MakeFileName(ByRef sFileName_New As String) As String

    'sColor_Front and sColor_Back come in as LIBRARY LIGHTS  -  yellow-TDZL  _
    Dim sColor_Front_Short As String
    Dim sColor_Back_Short As String

    Dim nIndex As Integer

    MakeFileName = ""

    If sColor_Front IsNot Nothing Then
      sColor_Front_Short = sColor_Front
      nIndex = sColor_Front_Short.IndexOf("-")
      ' Only the text after the first "-" is kept, unless the dash comes first; for example,
      ' "yellow-TDZL" becomes "TDZL".
      If nIndex > 0 Then
        sColor_Front_Short = (sColor_Front_Short & " ").Substring(nIndex + 1).Trim
      End If
    Else
      sColor_Front_Short = ""
    End If

    If sColor_Back IsNot Nothing Then
      sColor_Back_Short = sColor_Back
      nIndex = sColor_Back_Short.IndexOf("-")
      If nIndex > 0 Then
        sColor_Back_Short = (sColor_Back_Short & " ").Substring(nIndex + 1).Trim
      End If
    Else
      sColor_Back_Short = ""
    End If

    sFileName_New = ""
    Try

      'Omni  _
      If sModelName.Equals("Omni", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & (sColor_Front_Short)

        'Split  _
        'Add _ between model name and color code  _
        'Add optional tag  _
      ElseIf sModelName.Equals("Split", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & sColor_Front_Short & "-" & sColor_Back_Short
        ' A Split with matching front and back colors gets no tag, so all such lights share one
        ' model.
        If Not sColor_Front_Short.Equals(sColor_Back_Short, StringComparison.OrdinalIgnoreCase) Then
          sFileName_New = sFileName_New & sTag
        End If

        'Approach  _
        'Add _ between model name and color code  _
        'Add optional tag  _
      ElseIf sModelName.StartsWith("Approach", StringComparison.OrdinalIgnoreCase) Then
        sFileName_New = sModelName & "_" & sColor_Front_Short & sTag

      ElseIf sModelName.StartsWith("Strobe", StringComparison.OrdinalIgnoreCase) Then
        ' For example, "Strobe-W" with sequence 3 of 16 and the header tag "_90" gives
        ' "Strobe-W_3of16_90".
        sFileName_New = sModelName & "_" & nSequence.ToString & "of" & nFlashes.ToString & sTag

      ElseIf sModelName.Equals("Beacon", StringComparison.OrdinalIgnoreCase) Then
        ' Only the exact name "Beacon" gets the period, on seconds and strobes in its name; other
        ' Beacon names fall through to name plus tag.
        sFileName_New = sModelName & "_" & nBeacon_Period.ToString & "-" & _
                   nBeacon_On_Sec.ToString & "-" & nBeacon_Strobes.ToString & sTag
      Else
        sFileName_New = sModelName & sTag

      End If

      If bLightOnly Then
        sFileName_New = sFileName_New & "_LO"
      End If

    Catch ex As Exception
      ' An exception message here becomes the error word OBJsFromDef reports.
      MakeFileName = ex.Message
    End Try

  End Function

  ''' <summary>
  ''' Builds the Model for the current light from the list entry's defaults. It then applies this
  ''' line's positive spread, tilt and range values, reuses GUIDs from the stored .ini, and finally
  ''' fills in the light commands.
  ''' </summary>
  Private Sub CreateModel(ByRef lightModel As Model)

    Dim s1 As String
    Dim sParamName As String
    Dim rnd As Random = New Random
    Dim nIndex As Integer

    ' The ByRef parameter is replaced, so the caller's variable ends up holding this new instance.
    lightModel = New Model
    lightModel.ElementName = sFileName
    lightModel.LightOnly = bLightOnly
    lightModel.QtyBulbs = nQty_Bulbs
    lightModel.LightTypeIndex = iIndex_LightList
    ' Defaults come from the matched light-type entry as text; a value that cannot be parsed
    ' leaves 0.
    Integer.TryParse(listLights(lightModel.LightTypeIndex).Spread_H, lightModel.Spread_H)
    Integer.TryParse(listLights(lightModel.LightTypeIndex).Spread_V, lightModel.Spread_V)
    Single.TryParse(listLights(lightModel.LightTypeIndex).Range_NM.Replace(".", sDecSep), lightModel.Range_NM)

    ' Scaled by the same rule as in GetLightDef, so a default range of 5000 becomes 3.
    If lightModel.Range_NM > 100 Then
      lightModel.Range_NM = Math.Max(CInt(lightModel.Range_NM / 1670), 1)
    End If
    lightModel.BaseModel = listLights(lightModel.LightTypeIndex).BaseModel

    lightModel.Heading = nHdg_Ref
    'Strobes have the line color (no color param) as the color for bulb strobes and bulbs  _
    If sLightType.StartsWith("STROBE", StringComparison.OrdinalIgnoreCase) Then
      ' Strobes keep the color taken from their name and carry their sequence, flash count and
      ' seed.
      lightModel.Strobe_Sequence = nSequence
      lightModel.Strobe_Flashes = nFlashes
      lightModel.Start_Seed = nSeed
      lightModel.Color_Front = sColor_Front

      'Beacons are not a different color from the DEF Line  _
    ElseIf sLightType.Equals("BEACON", StringComparison.OrdinalIgnoreCase) Then
      ' A light type of exactly "BEACON" gets a fixed color and heading 0 and carries its timing
      ' fields.
      lightModel.Color_Front = "BEACON"
      lightModel.Beacon_Period = nBeacon_Period
      lightModel.Beacon_On_Sec = nBeacon_On_Sec
      lightModel.Beacon_Strobes = nBeacon_Strobes
      lightModel.Start_Seed = nSeed
      lightModel.Heading = 0

      'Omni Lights don't have an angle, so no Heading  _
    ElseIf sLightType.Equals("OMNI", StringComparison.OrdinalIgnoreCase) Then
      lightModel.Heading = 0
      lightModel.Color_Front = sColor_Front

      'Other models are colored from params  _
    Else
      lightModel.Color_Front = sColor_Front
      lightModel.Color_Back = sColor_Back
      ' Shadows are turned off by the K flag, or for any Approach variant other than plain
      ' "Approach"; for example, "Approach-ALSF" is affected but "Approach" is not.
      lightModel.KillShadow = bKillShadow OrElse (sModelName.StartsWith("APPROACH", StringComparison.OrdinalIgnoreCase) AndAlso Not sModelName.Equals("Approach", StringComparison.OrdinalIgnoreCase))

    End If

    ' Only positive line values replace the defaults, so the zeros GetLightDef starts with leave
    ' the light-type settings in place.
    If nSpread_H > 0 Then
      lightModel.Spread_H = nSpread_H
    End If
    If nSpread_V > 0 Then
      lightModel.Spread_V = nSpread_V
    End If
    If nTilt > 0 Then
      lightModel.Slope = nTilt
    End If
    If nRange_NM > 0 Then
      lightModel.Range_NM = nRange_NM
    End If

    'Get the Guid to Attach and Call For the Object from the .ini file instead of the General Section in BGL_Direct.ini  _
    'ONLY FOR GUID TO CALL - GUID TO ATTACH NOT INPUT  _
    For Each sParamName In listINI_This
      ' Only "key = value" lines with a non-empty key are read; a later line with the same key
      ' replaces an earlier value.
      nIndex = sParamName.IndexOf("=")
      If nIndex > 0 Then
        s1 = sParamName.Substring(0, nIndex).Trim
        sParamName = sParamName.Substring(nIndex + 1).Trim
        If s1.Equals("Guid to Call", StringComparison.OrdinalIgnoreCase) Then
          lightModel.Guid_Call = sParamName
        ElseIf s1.Equals("Guid to Attach", StringComparison.OrdinalIgnoreCase) Then
          lightModel.Guid_Attach = sParamName
        End If
      End If
    Next

    ' When no GUID was stored, a new one is generated; keeping the stored ones lets a rebuilt .ini
    ' match its file so it is not rewritten.
    If lightModel.Guid_Call = "" Then
      lightModel.Guid_Call = GuidToFS9Format(System.Guid.NewGuid.ToString)
    End If
    If lightModel.Guid_Attach = "" Then
      lightModel.Guid_Attach = GuidToFS9Format(System.Guid.NewGuid.ToString)
    End If

    'Fill Model Light Commands  _
    AddLightChars(lightModel)

  End Sub

#End Region

End Class
