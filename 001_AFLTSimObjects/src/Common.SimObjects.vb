Imports LockheedMartin.Prepar3D.SimConnect

''' <summary>
''' The SimObjects program's part of Common: the airports and lights read from the XML files, and
''' what the 20 ms control pass reads of the simulator.
''' </summary>
Partial Module Common

    ''' <summary>Light groups; the values are positions in A_TYPE_STRING.</summary>
    Friend Enum SimObjects
        Omni = 1
        Split = 2
        Approach = 3
        PAPI = 4
        VASI = 5
        Strobe = 6
        Wigwag = 8
        Beacon = 9
        Group_1 = 10
    End Enum

    ''' <summary>SimConnect data definitions.</summary>
    Friend Enum Struct_ID
        Flags
        Sim
    End Enum

    ''' <summary>One airport. Open and PCL_On are worked out from the simulator's local time and
    ''' radios; PCL_On is the tick the trigger radio was tuned, -1 when it is not.</summary>
    Friend Class Airport
        Friend Name As String = ""
        Friend Lat As Double
        Friend Lon As Double
        Friend PosnKnown As Boolean
        Friend Opens As Integer = 0
        Friend Closes As Integer = 2359
        Friend PCL_Clicks As Integer
        Friend PCL_Trigger As String = ""
        Friend PCL_Tune As String = ""
        Friend PCL_AutoOff As Integer
        Friend Active As Boolean
        Friend Open As Boolean = True
        Friend PCL_On As Integer = -1
    End Class

    ''' <summary>One light. Positions and angles in radians, altitude in feet; ID is the object ID
    ''' the simulator assigned, 0 until then.</summary>
    Friend Class SimObject
        Friend Name As String = ""
        Friend Title As String = ""
        Friend Type As Integer = -1
        Friend ID As UInteger
        Friend Index_AP As Integer
        Friend Lat As Double
        Friend Lon As Double
        Friend Alt_F As Single
        Friend AGL As Boolean
        Friend Hdg As Single
        Friend Facing As Single
        Friend Spread_H As Single
        Friend Spread_V As Single
        Friend PCL As Boolean
        Friend Duration_Seq As Integer
        Friend Flashes As Integer
        Friend Duration_Flash As Integer
        Friend SeqNum As Integer
        Friend GlideSlope As Single
        Friend GSType As String = ""
        Friend Tan_GS1 As Double
        Friend Tan_GS2 As Double
        Friend Tan_GS3 As Double
        Friend Tan_GS4 As Double
        Friend LastValue As Long
    End Class

    Friend listAirports As New List(Of Airport)
    Friend listSimObjects As New List(Of SimObject)
    ' Each group is empty (End = Start - 1) until an AFLT file fills it.
    Friend iSimObjects_Split_Start As Integer, iSimObjects_Split_End As Integer = -1
    Friend iSimObjects_Approach_Start As Integer, iSimObjects_Approach_End As Integer = -1
    Friend iSimObjects_Strobe_Start As Integer, iSimObjects_Strobe_End As Integer = -1
    Friend iSimObjects_PAPI_Start As Integer, iSimObjects_PAPI_End As Integer = -1
    Friend iSimObjects_Wigwag_Start As Integer, iSimObjects_Wigwag_End As Integer = -1
    Friend iSimObjects_Beacon_Start As Integer, iSimObjects_Beacon_End As Integer = -1
    Friend iSimObjects_Omni_Start As Integer, iSimObjects_Omni_End As Integer = -1

    Friend sc As SimConnect
    Friend bStarted As Boolean
    Friend nTicks_20ms As Integer
    ''' <summary>The simulator's time of day: 0 dawn, 1 day, 2 dusk, 3 night.</summary>
    Friend fTOD As Integer
    Friend nVisibility_M As Double
    Friend fWigwag As Integer
    Friend fStrobes As Integer
    Friend nEyepoint_Lat As Double
    Friend nEyepoint_Lon As Double
    Friend nCos_Eyepoint_Lat As Double = 1
    Friend nEyepoint_Alt_F As Single

End Module
