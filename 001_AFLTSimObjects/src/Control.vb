' Sets the state of the simulator's airfield light objects, writing a Long flag value per object
' into its Struct_ID.Flags data through SetDataOnSimObject. Each call of Control_SimObjects uses
' nTicks_20ms to choose which groups of listSimObjects entries to update. For each one it derives
' the value from the airport state, fTOD, nVisibility_M and the eyepoint geometry.
' SeparationPlanes tests whether the eyepoint lies inside an object's viewing sectors,
' Control_PAPI_VASI picks a bit pattern from the approach angle, and Flash gives the on-window of
' a sequenced beacon. LastValue on each entry holds the last value written, so an unchanged value
' is not sent again.
Imports LockheedMartin.Prepar3D.SimConnect

Module Control

    Private Const MIN_VISIBILITY = 300

    '=============================================================================================================
    Friend Sub Control_SimObjects()
        '=============================================================================================================
        Dim lData As Long
        Dim index_AP As Integer
        Dim duration_sequence As Integer

        Try
            ' Both checks return before any group is touched, so nothing is sent while sc is
            ' Nothing or bStarted is False.
            If sc Is Nothing Then : Exit Sub : End If
            If Not bStarted Then : Exit Sub : End If

            '** omni-directional lights **
            If (nTicks_20ms And 31) = 8 Then
                ' The groups are staggered on the low five bits of the tick count: omni lights at
                ' 8, split lights at 16 and approach lights at 24. Each of these three groups is
                ' refreshed once every 32 ticks and never on the same tick as another.
                For i As Integer = iSimObjects_Omni_Start To iSimObjects_Omni_End
                    ' Entries whose ID is still 0 (not yet assigned) are skipped; every group uses this test.
                    If listSimObjects(i).ID = 0 Then : Continue For : End If
                    index_AP = listSimObjects(i).Index_AP

                    ' Only this group skips entries whose airport is not Active; the other groups
                    ' test only Open and PCL_On.
                    If Not listAirports(index_AP).Active Then : Continue For : End If

                    ' CLng of a Boolean gives -1 for True and 0 for False, so an omni light gets
                    ' all bits set or none. The light is off only when PCL_On is negative and
                    ' either the airport is not Open, or the entry is PCL while fTOD is 1 and
                    ' nVisibility_M is at least MIN_VISIBILITY; the same condition recurs in every
                    ' later group except the beacons.
                    lData = CLng((Not (listSimObjects(i).PCL AndAlso fTOD = 1 AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0)

                    ' The write happens only when the value differs from LastValue, so a steady
                    ' light costs no SimConnect call; every group follows this pattern.
                    If lData <> listSimObjects(i).LastValue Then
                        listSimObjects(i).LastValue = lData
                        sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                    End If
                Next i
            End If

            '** VASI/PAPI type indicators **
            If (nTicks_20ms And 31) = 16 Then
                For i As Integer = iSimObjects_Split_Start To iSimObjects_Split_End
                    If listSimObjects(i).ID = 0 Then : Continue For : End If
                    index_AP = listSimObjects(i).Index_AP

                    If (Not (fTOD = 1 AndAlso listSimObjects(i).PCL AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0 Then
                        ' Inside the viewing sectors the value is 1, outside it is 2, and a
                        ' switched-off light is 0, giving three states where the other groups use
                        ' on or off.
                        If SeparationPlanes(listSimObjects(i)) Then
                            lData = 1
                        Else
                            lData = 2
                        End If
                    Else
                        lData = 0
                    End If

                    If lData <> listSimObjects(i).LastValue Then
                        listSimObjects(i).LastValue = lData
                        sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                    End If
                Next
            End If

            If (nTicks_20ms And 31) = 24 Then
                For i As Integer = iSimObjects_Approach_Start To iSimObjects_Approach_End
                    If listSimObjects(i).ID = 0 Then : Continue For : End If
                    index_AP = listSimObjects(i).Index_AP

                    If (Not (listSimObjects(i).PCL AndAlso fTOD = 1 AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0 Then
                        lData = CLng(SeparationPlanes(listSimObjects(i)))
                    Else
                        lData = 0
                    End If

                    ' Masking keeps the low byte: True becomes -1, which And &HFF turns into 255,
                    ' while False stays 0.
                    lData = lData And &HFF

                    If lData <> listSimObjects(i).LastValue Then
                        listSimObjects(i).LastValue = lData
                        sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                    End If
                Next
            End If

            '** PAPI-type lights **
            If (nTicks_20ms And 3) = 0 Then
                ' PAPI lights run when the two low bits of the tick count are zero, that is every
                ' fourth tick, so they follow the approach angle more closely than the groups
                ' above.
                For i As Integer = iSimObjects_PAPI_Start To iSimObjects_PAPI_End
                    If listSimObjects(i).ID = 0 Then : Continue For : End If
                    index_AP = listSimObjects(i).Index_AP

                    If (Not (listSimObjects(i).PCL AndAlso fTOD = 1 AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0 Then
                        lData = CLng(SeparationPlanes(listSimObjects(i)))
                    Else
                        lData = 0
                    End If

                    ' A visible light gives -1, and -1 And the pattern leaves the pattern itself.
                    ' A hidden or switched-off light, a zero distance, an unknown GSType or an
                    ' eyepoint above the vertical limit all give 0.
                    lData = lData And Control_PAPI_VASI(listSimObjects(i))

                    If lData <> listSimObjects(i).LastValue Then
                        listSimObjects(i).LastValue = lData
                        sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                    End If
                Next
            End If

            '** wigwag lights **
            If (nTicks_20ms Mod 25) = 0 Then
                ' Runs every 25 ticks and alternates between 1 and 2: at tick 25, (25 Mod 50) \ 25
                ' + 1 = 2; at tick 50, 0 \ 25 + 1 = 1.
                fWigwag = (nTicks_20ms Mod 50) \ 25 + 1
                For i As Integer = iSimObjects_Wigwag_Start To iSimObjects_Wigwag_End
                    If listSimObjects(i).ID = 0 Then : Continue For : End If
                    index_AP = listSimObjects(i).Index_AP

                    If (Not (listSimObjects(i).PCL AndAlso fTOD = 1 AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0 Then
                        lData = CLng(SeparationPlanes(listSimObjects(i)))
                    Else
                        lData = 0
                    End If

                    ' -1 And fWigwag leaves 1 or 2, so a visible wigwag swaps between those two
                    ' values every 25 ticks.
                    lData = lData And fWigwag

                    If lData <> listSimObjects(i).LastValue Then
                        listSimObjects(i).LastValue = lData
                        sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                    End If
                Next
            End If

            '** strobes **
            fStrobes = &H7 << (nTicks_20ms Mod 24)
            ' fStrobes is a three-bit window that moves one place per tick through 24 positions,
            ' and this line folds bits 24 and 25 back to bits 0 and 1 so the window wraps. At tick
            ' Mod 24 = 23, &H7 << 23 = &H3800000; the low 24 bits keep &H800000 and the two high
            ' bits shift down to &H3, giving &H800003.
            fStrobes = (fStrobes And &HFFFFFF) Or (fStrobes And &H3000000) >> 24
            For i As Integer = iSimObjects_Strobe_Start To iSimObjects_Strobe_End
                If listSimObjects(i).ID = 0 Then : Continue For : End If
                index_AP = listSimObjects(i).Index_AP

                If (Not (listSimObjects(i).PCL AndAlso fTOD = 1 AndAlso nVisibility_M >= MIN_VISIBILITY) AndAlso listAirports(index_AP).Open) OrElse listAirports(index_AP).PCL_On >= 0 Then
                    lData = CLng(SeparationPlanes(listSimObjects(i)))
                Else
                    lData = 0
                End If

                ' Bit SeqNum of fStrobes decides the light, so three neighbouring sequence numbers
                ' are lit together; at tick 5 the window is &HE0 and SeqNum 5, 6 and 7 are on.
                lData = lData And (fStrobes >> listSimObjects(i).SeqNum) And 1

                If lData <> listSimObjects(i).LastValue Then
                    listSimObjects(i).LastValue = lData
                    sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                End If
            Next

            '** flashing beacons **
            For i As Integer = iSimObjects_Beacon_Start To iSimObjects_Beacon_End
                ' Beacons run on every call and ignore the airport state and the viewing sectors;
                ' only Flash and the two branches below shape their value.
                If listSimObjects(i).ID = 0 Then : Continue For : End If

                ' A positive Duration_Flash selects value 2 with a window of Duration_Flash \ 20
                ' ticks (100 gives 5) when fTOD is not 1 or Flashes is 0. Otherwise the value is 1
                ' with a fixed 3-tick window.
                If listSimObjects(i).Duration_Flash > 0 AndAlso (fTOD <> 1 OrElse listSimObjects(i).Flashes = 0) Then
                    lData = 2
                    duration_sequence = listSimObjects(i).Duration_Flash \ 20
                Else
                    lData = 1
                    duration_sequence = 3
                End If
                ' Flash's True converts to -1, so And leaves the branch value 1 or 2 inside the
                ' window and 0 outside it.
                lData = CLng(Flash(listSimObjects(i), duration_sequence)) And lData

                If lData <> listSimObjects(i).LastValue Then
                    listSimObjects(i).LastValue = lData
                    sc.SetDataOnSimObject(Struct_ID.Flags, listSimObjects(i).ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, lData)
                End If
            Next

        Catch ex As Exception
            ' Any exception ends the whole pass, so entries after the failing one wait for the
            ' next call; the message box only appears while MainPanel.bSimRunning is True.
            If MainPanel.bSimRunning Then
                MsgBox("*")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the eyepoint is inside the object's viewing sectors: no higher than
    ''' Spread_V, taken as rise over horizontal distance, and within half of Spread_H (radians) of
    ''' the direction Facing. A zero or negative Spread_V or Spread_H turns that test off, and with
    ''' both off the result is always True.
    ''' </summary>
    Private Function SeparationPlanes(ByRef simobject As SimObject) As Boolean

        Dim delta_lat As Double
        Dim delta_lon As Double
        Dim delta_alt_f As Single
        Dim dist_f As Double
        Dim angle As Double
        Dim diff As Double

        '*** determine distance to SimObject
        '*** diffs
        delta_lat = simobject.Lat - nEyepoint_Lat
        ' Longitude differences are scaled by the cosine of the eyepoint latitude so that both
        ' deltas measure comparable ground distance.
        delta_lon = (simobject.Lon - nEyepoint_Lon) * nCos_Eyepoint_Lat
        delta_alt_f = nEyepoint_Alt_F - simobject.Alt_F
        '*** horizontal distance
        If simobject.Spread_V > 0 Then
            dist_f = Math.Sqrt(delta_lat * delta_lat + delta_lon * delta_lon) * 20890067.59995093
            '*** check vertical spread
            If simobject.Spread_V > 0 AndAlso delta_alt_f / dist_f > simobject.Spread_V Then
                SeparationPlanes = False
                Exit Function
            End If
        End If
        '*** check horizontal spread
        If simobject.Spread_H > 0 Then
            If delta_lat <> 0.0# Then
                ' The deltas run from the eyepoint to the object. Atan, plus Math.PI when
                ' delta_lat is negative, gives that direction in the range -π/2 to 3π/2, measured
                ' from increasing latitude toward increasing longitude.
                angle = Math.Atan(delta_lon / delta_lat)
                If delta_lat < 0.0# Then angle += Math.PI

            ElseIf delta_lon >= 0.0# Then
                angle = Math.PI / 2.0#
            Else : angle = -Math.PI / 2.0#
            End If

            ' A single ±2π step folds diff toward -π..π. For equal deltas the angle is 0.785; with
            ' Facing 0.5, diff is 0.285, which is inside when Spread_H exceeds 0.57.
            diff = angle - simobject.Facing
            If diff > Math.PI Then
                diff -= 2.0# * Math.PI
            ElseIf diff < -Math.PI Then
                diff += 2.0# * Math.PI
            End If
            SeparationPlanes = Math.Abs(diff) < simobject.Spread_H / 2
        Else
            SeparationPlanes = True
        End If
    End Function

    ''' <summary>
    ''' Returns the bit pattern for a glide-slope indicator from the tangent of the eyepoint's
    ''' elevation seen from the object. The deltas here run from object to eyepoint, but only their
    ''' squares enter the distance, so their sign does not matter.
    ''' </summary>
    Private Function Control_PAPI_VASI(ByRef simobject As SimObject) As Integer

        Dim delta_lat As Double
        Dim delta_lon As Double
        Dim delta_alt_f As Single
        Dim dist_f As Double
        Dim tan As Double

        '*** determine distance to SimObject
        '*** diffs in radians
        delta_lat = nEyepoint_Lat - simobject.Lat
        delta_lon = (nEyepoint_Lon - simobject.Lon) * nCos_Eyepoint_Lat
        delta_alt_f = nEyepoint_Alt_F - simobject.Alt_F
        '*** convert diffs to feet
        dist_f = Math.Sqrt(delta_lat * delta_lat + delta_lon * delta_lon) * 20890067.59995093
        '*** calculate tangent
        If dist_f = 0.0# Then : Return 0 : End If
        tan = delta_alt_f / dist_f
        ' Above the Spread_V limit the indicator returns 0; a zero Spread_V removes the limit.
        If simobject.Spread_V = 0.0F OrElse tan < simobject.Spread_V Then
            ' ToUpper makes the type name match regardless of case.
            Select Case simobject.GSType.ToUpper
                Case "PAPI-RIGHT"
                    ' Thresholds are tried from Tan_GS4 down, so the first one the tangent exceeds
                    ' picks the pattern, and a tangent at or below Tan_GS1 gets the last one. With
                    ' Tan_GS1 to Tan_GS4 ascending, each pattern covers the band between two
                    ' neighbouring thresholds.
                    If tan > simobject.Tan_GS4 Then : Return &H55
                    ElseIf tan > simobject.Tan_GS3 Then : Return &H56
                    ElseIf tan > simobject.Tan_GS2 Then : Return &H5A
                    ElseIf tan > simobject.Tan_GS1 Then : Return &H6A
                    Else : Return &HAA
                    End If
                Case "PAPI-LEFT"
                    If tan > simobject.Tan_GS4 Then : Return &H55
                    ElseIf tan > simobject.Tan_GS3 Then : Return &H95
                    ElseIf tan > simobject.Tan_GS2 Then : Return &HA5
                    ElseIf tan > simobject.Tan_GS1 Then : Return &HA9
                    Else : Return &HAA
                    End If
                ' The two-light variants use only Tan_GS1 and Tan_GS2, and their patterns sit in
                ' the low four bits.
                Case "PAPI-2-RIGHT"
                    If tan > simobject.Tan_GS2 Then : Return &H5
                    ElseIf tan > simobject.Tan_GS1 Then : Return &H6
                    Else : Return &HA
                    End If
                Case "PAPI-2-LEFT"
                    If tan > simobject.Tan_GS2 Then : Return &H5
                    ElseIf tan > simobject.Tan_GS1 Then : Return &H9
                    Else : Return &HA
                    End If
                ' All three VASI names share a single split at Tan_GS1.
                Case "VASI",
                        "VASI-2",
                        "VASI-3"
                    If tan > simobject.Tan_GS1 Then
                        Return &H15
                    Else : Return &H2A
                    End If
                Case Else
                    Return 0 'not known type
            End Select
        Else
            Return 0 'out of "flyaway" zone
        End If
    End Function

    Private Function Flash(simobject As SimObject, duration_flash As Integer) As Boolean
        ' One cycle is Duration_Seq*50 ticks, so 2 gives 100. Each SeqNum starts an eighth of the
        ' cycle (cycle \ 8) after the previous one, eight steps round: 100 \ 8 = 12, so SeqNum 3
        ' starts at tick 36. The window is inclusive, lasting duration_flash + 1 ticks.
        ' Duration_Seq must not be 0.
        Dim total_spread As Integer = simobject.Duration_Seq * 50
        Dim phase As Integer = (total_spread \ 8) * (simobject.SeqNum Mod 8)
        Dim time As Integer = nTicks_20ms Mod total_spread

        Return time >= phase AndAlso time <= phase + duration_flash
    End Function

End Module
