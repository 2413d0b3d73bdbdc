' Builds assembler text for scenery light blocks. makeLightASM stores the model and its light type
' in module fields, writes separation planes from heading, slope and spread, then hands off to one
' generator per model type. Each generator places its individual lights through MakeBGL_LIGHTS.
' MakeBGL_LIGHTS shifts each position by the attachment point, widens the X/Y/Z extents, records a
' colour and position entry in Common.listAttachpt_Colors, and writes the BGL_LIGHT lines.
' LocalVars sizes its flag table from that list, so it is complete only after makeLightASM has
' filled it. MakePCL_9 separately writes the trigger test, optional auto-off timer and
' operating-hours checks that jump to labels such as lightsOff and insideOperatingHours.
Imports System.Globalization
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Module MakeLight_9
    ''' <summary>
    ''' makeLightASM sets this field and the private generators read it, so those generators are
    ''' only meaningful after makeLightASM has stored the current model.
    ''' </summary>
    Dim model As Common.Model
    ''' <summary>
    ''' Light definition picked by model.LightTypeIndex; its Posn count decides how many light
    ''' positions the generators loop over.
    ''' </summary>
    Dim light As Common.Light
    ''' <summary>
    ''' A single shared generator supplies the beacon's random starting counter, so every beacon
    ''' block starts at a different point in its cycle.
    ''' </summary>
    Dim random As Random = New Random()
    ''' <summary>
    ''' When nonzero, on/off flag writes are emitted per light; when negative, the BGL_LIGHT lines
    ''' are left out, because MakeBGL_LIGHTS only writes lights when this is zero or more.
    ''' </summary>
    Dim fSetLocalVars As Integer
    ''' <summary>
    ''' Only ever widened by MakeBGL_LIGHTS and never reset in this module (the fields are private
    ''' to it), so the extents accumulate across every model processed.
    ''' </summary>
    Dim Xmin, Xmax As Single
    Dim Ymin, Ymax As Single
    Dim Zmin, Zmax As Single
    ''' <summary>
    ''' Counts lights whose position parsed successfully; MakeBGL_LIGHTS uses it to pick each
    ''' light's real4 slot in the flagOnOff table.
    ''' </summary>
    Dim nLight As Integer           'Index number for Lights
    ''' <summary>
    ''' Number of identical BGL_LIGHT lines per position; the beacon strobe overrides it to 5 for
    ''' the time it is being written.
    ''' </summary>
    Dim nQtyBulbs As Integer

    ''' <summary>
    ''' Appends, in order, the separation planes, the type-specific light code and the closing
    ''' labels endLightsOn, lightsOff and end_BGL_LIGHTs, which the generated jumps target.
    ''' </summary>
    Friend Sub makeLightASM(ByRef model_ As Common.Model, ByRef listASM As List(Of String), ByVal fLocalVars_ As Integer)
        model = model_
        fSetLocalVars = fLocalVars_
        ' Cleared before any light is generated, so the list holds only this model's attachment
        ' points when LocalVars counts it later.
        Common.listAttachpt_Colors.Clear()
        light = Common.listLights.Item(model.LightTypeIndex)
        nQtyBulbs = model.QtyBulbs
        ' Reset so the first light placed for this model writes its on flag at offset 2 of
        ' flagOnOff.
        nLight = 0

        ' Add any separation planes
        If model.Type = 2 Then
            ' IF BackLight then only have a front plane
            listASM.Add(SeparationPlane("backLight", model.Heading, 90, True) & "  ; heading " & model.Heading & vbCrLf)
        Else
            ' Horizontal spread becomes two side planes mirrored about the heading, e.g. Spread_H
            ' 60 gives nSpread 60, so planes face Heading+60 and Heading-60.
            If model.Spread_H > 0 Then
                Dim nSpread As Double = 90 - model.Spread_H / 2
                ' Spread_H 180 makes nSpread 0; then a single plane is added, and only when there
                ' is no vertical spread either.
                If nSpread <> 0 Then
                    listASM.Add(SeparationPlane("lightsOff", model.Heading + nSpread, 90.0, True) & vbCrLf &
                                SeparationPlane("lightsOff", model.Heading - nSpread, 90.0, True) & vbCrLf)
                ElseIf model.Spread_V = 0 Then
                    ' Spread_H above 180 makes nSpread negative, which still takes the two-plane
                    ' branch above with the plane headings crossed.
                    listASM.Add(SeparationPlane("lightsOff", model.Heading, 90.0, True) & vbCrLf)
                End If
            End If

            ' Vertical spread gives an upper plane and, when the lower edge is above 0, a lower
            ' one, e.g. Slope 5 and Spread_V 6 give 8 then 2, so both planes are added.
            If model.Spread_V > 0 Then
                Dim nSpread As Double
                If model.Slope > 0 Then
                    nSpread = model.Slope + model.Spread_V / 2
                Else
                    ' With no slope the lower edge is 0, so after subtracting Spread_V below only
                    ' the upper plane at Spread_V is written.
                    nSpread = model.Spread_V
                End If
                If nSpread < 90 Then listASM.Add(SeparationPlane("lightsOff", model.Heading, nSpread, True) & vbCrLf)

                ' Moves from the upper edge down to the lower edge of the vertical spread; the
                ' False flag keeps that plane's normal unflipped.
                nSpread -= model.Spread_V
                If nSpread > 0 Then listASM.Add(SeparationPlane("lightsOff", model.Heading, nSpread, False) & vbCrLf)
            End If
        End If

        ' Type 2 is paired with the backLight plane written above, which MakeBGL_LIGHTS_Split uses
        ' as its back-light label; types 6 and 7 share the strobe generator.
        Select Case model.Type
            Case 8 ' Wigwag
                listASM.AddRange(MakeBGL_LIGHTS_Wigwag())

            Case 6, 7 ' Strobe
                listASM.AddRange(MakeBGL_LIGHTS_Strobe())

            Case 4 ' PAPI
                listASM.AddRange(MakeBGL_LIGHTS_PAPI())

            Case 5 ' VASI
                listASM.AddRange(MakeBGL_LIGHTS_VASI())

            Case 2 ' Split
                listASM.AddRange(MakeBGL_LIGHTS_Split())

            Case 9 ' Beacon
                listASM.AddRange(MakeBGL_LIGHTS_Beacon())

            Case Else
                listASM.AddRange(MakeBGL_LIGHTS_Other())
        End Select

        'Closing statement
        listASM.Add("endLightsOn label word" & vbCrLf &
                    "lightsOff label BGLCODE" & vbCrLf &
                    "end_BGL_LIGHTs label BGLCODE")
    End Sub

    ''' <summary>
    ''' Writes the local data block that comes before the light code: an on/off flag table when
    ''' fSetLocalVars is nonzero and PCL timer words when auto-off is active, ending with the
    ''' startBGL_Lights label.
    ''' </summary>
    Friend Function LocalVars(ByRef model As Common.Model, ByVal fSetLocalVars As Integer) As List(Of String)
        Dim listLiteral As New List(Of String)
        If fSetLocalVars <> 0 Then
            listLiteral.Add("    JUMP startBGL_Lights" & vbCrLf &
                            "localVars label word" & vbCrLf &
                            "flagOnOff label dword" & vbCrLf &
                            "    real4 0.0")
            ' One extra real4 per attachment point beyond the first, so an effect model gets one
            ' 4-byte slot per light; a list of 0 or 1 entries adds none.
            If model.Effect <> "" And Not Common.listAttachpt_Colors Is Nothing Then
                For i As Integer = 1 To (Common.listAttachpt_Colors.Count - 1)
                    listLiteral.Add("    real4 0.0")
                Next
            End If
        End If

        ' pclTable is the interpolation table that MakePCL_9's BGL_INTERPOLATE steps pclTimer
        ' through; pclFlag and pclTimer start at 0.
        If model.PCL And Common.sPCL_Trigger.Trim() <> "" And Common.nPCL_AutoOff > 0 Then
            listLiteral.Add("localVars_PCL label word" & vbCrLf &
                            "pclFlag label word" & vbCrLf &
                            "    dw 0" & vbCrLf &
                            "pclTimer label word" & vbCrLf &
                            "    dw 0" & vbCrLf &
                            "pclTable label word" & vbCrLf &
                            "    dw 2" & vbCrLf &
                            "    dw 1, 0, 10000, 9999")
        End If

        ' The JUMP written at the top of the block lands here, so the data words are skipped at
        ' run time.
        listLiteral.Add("startBGL_Lights label BGLCODE")

        Return listLiteral
    End Function

    ''' <summary>
    ''' Turns a heading and slope in degrees into a SEPARATION_PLANE line whose normal is scaled to
    ''' 32767. For example, heading 0, slope 90 and front true give 0, 0, -32767.
    ''' </summary>
    Private Function SeparationPlane(ByVal sLabel_Fail As String, ByVal nHdg As Double, ByVal nSlope As Double, ByVal bFront_Below As Boolean) As String
        nHdg *= 0.01745329251994329576923690768489   ' Convert to radians
        nSlope *= 0.01745329251994329576923690768489  ' Convert to radians

        ' Adding pi to the heading reverses the plane's horizontal direction, which is what
        ' bFront_Below selects.
        If bFront_Below Then nHdg += 3.1415926535897932384626433832795

        ' Each unit-vector component is multiplied by 32767 and rounded by CInt, so the values
        ' stay within -32767..32767 and match the trailing 32767 length.
        Dim nSin_Hdg_Sin_Slope As Integer = CInt(Math.Sin(nHdg) * Math.Sin(nSlope) * 32767)
        Dim nCos_Slope As Integer = CInt(Math.Cos(nSlope) * 32767)
        Dim nCos_Hdg_Sin_Slope As Integer = CInt(Math.Cos(nHdg) * Math.Sin(nSlope) * 32767)
        Return "    SEPARATION_PLANE " & sLabel_Fail & ", " &
                                            nSin_Hdg_Sin_Slope.ToString() & ", " &
                                            nCos_Slope.ToString() & ", " &
                                            nCos_Hdg_Sin_Slope.ToString() & ", 32767"
    End Function

    ''' <summary>
    ''' Returns an assembler hex literal for a colour name or hex string, falling back to white when
    ''' neither works.
    ''' </summary>
    Private Function GetColorRGB(ByVal sColor As String) As String

        Dim sRGB As String = "FFFFFF"     ' Defaults to white light when color not found 

        ' BinarySearch gives correct results only if Common.listColor is sorted in the same order
        ' Compare_Color uses.
        Dim nFoundIndex As Integer = Common.listColor.BinarySearch(New Common.Color(sColor), New Common.Compare_Color())
        If nFoundIndex >= 0 Then
            sRGB = Common.listColor.Item(nFoundIndex).RGB
        Else
            Try
                ' Names that are not in the list are tried as hex, e.g. "FF8000" parses and is
                ' rewritten in lowercase without padding as "ff8000".
                Dim nRGB As Integer = Int32.Parse(sColor, System.Globalization.NumberStyles.HexNumber)
                sRGB = nRGB.ToString("x")
            Catch ex As Exception
                ' The message box does not stop generation; the light is still emitted with the
                ' white default.
                MsgBox("Color """ & sColor & """ missing from ""Colors.txt"" or is invalid.")
            End Try
        End If

        ' The leading 0 keeps the literal starting with a digit, e.g. "ff8000" becomes 0ff8000h.
        Return "0" & sRGB & "h"

    End Function

    ''' <summary>
    ''' Position 0 sits under the IFMSK test and jumps to endLightsOn after drawing; position 1 is
    ''' drawn at the left_light label, so the two alternate as that tick bit toggles.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_Wigwag() As List(Of String)
        Dim listBGL As New List(Of String)

        ' Predetermined for Wig wag: alternate right & left lights
        listBGL.Add("    IFMSK left_light, 05fch, 8h" & vbCrLf & _
                    MakeBGL_LIGHTS("", 0, "WIGWAG", "endLightsOn"))

        ' A single-position light type gets only the first half of the pair.
        If light.Posn.Count > 1 Then listBGL.Add(MakeBGL_LIGHTS("left_light", 1, "WIGWAG", ""))

        Return listBGL
    End Function

    ''' <summary>
    ''' Gives each unit a glide-slope plane offset around model.Slope. With 4 positions and slope 3
    ''' the planes sit at 2.5, 2.833, 3.166 and 3.499; with 2 positions they sit at 2.75 and 3.25.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_PAPI() As List(Of String)
        Dim listBGL As New List(Of String)
        Dim nSlope As Double

        If light.Posn.Count = 2 Then
            nSlope = model.Slope - 1.0 / 4
        Else
            nSlope = model.Slope - 1.0 / 2
        End If

        For i As Integer = 0 To (light.Posn.Count - 1)
            listBGL.Add(MakeGSLight_ASM(i, model.Heading, nSlope))

            If light.Posn.Count = 2 Then
                nSlope += 1.0 / 2
            Else
                nSlope += 0.333
            End If
        Next

        Return listBGL
    End Function

    ''' <summary>
    ''' Unlike PAPI, every VASI unit uses the same plane at model.Slope.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_VASI() As List(Of String)
        Dim listBGL As New List(Of String)

        For i As Integer = 0 To (light.Posn.Count - 1)
            listBGL.Add(MakeGSLight_ASM(i, model.Heading, model.Slope))
        Next

        Return listBGL
    End Function

    ''' <summary>
    ''' Writes one chained glide-slope unit: label GS_i, a plane whose fail label is below_(i+1),
    ''' white lights that jump on to the next unit, then red lights at below_(i+1).
    ''' </summary>
    Private Function MakeGSLight_ASM(ByVal i As Integer, ByVal nHeading As Double, ByVal nSlope As Double) As String
        Dim sJump As String
        Dim j As Integer = i + 1
        ' The last unit jumps to end_BGL_LIGHTs, so each unit is reached only through the chain of
        ' labels.
        If j < light.Posn.Count Then
            sJump = "GS_" & j.ToString()
        Else
            sJump = "end_BGL_LIGHTs"
        End If
        Return vbCrLf &
                "GS_" & i.ToString() & " label BGLCODE" & vbCrLf &
                SeparationPlane("below_" & j.ToString(), nHeading, nSlope, False) & vbCrLf &
                MakeBGL_LIGHTS("", i, "PAPI-WHITE", sJump) & vbCrLf &
                MakeBGL_LIGHTS("below_" & j.ToString(), i, "PAPI-RED", "")
    End Function

    ''' <summary>
    ''' Writes a strobe that lights only when BGL_TICK18 matches one step of a Strobe_Flashes-long
    ''' sequence, offset by Strobe_Sequence and Start_Seed; Strobe_Flashes must be nonzero because
    ''' Mod by zero throws.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_Strobe() As List(Of String)
        Dim listBGL As New List(Of String)

        ' For example, Flashes 8, Sequence 2 and Seed 3 give nBase 5: the first test uses mask
        ' 8-1-5=2, then masks 1 and 4 for the set bits of 5.
        Dim nBase As Integer = (model.Strobe_Sequence + model.Start_Seed) Mod model.Strobe_Flashes

        ' If bit is 0 then follow it with local itc offset: 2 * local itc value (i.e. how many count left for this bit change to be on state)
        ' All bits on in descending order
        listBGL.Add("    IFMSK testBits_1, BGL_TICK18, " & ((model.Strobe_Flashes - 1 - nBase) * 1).ToString() & vbCrLf & _
                    "    JUMP test_2" & vbCrLf & _
                    "testBits_1 label BGLCODE")

        ' If both bit is 1 then add this bit value to bit mask at bits to be processed 1st
        ' All bits off in ascending order 
        If (nBase And 1) > 0 Then listBGL.Add("    IFMSK test_2, BGL_TICK18, " & (1).ToString())
        ' Bit 8 is tested only for sequences of 16 or more, and bit 16 only for 24, so shorter
        ' sequences ignore the higher tick bits.
        If (nBase And 2) > 0 Then listBGL.Add("    IFMSK test_2, BGL_TICK18, " & (2).ToString())
        If (nBase And 4) > 0 Then listBGL.Add("    IFMSK test_2, BGL_TICK18, " & (4).ToString())
        If model.Strobe_Flashes >= 16 And (nBase And 8) > 0 Then listBGL.Add("    IFMSK test_2, BGL_TICK18, " & (8).ToString())
        If model.Strobe_Flashes = 24 And (nBase And 16) > 0 Then listBGL.Add("    IFMSK test_2, BGL_TICK18, " & (16).ToString())

        ' The second test group uses the following step, e.g. 5 becomes 6, giving mask 1 and then
        ' masks 2 and 4; with Flashes 8, 7 wraps to 0.
        nBase += 1 ' Cycle to next value in sequence
        nBase = nBase Mod model.Strobe_Flashes

        'If bit is 0 then follow it with counter differential (i.e. how many count left for this bit to send lights the "on" state)
        'All bits on in descending order
        listBGL.Add("    JUMP strobeOn" & vbCrLf & vbCrLf &
                        "test_2 label BGLCODE" & vbCrLf &
                        "    IFMSK testBits_2, BGL_TICK18, " & ((model.Strobe_Flashes - 1 - nBase) * 1).ToString() & vbCrLf &
                        "    JUMP lightsOff" & vbCrLf &
                        "testBits_2 label BGLCODE")
        ' Any failed bit test goes to lightsOff, so only ticks that pass both groups reach
        ' strobeOn.
        If (nBase And 1) > 0 Then listBGL.Add("    IFMSK lightsOff, BGL_TICK18, " & (1).ToString())
        If (nBase And 2) > 0 Then listBGL.Add("    IFMSK lightsOff, BGL_TICK18, " & (2).ToString())
        If (nBase And 4) > 0 Then listBGL.Add("    IFMSK lightsOff, BGL_TICK18, " & (4).ToString())
        If model.Strobe_Flashes >= 16 And (nBase And 8) > 0 Then listBGL.Add("    IFMSK lightsOff, BGL_TICK18, " & (8).ToString())
        If model.Strobe_Flashes = 24 And (nBase And 16) > 0 Then listBGL.Add("    IFMSK lightsOff, BGL_TICK18, " & (16).ToString())

        ' BGL just goes to the next instruction it if it needs to process the previous instruction

        For i As Integer = 0 To (light.Posn.Count - 1) Step 2
            ' Only even-indexed positions are drawn, and each block written here carries the
            ' strobeOn label.
            listBGL.Add(vbCrLf & MakeBGL_LIGHTS("strobeOn", i, model.Color_Front, ""))
        Next

        Return listBGL
    End Function

    ''' <summary>
    ''' Front and back colours share position 0. The front block jumps to endLightsOn, and the back
    ''' block is reached through the backLight separation plane label.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_Split() As List(Of String)
        Dim listBGL As New List(Of String)

        Dim sFront As String = MakeBGL_LIGHTS("frontLight", 0, model.Color_Front, "endLightsOn")
        Dim sBack As String = MakeBGL_LIGHTS("backLight", 0, model.Color_Back, "")
        listBGL.Add(sFront & vbCrLf & sBack)

        Return listBGL
    End Function

    ''' <summary>
    ''' Writes a rotating beacon driven by a local countdown: an optional strobe section, then a
    ''' section that reloads the counter each period and shows the beacon in the last part of the
    ''' count.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_Beacon() As List(Of String)
        Dim listBGL As New List(Of String)

        Dim nPeriod As Integer
        Dim nTick18_Period As Integer
        ' nPeriod scales time by 18 when MakeForFS is 0 and by 27 otherwise, and the same factor
        ' is used in MakePCL_9.
        If model.MakeForFS = 0 Then
            nPeriod = 18
        Else
            nPeriod = 27
        End If
        ' The random start counter is drawn within the period.
        nTick18_Period = Math.Min(model.Beacon_Period, 1000) * nPeriod

        ' Can't use real count-up timer for Beacon in "on" state: when valiables cleared (split other bgl files), the BGL interpolation fails
        listBGL.Add("    JUMP doBeacon" & vbCrLf & _
                    "localVars_Beacon label word" & vbCrLf & _
                    "    dw " & random.Next(nTick18_Period).ToString() & " ; counter" & vbCrLf & _
                    "    dw 0 ; countdown flag" & vbCrLf & _
                    "countDown label word" & vbCrLf & _
                    "    dw 2" & vbCrLf & _
                    "    dw 1, 0, 1000, 999" & vbCrLf & vbCrLf & _
                    "doBeacon label word" & vbCrLf & _
                    "    LOCAL_BASE_32  localVars_Beacon" & vbCrLf & _
                    "    VAR_BASE_32 VAR_BASE_GLOBAL")

        ' When strobes are asked for, a strobe section runs before showBeacon; otherwise the code
        ' jumps straight to showBeacon past a plain strobeOn block.
        If model.Beacon_Strobes > 0 Then
            Dim nQtyBulbs_Sav As Integer = nQtyBulbs
            ' Five bulbs are used for the strobe only; the saved count is restored right after, so
            ' the beacon lights keep the model's value.
            nQtyBulbs = 5
            Dim nFlash As Integer = 1
            Dim sFlash As String = "0" & nFlash.ToString("x") & "h"
            ' Strobe countdown reload, e.g. Beacon_Strobes 2 and nPeriod 18 give CInt(30)*18\2 =
            ' 270, and the strobe lights once the counter reaches 269 or more.
            Dim nTickOff As Integer = CInt(60 / model.Beacon_Strobes) * nPeriod \ (nFlash * 2)
            Dim nTimeToChange As Integer = 1
            listBGL.Add("    IFIN1 showBeacon, tod, 1, 1     ; if not daytime" & vbCrLf &
                        "    IFMSK strobeFlagReset, BGL_TICK18, " & sFlash & "   ; if clock bit set" & vbCrLf &
                        "    VAR_BASE_32 VAR_BASE_LOCAL" & vbCrLf &
                        "    IFIN1 testStrobe, 02h, 0, 0              ; and to be processed" & vbCrLf &
                        "    BGL_INTERPOLATE VAR_BASE_LOCAL, 0h, VAR_BASE_LOCAL, 0h, VAR_BASE_LOCAL, (offset countDown - localVars_Beacon)" & vbCrLf &
                        "    SETWRD 2h, 1                             ; indicate clock bit processed" & vbCrLf &
                        "    IFIN1 testStrobe, 00h, 0, 0" & vbCrLf &
                        "    SETWRD 00h, " & nTickOff.ToString() & vbCrLf &
                        "    JUMP strobeOn" & vbCrLf &
                        "strobeFlagReset label BGLCODE" & vbCrLf &
                        "    VAR_BASE_32 VAR_BASE_LOCAL" & vbCrLf &
                        "    SETWRD 02h, 0                            ; reset countdown flag when clock bit reset" & vbCrLf &
                        "testStrobe label BGLCODE" & vbCrLf &
                        "    IFIN1 lightsOff, 00h, " & (nTickOff - nTimeToChange).ToString() & ", 1000" & vbCrLf &
                        MakeBGL_LIGHTS("strobeOn", 0, "STROBE", "") & vbCrLf &
                        "    JUMP lightsOff" & vbCrLf)
            ' Restored before MakeBGL_LIGHTS is called for the beacon itself.
            nQtyBulbs = nQtyBulbs_Sav
        Else
            listBGL.Add("    JUMP showBeacon" & vbCrLf & _
                        MakeBGL_LIGHTS("strobeOn", 0, "STROBE", ""))
        End If

        nTick18_Period = Math.Min(model.Beacon_Period, 1000) * nPeriod
        ' On time is capped at three quarters of the period, e.g. Beacon_Period 2 and nPeriod 18
        ' give 36 ticks, so On_Sec 1 gives min(18, 27)=18.
        Dim nTimeOn As Integer = CInt(Math.Min(model.Beacon_On_Sec * nPeriod, nTick18_Period * 3 / 4))

        Dim nTickOn As Integer
        ' Chooses the tick bit whose changes drive the countdown: longer on times use a slower bit
        ' so the counts stay small, e.g. 18 picks bit 2.
        If nTimeOn < 16 Then
            nTickOn = 1
        ElseIf nTimeOn < 32 Then
            nTickOn = 2
        ElseIf nTimeOn < 64 Then
            nTickOn = 4
        Else
            nTickOn = 8
        End If
        Dim sTickOn As String = "0" & nTickOn.ToString("x") & "h"
        ' Both counts are rescaled into steps of that bit, e.g. 36\4=9 and 18\4=4, so the beacon
        ' shows once the counter is at 5 or more.
        nTick18_Period \= (nTickOn * 2)
        nTimeOn \= (nTickOn * 2)


        listBGL.Add("showBeacon label BGLCODE" & vbCrLf & _
                    "    IFMSK beaconFlagReset, BGL_TICK18, " & sTickOn & "   ; if clock bit set" & vbCrLf & _
                    "    VAR_BASE_32 VAR_BASE_LOCAL" & vbCrLf & _
                    "    IFIN1 testBeacon, 02h, 0, 0              ; and to be processed" & vbCrLf & _
                    "    BGL_INTERPOLATE VAR_BASE_LOCAL, 0h, VAR_BASE_LOCAL, 0h, VAR_BASE_LOCAL, (offset countDown - localVars_Beacon)" & vbCrLf & _
                    "    SETWRD 2h, 1                             ; indicate clock bit processed" & vbCrLf & _
                    "    IFIN1 testBeacon, 00h, 0, 0" & vbCrLf & _
                    "    SETWRD 00h, " & nTick18_Period.ToString() & vbCrLf & _
                    "    JUMP beaconOn" & vbCrLf & _
                    "beaconFlagReset label BGLCODE" & vbCrLf & _
                    "    VAR_BASE_32 VAR_BASE_LOCAL" & vbCrLf & _
                    "    SETWRD 02h, 0                            ; reset countdown flag when clock bit reset" & vbCrLf & _
                    "testBeacon label BGLCODE" & vbCrLf & _
                    "    IFIN1 lightsOff, 00h, " & (nTick18_Period - nTimeOn).ToString() & ", 1000" & vbCrLf & _
                    MakeBGL_LIGHTS("beaconOn", 0, "BEACON", "") & vbCrLf & _
                    "    JUMP lightsOff" & vbCrLf)

        Return listBGL
    End Function

    ''' <summary>
    ''' Draws every position of the light type in the front colour with no label or jump, one block
    ''' after another.
    ''' </summary>
    Private Function MakeBGL_LIGHTS_Other() As List(Of String)
        Dim listLiteral As New List(Of String)

        For i As Integer = 0 To (Common.listLights.Item(model.LightTypeIndex).Posn.Count - 1)
            listLiteral.Add(MakeBGL_LIGHTS("", i, model.Color_Front, ""))
        Next

        Return listLiteral
    End Function

    ''' <summary>
    ''' Writes one light position: an optional label, an optional on-flag write, the BGL_LIGHT line
    ''' repeated once per bulb and an optional jump. It also updates the extents and the attachment
    ''' list.
    ''' </summary>
    Private Function MakeBGL_LIGHTS(ByVal sLabel As String, ByVal iLightPosn As Integer, ByVal sColor As String, ByVal sJump As String) As String

        Dim sLight As String
        Dim listLiteral As New List(Of String)
        Dim x, y, z As Single
        Dim sX, sY, sZ As String

        ' Setting ASM Start label
        If sLabel <> "" Then
            sLight = sLabel & " label BGLCODE" & vbCrLf
        Else
            sLight = ""
        End If

        ' Figure the light coordinates
        If Common.ParseLightPosn(model, iLightPosn, x, y, z) Then
            ' Runs only when ParseLightPosn succeeds; otherwise the result is just the label line
            ' (or empty) with no light and no jump.
            x = x + Common.nAttachPt_X
            y = y + Common.nAttachPt_Y
            ' Z is subtracted while X and Y are added, so the attachment point's Z runs in the
            ' opposite sense to the light position's.
            z = z - Common.nAttachPt_Z

            If x < Xmin Then
                Xmin = x
            End If
            If x > Xmax Then
                Xmax = x
            End If
            ' ToString uses the current culture here, so the decimal separator is fixed to "."
            ' further down only for the BGL_LIGHT line, not for the attachment list entry.
            sX = x.ToString("0.0##")

            If y < Ymin Then
                Ymin = y
            End If
            If y > Ymax Then
                Ymax = y
            End If
            sY = y.ToString("0.0##")

            If z < Zmin Then
                Zmin = z
            End If
            If z > Zmax Then
                Zmax = z
            End If
            sZ = z.ToString("0.0##")

            ' Add attachment point
            Common.listAttachpt_Colors.Add(sColor & "|" & sX & "|" & sY & "|" & sZ)

            ' Setting new light parameters
            If fSetLocalVars <> 0 Then
                ' Writes the high word 3f80h into this light's real4 slot, which makes the IEEE
                ' single 1.0, e.g. nLight 2 targets offset 10; without an effect only the first
                ' light writes its slot.
                If nLight = 0 Or model.Effect <> "" Then sLight = sLight & "    LOCAL_BASE_32 flagOnOff" & vbCrLf & _
                                                                  "    SETWRD " & (nLight * 4 + 2).ToString() & ", 3f80h ; lights on (set 1)" & vbCrLf & _
                                                                  "    VAR_BASE_32 VAR_BASE_GLOBAL" & vbCrLf
            End If
            ' Counted even when no flag is written, so slot offsets follow the light's position in
            ' the model.
            nLight += 1

            ' Post light position
            If fSetLocalVars >= 0 Then
                ' Coordinates are written in X, Z, Y order.
                Dim sLight1 As String = "    BGL_LIGHT BGL_LIGHT_TYPE_SMALL_HALO, " & Replace(sX, Common.sDecSep, ".") &
                                                                               ", " & Replace(sZ, Common.sDecSep, ".") &
                                                                               ", " & Replace(sY, Common.sDecSep, ".") &
                                                                               ", 0, 0.0, 0.0, " & GetColorRGB(sColor) &
                                                                               ", 0.0, 0.0, 0.0"
                sLight = sLight & sLight1
                ' Extra bulbs are exact copies of the same line, so they stack at one point.
                If nQtyBulbs > 1 Then
                    For i As Integer = 2 To nQtyBulbs
                        sLight = sLight & vbCrLf & sLight1
                    Next
                End If
            End If

            ' Added only for a parsed light, so a failed position never emits its jump.
            If sJump <> "" Then sLight = sLight & vbCrLf & "    JUMP " & sJump
        End If

        Return sLight
    End Function

    ''' <summary>
    ''' Writes the trigger test that checks a radio or other variable against the configured value,
    ''' the optional auto-off timer and the local operating-hours checks, all falling through to
    ''' insideOperatingHours.
    ''' </summary>
    Friend Function MakePCL_9(ByRef model As Common.Model) As List(Of String)
        Dim listLiteral As New List(Of String)

        Dim bOperating_24Hr As Boolean
        Dim nOpen_AM_H As Integer
        Dim nOpen_AM_M As Integer
        Dim nClose_PM_H As Integer
        Dim nClose_PM_M As Integer

        ' Once an error message has been shown, later calls skip the trigger section altogether
        ' and write only the operating-hours part.
        If model.PCL And Common.sPCL_Trigger.Trim() <> "" And Not Common.bPCL_ErrorMsg_Issued Then
            Try
                Dim sLightsOff As String
                ' A failed trigger test goes to the timer when auto-off is set, so lights stay on
                ' while the timer runs; otherwise it goes straight to the hours check.
                If Common.nPCL_AutoOff > 0 Then
                    sLightsOff = "timeLights"
                Else
                    sLightsOff = "chkOperatingHours"
                End If

                If Common.sPCL_Trigger.Equals("ADF Frequency") Then
                    ' Return "NAV1 ADF Frequency" (trigger and then the value)
                    Dim nFreq As Single = Single.Parse(Common.sPCL_Value)
                    ' Decimal digits are written with an h suffix, e.g. "350.5" gives 0350h, then
                    ' the first decimal gives 05h.
                    Dim sValue As String = "0" & Fix(nFreq).ToString() & "h"
                    listLiteral.Add("    IFIN1 " & sLightsOff & ", adf_freq, " & sValue & ", " & sValue & "  ; check Mhz")
                    Dim nExtFreq As Integer = CInt((nFreq - Fix(nFreq)) * 10)
                    sValue = "0" & nExtFreq.ToString & "h"
                    listLiteral.Add("    IFIN1 " & sLightsOff & ", adf_ext_freq, " & sValue & ", " & sValue & "  ; check fractional part")
                ElseIf Common.sPCL_Trigger.Equals("NAV1 Frequency") Or Common.sPCL_Trigger.Equals("NAV2 Frequency") Or Common.sPCL_Trigger.Equals("COMM Frequency") Then
                    ' Return "NAV1 Standby Frequency" (trigger and then the value)
                    Dim nFreq As Single = Single.Parse(Common.sPCL_Value)
                    ' The frequency is stored relative to 100, e.g. "110.50" gives
                    ' CInt(10.5*100)=1050, written as 01050h.
                    Dim nValue As Integer = CInt((nFreq - 100) * 100)
                    Dim sValue As String = "0" & nValue.ToString() & "h"
                    Dim sTrigger As String
                    If Common.sPCL_Trigger.Equals("NAV1 Frequency") Then
                        sTrigger = "nvfreq"
                    ElseIf Common.sPCL_Trigger.Equals("NAV2 Frequency") Then
                        sTrigger = "pvfreq"
                    Else
                        sTrigger = "cmfreq"
                    End If
                    listLiteral.Add("    IFIN1 " & sLightsOff & ", " & sTrigger & ", " & sValue & ", " & sValue & "  ; and lights to be on")
                ElseIf Common.sPCL_Trigger.Equals("Transponder Code") Then
                    ' Return "Transponder Code" (trigger and then the value)
                    If Common.sPCL_Value.StartsWith("&", StringComparison.OrdinalIgnoreCase) Then Common.sPCL_Value = Common.sPCL_Value.Substring(2)
                    ' The line before drops "&" and the next character, e.g. "&H1200" becomes
                    ' "1200"; this one drops a trailing h, and the rest is read as hex and written
                    ' with four digits, e.g. 1200h.
                    If Common.sPCL_Value.EndsWith("h", StringComparison.OrdinalIgnoreCase) Then Common.sPCL_Value = Common.sPCL_Value.Substring(0, Common.sPCL_Value.Length - 1)
                    Dim nValue As Integer = Int32.Parse(Common.sPCL_Value, System.Globalization.NumberStyles.HexNumber)
                    Dim sValue As String = nValue.ToString("x4") & "h"
                    listLiteral.Add("    IFIN1 " & sLightsOff & ", trans_freq, " & sValue & ", " & sValue & "  ; and lights to be on")
                Else
                    ' Any other trigger name is used as the variable itself, compared against the
                    ' integer part of the value.
                    Dim nFreq As Single = Single.Parse(Common.sPCL_Value)
                    Dim sValue As String = "0" & Fix(nFreq).ToString() & "h"
                    listLiteral.Add("    IFIN1 " & sLightsOff & ", " & Common.sPCL_Trigger & ", " & sValue & ", " & sValue & "  ; and lights to be on")
                End If

                Dim nPeriod As Integer
                If model.MakeForFS = 0 Then
                    nPeriod = 18
                Else
                    nPeriod = 27
                End If

                ' The counter start is minutes times 60 times nPeriod over 32, since it counts
                ' once per 32 ticks, e.g. 5 minutes at 18 gives CInt(168.75)=169.
                If Common.nPCL_AutoOff > 0 Then
                    listLiteral.Add("startTimer label BGLCODE" & vbCrLf & _
                                    "    LOCAL_BASE_32 localVars_PCL" & vbCrLf & _
                                    "    SETWRD offset pclTimer - localVars_PCL, " & CInt(Common.nPCL_AutoOff * 60 * nPeriod / 32).ToString() & "; start the counter" & vbCrLf & _
                                    "    JUMP drawBGLLight" & vbCrLf & _
                                    "timeLights label BGLCODE" & vbCrLf & _
                                    "    LOCAL_BASE_32 localVars_PCL" & vbCrLf & _
                                    "    IFIN1 chkOperatingHours, offset pclTimer - localVars_PCL, 1, 10000;" & vbCrLf & _
                                    "    VAR_BASE_OVERRIDE VAR_BASE_GLOBAL" & vbCrLf & _
                                    "    IFMSK skipCount, BGL_TICK18, 00010h  ; add one to the count every 32 ticks" & vbCrLf & _
                                    "    VAR_BASE_32 VAR_BASE_LOCAL" & vbCrLf & _
                                    "    IFIN1 drawBGLLight, offset pclFlag - localVars_PCL, 0, 0       ; flag skips the counter until tick18 completes cycle" & vbCrLf & _
                                    "    BGL_INTERPOLATE VAR_BASE_LOCAL, offset pclTimer - localVars_PCL, VAR_BASE_LOCAL, offset pclTimer - localVars_PCL, VAR_BASE_LOCAL, offset pclTable - localVars_PCL" & vbCrLf & _
                                    "    SETWRD offset pclFlag - localVars_PCL, 1" & vbCrLf & _
                                    "    JUMP drawBGLLight" & vbCrLf & _
                                    "skipCount label BGLCODE" & vbCrLf & _
                                    "    SETWRD offset pclFlag - localVars_PCL, 0 ; reset the flag")
                End If

                ' A matching trigger lands here when auto-off is off.
                listLiteral.Add("    JUMP drawBGLLight")
            Catch ex As Exception
                ' Any parse failure above ends up here, and lines added before the failure stay in
                ' the list; the flag limits the message to one per run.
                If Not Common.bPCL_ErrorMsg_Issued Then
                    MsgBox("PCL Address or value is invalid")
                    Common.bPCL_ErrorMsg_Issued = True
                End If
            End Try
        End If
        ' Written in every case, because the trigger code and the auto-off timer jump here.
        listLiteral.Add("chkOperatingHours label BGLCODE")

        ' Add PCL info for operating hours (if not 24 hr operation)
        If Not Common.bAirport_24Hr And Common.nAirport_Opens >= 0 And Common.nAirport_Closes >= 0 And Common.nAirport_Opens <> Common.nAirport_Closes Then

            ' Converts opening and closing minutes of the day to UTC hours and minutes, e.g. Opens
            ' 480 with OffsetUTC -300 gives 780, that is 13:00.
            nOpen_AM_H = (Common.nAirport_Opens - Common.nAirport_OffsetUTC + 1440) Mod 1440
            nOpen_AM_M = nOpen_AM_H Mod 60
            nOpen_AM_H \= 60
            nClose_PM_H = (Common.nAirport_Closes - Common.nAirport_OffsetUTC + 1440) Mod 1440
            nClose_PM_M = nClose_PM_H Mod 60
            nClose_PM_H \= 60

            ' True when the UTC hour order differs from the local order, e.g. local 08:00-20:00 at
            ' -300 gives 13 and 1, so the range wraps past midnight UTC.
            bOperating_24Hr = Not ((nClose_PM_H > nOpen_AM_H And Common.nAirport_Closes > Common.nAirport_Opens) Or (nClose_PM_H < nOpen_AM_H And Common.nAirport_Closes < Common.nAirport_Opens))

            Dim nSafeClose As Integer = nClose_PM_H
            ' With a wrapped range and a whole-hour close, the hour bound moves up one, e.g. close
            ' 1 becomes 2.
            If bOperating_24Hr And nClose_PM_M = 0 Then nSafeClose = (nSafeClose + 1) Mod 24

            ' Time zone offset equal to -OffsetUTC jumps to the dstTime branch; any other value
            ' runs the standard-time checks that follow.
            listLiteral.Add("    VAR_BASE_32 VAR_BASE_GLOBAL" & vbCrLf &
                            "    IFIN1 dstTime, TIME_ZONE_OFS, " & (0 - Common.nAirport_OffsetUTC).ToString() & ", " & (0 - Common.nAirport_OffsetUTC).ToString() & vbCrLf & vbCrLf &
                            "stdTime label BGLCODE")

            Dim sThis As String
            ' Minute checks are written only when opening or closing is not on the hour; otherwise
            ' the hour test alone decides.
            If (nOpen_AM_M > 0 Or nClose_PM_M > 0) Then
                sThis = "chkOpenMin_std"
            Else
                sThis = "insideOperatingHours"
            End If

            ' For a wrapped range the hour test goes from the safe close to the opening hour, e.g.
            ' 2 to 13, followed by a jump to outsideOperatingHours.
            If bOperating_24Hr Then
                listLiteral.Add("    IFIN1 " & sThis & ", BGL_ZULU_HOUR, " & nSafeClose.ToString() & ", " & nOpen_AM_H.ToString() & vbCrLf & _
                                "    JUMP outsideOperatingHours" & vbCrLf)
            Else
                listLiteral.Add("    IFIN1 outsideOperatingHours, BGL_ZULU_HOUR, " & nOpen_AM_H.ToString() & ", " & nSafeClose.ToString() & vbCrLf & _
                                "    JUMP insideOperatingHours" & vbCrLf)
            End If

            If nOpen_AM_M > 0 Or nClose_PM_M > 0 Then

                ' Refines the opening hour with its start minute and the closing hour with its
                ' close minute.
                listLiteral.Add("chkOpenMin_std label BGLCODE" & vbCrLf & _
                                "    IFIN1 chkCloseMin_std, BGL_ZULU_HOUR, " & nOpen_AM_H.ToString() & ", " & nOpen_AM_H.ToString() & vbCrLf & _
                                "    IFIN1 outsideOperatingHours, BGL_ZULU_MINUTE,  " & nOpen_AM_M.ToString() & ", 59" & vbCrLf & vbCrLf & _
                                "chkCloseMin_std label BGLCODE" & vbCrLf & _
                                "    IFIN1 insideOperatingHours, BGL_ZULU_HOUR, " & nClose_PM_H.ToString() & ", " & nClose_PM_H.ToString() & vbCrLf & _
                                "    IFIN1 insideOperatingHours, BGL_ZULU_MINUTE, " & nClose_PM_M.ToString() & ", 59" & vbCrLf & _
                                "    JUMP outsideOperatingHours")
            End If

            listLiteral.Add(vbCrLf & "dstTime label BGLCODE")

            ' The daylight branch repeats the same checks with both hours one earlier, e.g. 13 and
            ' 1 become 12 and 0, and recomputes the wrap test and safe close.
            nOpen_AM_H = (nOpen_AM_H - 1 + 24) Mod 24
            nClose_PM_H = (nClose_PM_H - 1 + 24) Mod 24

            nSafeClose = nClose_PM_H
            bOperating_24Hr = Not ((nClose_PM_H > nOpen_AM_H And Common.nAirport_Closes > Common.nAirport_Opens) Or (nClose_PM_H < nOpen_AM_H And Common.nAirport_Closes < Common.nAirport_Opens))
            If bOperating_24Hr And nClose_PM_M = 0 Then nSafeClose = (nSafeClose + 1) Mod 24

            If (nOpen_AM_M > 0 Or nClose_PM_M > 0) Then
                sThis = "chkOpenMin_dst"
            Else
                sThis = "insideOperatingHours"
            End If

            If bOperating_24Hr Then
                listLiteral.Add("    IFIN1 " & sThis & ", BGL_ZULU_HOUR, " & nSafeClose.ToString() & ", " & nOpen_AM_H.ToString() & vbCrLf & _
                                "    JUMP outsideOperatingHours" & vbCrLf)
            Else
                listLiteral.Add("    IFIN1 outsideOperatingHours, BGL_ZULU_HOUR, " & nOpen_AM_H.ToString() & ", " & nSafeClose.ToString() & vbCrLf & _
                                "    JUMP insideOperatingHours" & vbCrLf)
            End If

            If nOpen_AM_M > 0 Or nClose_PM_M > 0 Then
                listLiteral.Add("chkOpenMin_dst label BGLCODE" & vbCrLf & _
                                "    IFIN1 chkCloseMin_dst, BGL_ZULU_HOUR, " & nOpen_AM_H.ToString() & ", " & nOpen_AM_H.ToString() & vbCrLf & _
                                "    IFIN1 outsideOperatingHours, BGL_ZULU_MINUTE,  " & nOpen_AM_M.ToString() & ", 59" & vbCrLf & vbCrLf & _
                                "chkCloseMin_dst label BGLCODE" & vbCrLf & _
                                "    IFIN1 insideOperatingHours, BGL_ZULU_HOUR, " & nClose_PM_H.ToString() & ", " & nClose_PM_H.ToString() & vbCrLf & _
                                "    IFIN1 insideOperatingHours, BGL_ZULU_MINUTE, " & nClose_PM_M.ToString() & ", 59" & vbCrLf)
            End If

            ' Every path outside the hours ends at lightsOff.
            listLiteral.Add("outsideOperatingHours label BGLCODE" & vbCrLf & _
                            "    JUMP lightsOff" & vbCrLf & vbCrLf)
        End If

        ' Each path that is inside the hours, or that has no hours limit, continues from here.
        listLiteral.Add("insideOperatingHours label BGLCODE" & vbCrLf)
        ' For pilot-controlled lights, tod values 2 to 4 jump to lightsOff.
        If model.PCL Then listLiteral.Add("    VAR_BASE_32 VAR_BASE_GLOBAL" & vbCrLf & _
                                          "    IFIN1 lightsOff, tod, 2, 4     ; if not daytime")

        Return listLiteral
    End Function

End Module
