''' <summary>
''' Reads every .xml file in the XML folder beside the executable and turns each into an airport
''' record plus light objects, all stored in Common. For each file, the Airport element is found by
''' its ident in Common.listAirports or appended to it, and then gets its position, operating hours
''' and PCL settings. Every SimObject element is parsed into a Common.SimObject tied to that airport
''' by index. Its values are converted to radians, feet and tangents, and the object goes into one
''' of seven per-type lists that persist across files. After each file, Common.listSimObjects is
''' rebuilt from those lists in a fixed type order, and the Start/End index pairs in Common are set
''' so callers can scan one type as a contiguous range. The first file that fails to load or parse
''' stops the whole scan with a message.
''' </summary>
Module XML
    ''' <summary>
    ''' Must run before any code reads Common.listSimObjects or its Start/End indices, since both
    ''' are cleared and rebuilt here. Common.listAirports is only appended to, so a later call
    ''' reuses existing airports by name.
    ''' </summary>
    Friend Sub GetSimObjects()
        Dim XMLDoc As New System.Xml.XmlDocument
        Dim XMLNode As System.Xml.XmlNode
        Dim XMLnodeList As System.Xml.XmlNodeList
        Dim airport As Common.Airport = New Common.Airport()
        Dim simObj As Common.SimObject
        Dim blnLatKnown, blnLonKnown As Boolean
        Dim i, j As Integer
        ' These seven lists live for the whole call, so objects from earlier files stay in them
        ' and are included again each time listSimObjects is rebuilt below.
        Dim approachSimObjects As New List(Of Common.SimObject)      ' Build lists of Sim Objects by Sim Object Type
        Dim strobeSimObjects As New List(Of Common.SimObject)
        Dim splitSimObjects As New List(Of Common.SimObject)
        Dim papiSimObjects As New List(Of Common.SimObject)
        Dim wigwagSimObjects As New List(Of Common.SimObject)
        Dim omniSimObjects As New List(Of Common.SimObject)
        Dim beaconSimObjects As New List(Of Common.SimObject)
        ' Emptied up front so that a call which finds no usable file leaves no objects from a
        ' previous call.
        Common.listSimObjects.Clear()

        ' Only files directly in the XML folder under the startup path are read; subfolders are
        ' ignored.
        For Each xmlFilename As String In My.Computer.FileSystem.GetFiles(
            Application.StartupPath & "\XML", FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            ' Reset per file: they record whether this file gave the airport a latitude and
            ' longitude, either from the Airport element or from the first placement.
            blnLatKnown = False : blnLonKnown = False
            Try
                ' The same XmlDocument is reused for every file; Load replaces its previous
                ' content.
                XMLDoc.Load(xmlFilename)
                If (XMLDoc.ChildNodes.Count > 0) Then
                    ' The AFLT element must be the document's root element; a declaration or
                    ' comment may stand before it. A file with another root is skipped without
                    ' a message.
                    If XMLDoc.DocumentElement.Name.Equals("AFLT", System.StringComparison.OrdinalIgnoreCase) Then
                        ' Only the first child node of AFLT is checked, so the Airport element
                        ' must come first, with no comment or other node ahead of it.
                        XMLNode = XMLDoc.DocumentElement.FirstChild
                        ' i stays -1 unless an Airport element with an ident is found, and -1
                        ' sends the file to the "does not appear to be" message below.
                        i = -1
                        If XMLNode.Name.Equals("Airport") Then
                            For Each xmlAttribute As System.Xml.XmlAttribute In XMLNode.Attributes
                                If xmlAttribute.Name.Equals("ident", System.StringComparison.OrdinalIgnoreCase) Then
                                    ' Does an AirPort with this Name already exist?
                                    For i = Common.listAirports.Count - 1 To 0 Step -1
                                        If Common.listAirports(i).Name.Equals(xmlAttribute.Value) Then Exit For
                                    Next i
                                    ' The search runs from the end and compares names
                                    ' case-sensitively; when nothing matches, the loop leaves i at
                                    ' -1, and the new airport's index is the count taken before
                                    ' Add.
                                    If i < 0 Then
                                        ' No, an Airport with this Name does not exist so create a new Airport
                                        i = Common.listAirports.Count
                                        airport = New Common.Airport()
                                        airport.Name = xmlAttribute.Value
                                        Common.listAirports.Add(airport)
                                    End If
                                End If
                            Next xmlAttribute
                            ' Lat and lon are read in a second pass so they land on the right
                            ' airport even when they appear before ident in the element.
                            If i >= 0 Then
                                For Each xmlAttribute As System.Xml.XmlAttribute In XMLNode.Attributes
                                    If xmlAttribute.Name.Equals("lat", System.StringComparison.OrdinalIgnoreCase) Then
                                        ' GetNumericPos yields degrees, converted here to radians;
                                        ' for example 45 becomes about 0.7854.
                                        Common.listAirports(i).Lat = Geography.GetNumericPos(xmlAttribute.Value, False) * (Math.PI / 180)
                                        blnLatKnown = True
                                    ElseIf xmlAttribute.Name.Equals("lon", System.StringComparison.OrdinalIgnoreCase) Then
                                        Common.listAirports(i).Lon = Geography.GetNumericPos(xmlAttribute.Value, False) * (Math.PI / 180)
                                        blnLonKnown = True
                                    End If
                                Next xmlAttribute
                            End If
                        End If
                        ' PosnKnown only ever turns on: once an earlier file set both coordinates
                        ' for this ident, a later file keeps it true even without lat and lon.
                        If i >= 0 Then Common.listAirports(i).PosnKnown = Common.listAirports(i).PosnKnown Or (blnLatKnown And blnLonKnown)
                        If i >= 0 Then
                            ' Because listAirports(i) is assigned through directly above, Airport
                            ' is a class, so this variable refers to the stored entry and the
                            ' values below are written onto it.
                            airport = Common.listAirports(i)
                            ' Only direct child elements of Airport are scanned here; SimObject
                            ' elements are collected separately below.
                            For Each xmlelement As System.Xml.XmlElement In XMLNode.SelectNodes("*")
                                If xmlelement.Name.Equals("OperatingHours") Then
                                    For Each xmlAttribute As System.Xml.XmlAttribute In xmlelement.Attributes
                                        If xmlAttribute.Name.Equals("Opens", System.StringComparison.OrdinalIgnoreCase) Then
                                            ' Integer.Parse throws on non-numeric text, which ends
                                            ' the whole scan through the Catch at the bottom.
                                            airport.Opens = Integer.Parse(xmlAttribute.Value)
                                        ElseIf xmlAttribute.Name.Equals("Closes", System.StringComparison.OrdinalIgnoreCase) Then
                                            airport.Closes = Integer.Parse(xmlAttribute.Value)
                                        End If
                                    Next xmlAttribute
                                ElseIf xmlelement.Name.Equals("PCL") Then
                                    For Each xmlAttribute As System.Xml.XmlAttribute In xmlelement.Attributes
                                        If xmlAttribute.Name.Equals("Clicks", System.StringComparison.OrdinalIgnoreCase) Then
                                            airport.PCL_Clicks = Integer.Parse(xmlAttribute.Value)
                                        ElseIf xmlAttribute.Name.Equals("Trigger", System.StringComparison.OrdinalIgnoreCase) Then
                                            airport.PCL_Trigger = xmlAttribute.Value
                                        ElseIf xmlAttribute.Name.Equals("Tune", System.StringComparison.OrdinalIgnoreCase) Then
                                            ' Tune is kept as text with three zeros appended, so
                                            ' "122.8" becomes "122.8000".
                                            airport.PCL_Tune = xmlAttribute.Value & "000"
                                        ElseIf xmlAttribute.Name.Equals("AutoOff", System.StringComparison.OrdinalIgnoreCase) Then
                                            airport.PCL_AutoOff = Integer.Parse(xmlAttribute.Value)
                                        End If
                                    Next xmlAttribute
                                End If
                            Next xmlelement
                            ' Store new SimObject entry
                            XMLnodeList = XMLDoc.GetElementsByTagName("SimObject")
                            ' GetElementsByTagName returns SimObject elements anywhere in the
                            ' document, matched case-sensitively, not only those under Airport.
                            For Each simObjectNode As System.Xml.XmlNode In XMLnodeList
                                simObj = New Common.SimObject
                                ' Index_AP ties each object to its airport's position in
                                ' Common.listAirports.
                                simObj.Index_AP = i : simObj.ID = 0
                                For Each xmlAttribute As System.Xml.XmlAttribute In simObjectNode.Attributes
                                    If xmlAttribute.Name.Equals("Name", System.StringComparison.OrdinalIgnoreCase) Then
                                        simObj.Name = xmlAttribute.Value
                                    End If
                                Next xmlAttribute
                                For Each xmlnode2 As System.Xml.XmlNode In simObjectNode.ChildNodes
                                    If xmlnode2.Name.Equals("Placement", System.StringComparison.OrdinalIgnoreCase) Then
                                        For Each xmlAttribute As System.Xml.XmlAttribute In xmlnode2.Attributes
                                            If xmlAttribute.Name.Equals("Lat", System.StringComparison.OrdinalIgnoreCase) Then
                                                simObj.Lat = Geography.GetNumericPos(xmlAttribute.Value, False) * (Math.PI / 180)
                                                ' If this file gave no airport latitude and the
                                                ' airport has no known position, the first placement
                                                ' latitude is copied to the airport; later
                                                ' placements leave it alone because blnLatKnown is
                                                ' then set.
                                                If (Not blnLatKnown) And (Common.listAirports(i).PosnKnown = False) Then
                                                    Common.listAirports(i).Lat = simObj.Lat
                                                    blnLatKnown = True
                                                End If
                                            ElseIf xmlAttribute.Name.Equals("Lon", System.StringComparison.OrdinalIgnoreCase) Then
                                                simObj.Lon = Geography.GetNumericPos(xmlAttribute.Value, False) * (Math.PI / 180)
                                                If (Not blnLonKnown) And (Common.listAirports(i).PosnKnown = False) Then
                                                    Common.listAirports(i).Lon = simObj.Lon
                                                    blnLonKnown = True
                                                End If
                                            ElseIf xmlAttribute.Name.Equals("Alt", System.StringComparison.OrdinalIgnoreCase) Then
                                                Dim blnFeet As Boolean
                                                ' Alt ends in F for feet or M for metres, and the
                                                ' suffix is stripped from the attribute in the
                                                ' loaded document before parsing. Without F the
                                                ' number is taken as metres: "30M" and "30" both
                                                ' give 30 x 3.28083 = 98.42 ft, while "100F" stays
                                                ' 100.
                                                blnFeet = xmlAttribute.Value.EndsWith("F", System.StringComparison.OrdinalIgnoreCase)
                                                If blnFeet Or xmlAttribute.Value.EndsWith("M", System.StringComparison.OrdinalIgnoreCase) Then
                                                    xmlAttribute.Value = xmlAttribute.Value.Substring(0, xmlAttribute.Value.Length - 1)
                                                End If
                                                ' When the text does not parse, TryParse sets Alt_F
                                                ' to 0.
                                                Single.TryParse(xmlAttribute.Value, simObj.Alt_F)
                                                If Not blnFeet Then simObj.Alt_F *= 3.28083F
                                            ElseIf xmlAttribute.Name.Equals("Agl", System.StringComparison.OrdinalIgnoreCase) Then
                                                ' Only the text True, in any letter case, sets AGL;
                                                ' any other value clears it.
                                                simObj.AGL = (xmlAttribute.Value.Equals("True", System.StringComparison.OrdinalIgnoreCase))
                                            ElseIf xmlAttribute.Name.Equals("Hdg", System.StringComparison.OrdinalIgnoreCase) Then
                                                Single.TryParse(xmlAttribute.Value, simObj.Hdg)
                                                simObj.Hdg *= CSng(Math.PI / 180)
                                            End If
                                        Next xmlAttribute
                                    ElseIf xmlnode2.Name.Equals("Model", System.StringComparison.OrdinalIgnoreCase) Then
                                        For Each xmlAttribute As System.Xml.XmlAttribute In xmlnode2.Attributes
                                            If xmlAttribute.Name.Equals("SimTitle", System.StringComparison.OrdinalIgnoreCase) Then
                                                simObj.Title = xmlAttribute.Value
                                            ElseIf xmlAttribute.Name.Equals("Type", System.StringComparison.OrdinalIgnoreCase) Then
                                                ' Searches the type names from the end. With no
                                                ' case-insensitive match, the loop exits with j =
                                                ' -1, and that -1 later keeps the object out of
                                                ' every list.
                                                For j = Common.A_TYPE_STRING.Count - 1 To 0 Step -1
                                                    If xmlAttribute.Value.Equals(Common.A_TYPE_STRING(j), System.StringComparison.OrdinalIgnoreCase) Then Exit For
                                                Next j
                                                simObj.Type = j
                                            End If
                                        Next xmlAttribute
                                        For Each xmlnode3 As System.Xml.XmlNode In xmlnode2.ChildNodes
                                            If xmlnode3.Name.Equals("ConditionalVisibility", System.StringComparison.OrdinalIgnoreCase) Then
                                                For Each xmlAttribute As System.Xml.XmlAttribute In xmlnode3.Attributes
                                                    If xmlAttribute.Name.Equals("Heading", System.StringComparison.OrdinalIgnoreCase) Then
                                                        ' Heading is converted to radians and wrapped into
                                                        ' the range -pi to pi; for example, 270 gives 4.712,
                                                        ' minus 2 pi is -1.571.
                                                        Single.TryParse(xmlAttribute.Value, simObj.Facing)
                                                        simObj.Facing *= CSng(Math.PI / 180)
                                                        If simObj.Facing > Math.PI Then simObj.Facing -= CSng(Math.PI * 2)
                                                    ElseIf xmlAttribute.Name.Equals("Spread_H", System.StringComparison.OrdinalIgnoreCase) Then
                                                        Single.TryParse(xmlAttribute.Value, simObj.Spread_H)
                                                        simObj.Spread_H *= CSng(Math.PI / 180)
                                                    ElseIf xmlAttribute.Name.Equals("Spread_V", System.StringComparison.OrdinalIgnoreCase) Then
                                                        ' Spread_V is kept as the tangent of the vertical
                                                        ' angle, so 10 degrees becomes 0.1763; 90 degrees or
                                                        ' more, where the tangent grows without bound, is
                                                        ' stored as 1.
                                                        Single.TryParse(xmlAttribute.Value, simObj.Spread_V)
                                                        If simObj.Spread_V < 90 Then
                                                            simObj.Spread_V = Math.Tan(simObj.Spread_V * (Math.PI / 180))
                                                        Else
                                                            simObj.Spread_V = 1
                                                        End If
                                                    ElseIf xmlAttribute.Name.Equals("PCL", System.StringComparison.OrdinalIgnoreCase) Then
                                                        ' CBool accepts True, False or numeric text; any
                                                        ' other text throws and ends the scan through the
                                                        ' Catch.
                                                        simObj.PCL = CBool(xmlAttribute.Value)
                                                    End If
                                                Next xmlAttribute
                                            ElseIf xmlnode3.Name.Equals("Flash", System.StringComparison.OrdinalIgnoreCase) Then
                                                If simObj.Title.StartsWith("CYCD_Tower_Beacon") Then
                                                    j = j
                                                End If
                                                For Each xmlAttribute As System.Xml.XmlAttribute In xmlnode3.Attributes
                                                    If xmlAttribute.Name.Equals("Duration_Seq", System.StringComparison.OrdinalIgnoreCase) Then
                                                        ' Each flash timing field is left at 0 when its text
                                                        ' does not parse.
                                                        Integer.TryParse(xmlAttribute.Value, simObj.Duration_Seq)
                                                    ElseIf xmlAttribute.Name.Equals("Flashes", System.StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmlAttribute.Value, simObj.Flashes)
                                                    ElseIf xmlAttribute.Name.Equals("Duration_Flash", System.StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmlAttribute.Value, simObj.Duration_Flash)
                                                    ElseIf xmlAttribute.Name.Equals("SeqNum", System.StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmlAttribute.Value, simObj.SeqNum)
                                                    End If
                                                Next xmlAttribute
                                            ElseIf xmlnode3.Name.Equals("PAPI_VASI", System.StringComparison.OrdinalIgnoreCase) Then
                                                For Each xmlAttribute As System.Xml.XmlAttribute In xmlnode3.Attributes
                                                    If xmlAttribute.Name.Equals("Slope", System.StringComparison.OrdinalIgnoreCase) Then
                                                        ' Slope is read in degrees and stored in radians.
                                                        Single.TryParse(xmlAttribute.Value, simObj.GlideSlope)
                                                        simObj.GlideSlope *= CSng(Math.PI / 180)
                                                    ElseIf xmlAttribute.Name.Equals("Type", System.StringComparison.OrdinalIgnoreCase) Then
                                                        simObj.GSType = xmlAttribute.Value
                                                    End If
                                                    ' The Select runs after each attribute, so the
                                                    ' tangents are recomputed once both Slope and Type
                                                    ' have been read. With a 3 degree slope, the four
                                                    ' PAPI boundaries fall at 2.5, 2.833, 3.167 and 3.5
                                                    ' degrees.
                                                    Select Case simObj.GSType.ToUpper
                                                        Case "PAPI-LEFT", "PAPI-RIGHT"
                                                            simObj.Tan_GS1 = Math.Tan(simObj.GlideSlope - 0.5 * (Math.PI / 180))
                                                            simObj.Tan_GS2 = Math.Tan(simObj.GlideSlope - 0.167 * (Math.PI / 180))
                                                            simObj.Tan_GS3 = Math.Tan(simObj.GlideSlope + 0.167 * (Math.PI / 180))
                                                            simObj.Tan_GS4 = Math.Tan(simObj.GlideSlope + 0.5 * (Math.PI / 180))
                                                        ' The two-light PAPI uses boundaries a quarter
                                                        ' degree either side of the slope, so 3 degrees
                                                        ' gives 2.75 and 3.25.
                                                        Case "PAPI-2-LEFT", "PAPI-2-RIGHT"
                                                            simObj.Tan_GS1 = Math.Tan(simObj.GlideSlope - (1 / 4) * (Math.PI / 180))
                                                            simObj.Tan_GS2 = Math.Tan(simObj.GlideSlope + (1 / 4) * (Math.PI / 180))
                                                        Case "VASI", "VASI-2", "VASI-3"
                                                            ' VASI uses only the upper boundary, in Tan_GS1.
                                                            simObj.Tan_GS1 = Math.Tan(simObj.GlideSlope + (1 / 4) * (Math.PI / 180))
                                                    End Select
                                                Next xmlAttribute
                                            End If
                                        Next xmlnode3
                                    End If
                                Next xmlnode2 ' SimObject Child Nodes Loop
                                ' Objects without a SimTitle or with an unrecognised type are
                                ' dropped; in Visual Basic a Nothing title compares equal to an
                                ' empty string.
                                If (simObj.Title <> "") And (simObj.Type <> -1) Then
                                    Select Case simObj.Type
                                        Case Common.SimObjects.Omni : omniSimObjects.Add(simObj)
                                        Case Common.SimObjects.Split : splitSimObjects.Add(simObj)
                                        Case Common.SimObjects.Approach : approachSimObjects.Add(simObj)
                                        Case Common.SimObjects.Strobe : strobeSimObjects.Add(simObj)
                                        ' PAPI and VASI share one range, as do Beacon and Group_1,
                                        ' so code reading those ranges must check Type to tell
                                        ' them apart.
                                        Case Common.SimObjects.PAPI, Common.SimObjects.VASI : papiSimObjects.Add(simObj)
                                        Case Common.SimObjects.Wigwag : wigwagSimObjects.Add(simObj)
                                        Case Common.SimObjects.Beacon, Common.SimObjects.Group_1 : beaconSimObjects.Add(simObj)
                                    End Select
                                End If
                            Next simObjectNode    ' Sim Object loop
                            ' The combined list is rebuilt after each file from the accumulated
                            ' per-type lists. After the last file it holds every file's objects in
                            ' the order Split, Approach, Strobe, PAPI, Wigwag, Beacon, Omni.
                            Common.listSimObjects.Clear()
                            Common.iSimObjects_Split_Start = 0
                            Common.listSimObjects.AddRange(splitSimObjects)
                            ' End indices are inclusive, and an empty group gets End = Start - 1.
                            ' For example, with 3 split objects and no approach objects, Split is
                            ' 0 to 2 and Approach has Start 3 and End 2, so a For loop over it
                            ' runs zero times.
                            Common.iSimObjects_Split_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_Approach_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(approachSimObjects)
                            Common.iSimObjects_Approach_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_Strobe_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(strobeSimObjects)
                            Common.iSimObjects_Strobe_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_PAPI_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(papiSimObjects)
                            Common.iSimObjects_PAPI_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_Wigwag_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(wigwagSimObjects)
                            Common.iSimObjects_Wigwag_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_Beacon_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(beaconSimObjects)
                            Common.iSimObjects_Beacon_End = Common.listSimObjects.Count - 1
                            Common.iSimObjects_Omni_Start = Common.listSimObjects.Count
                            Common.listSimObjects.AddRange(omniSimObjects)
                            Common.iSimObjects_Omni_End = Common.listSimObjects.Count - 1
                        Else
                            ' Shown when the root is AFLT but its first child is not an Airport
                            ' element with an ident.
                            MsgBox("""" & xmlFilename & """ does not appear to be an AFLT SimObjects XML file.")
                        End If ' SimObject XML
                    End If
                End If  ' XML Doc
            Catch ex As Exception
                ' Any load or parse error stops the scan here: later files are not read, and
                ' listSimObjects keeps whatever the last completed file built.
                MsgBox("Unable to load " & xmlFilename & vbCrLf & vbCrLf & ex.Message)
                Exit Sub
            End Try
        Next xmlFilename
    End Sub
End Module
