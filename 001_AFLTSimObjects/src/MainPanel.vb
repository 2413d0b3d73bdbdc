Imports LockheedMartin.Prepar3D.SimConnect

''' <summary>
''' The SimObjects program's window. It loads the lights from the XML folder, connects to the
''' simulator through SimConnect (waiting, with an Abort button, while none answers), creates each
''' light as a simulated object, asks for the eyepoint, time of day, visibility, local time and
''' radios every second, and switches the lights every 20 ms tick (Control_SimObjects).
''' </summary>
Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Friend Shared bSimRunning As Boolean

    Private Const SIMCONNECT_UNUSED As UInteger = UInteger.MaxValue
    Private Const TICKS_PER_MINUTE As Integer = 3000

    Private Enum Request_ID
        Sim
        Create      ' Create + the light's index in listSimObjects
    End Enum

    ''' <summary>What the simulator is asked for, in the order of the Struct_ID.Sim definition.</summary>
    Private Structure SimData
        Public Lat As Double
        Public Lon As Double
        Public Alt_F As Double
        Public TimeOfDay As Double
        Public Visibility_M As Double
        Public LocalTime As Double
        Public Com As Double
        Public Nav1 As Double
        Public Nav2 As Double
        Public Adf As Double
        Public Transponder As Double
    End Structure

    Private WithEvents tmrConnect As New Timer With {.Interval = 1000}
    Private WithEvents tmr20ms As New Timer With {.Interval = 20}
    Private lblStatus As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Private Sub MainPanel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "AFLT (SimObjects)"
        ClientSize = New Size(360, 90)
        Controls.Add(lblStatus)
        XML.GetSimObjects()
        lblStatus.Text = listSimObjects.Count & " lights at " & listAirports.Count & " airports"
        bAbort = False
        If Not Connect() Then
            MessageBox_NonModal.MsgBox_NonModal("Waiting for the simulator...", 0, Integer.MaxValue, True)
            tmrConnect.Start()
        End If
    End Sub

    Private Sub tmrConnect_Tick(sender As Object, e As EventArgs) Handles tmrConnect.Tick
        If bAbort Then
            tmrConnect.Stop()
            Close()
        ElseIf Connect() Then
            tmrConnect.Stop()
            MessageBox_NonModal.CloseMsgBox()
        End If
    End Sub

    ''' <summary>Opens SimConnect, defines the data, creates the lights and starts the 20 ms timer;
    ''' False while no simulator answers.</summary>
    Private Function Connect() As Boolean
        Try
            sc = New SimConnect("AFLT (SimObjects)", Handle, 0, Nothing, 0)
        Catch ex As Runtime.InteropServices.COMException
            Return False
        End Try
        bSimRunning = True
        AddHandler sc.OnRecvAssignedObjectId, AddressOf ObjectID_Assigned
        AddHandler sc.OnRecvSimobjectData, AddressOf SimData_Received

        ' The light models switch on this datum.
        sc.AddToDataDefinition(Struct_ID.Flags, "VELOCITY BODY Z", "number", SIMCONNECT_DATATYPE.INT64, 0, SIMCONNECT_UNUSED)
        For Each asDatum As String() In {({"PLANE LATITUDE", "radians"}), ({"PLANE LONGITUDE", "radians"}), ({"PLANE ALTITUDE", "feet"}),
                                         ({"TIME OF DAY", "enum"}), ({"AMBIENT VISIBILITY", "meters"}), ({"LOCAL TIME", "seconds"}),
                                         ({"COM ACTIVE FREQUENCY:1", "MHz"}), ({"NAV ACTIVE FREQUENCY:1", "MHz"}), ({"NAV ACTIVE FREQUENCY:2", "MHz"}),
                                         ({"ADF ACTIVE FREQUENCY:1", "Hz"}), ({"TRANSPONDER CODE:1", "number"})}
            sc.AddToDataDefinition(Struct_ID.Sim, asDatum(0), asDatum(1), SIMCONNECT_DATATYPE.FLOAT64, 0, SIMCONNECT_UNUSED)
        Next
        sc.RegisterDataDefineStruct(Of SimData)(Struct_ID.Sim)
        sc.RequestDataOnSimObject(Request_ID.Sim, Struct_ID.Sim, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)

        For i As Integer = 0 To listSimObjects.Count - 1
            Dim position As New SIMCONNECT_DATA_INITPOSITION
            position.Latitude = listSimObjects(i).Lat * 180 / Math.PI
            position.Longitude = listSimObjects(i).Lon * 180 / Math.PI
            position.Altitude = listSimObjects(i).Alt_F
            position.Heading = listSimObjects(i).Hdg * 180 / Math.PI
            sc.AICreateSimulatedObject(listSimObjects(i).Title, position, CType(Request_ID.Create + i, Request_ID))
        Next
        bStarted = True
        lblStatus.Text &= " - connected"
        tmr20ms.Start()
        Return True
    End Function

    Private Sub ObjectID_Assigned(sender As SimConnect, data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
        listSimObjects(CInt(data.dwRequestID) - Request_ID.Create).ID = data.dwObjectID
    End Sub

    ''' <summary>Keeps the eyepoint and the sky, and works out each airport's Open, Active and PCL_On
    ''' from its operating hours (local minutes after midnight) and PCL trigger radio.</summary>
    Private Sub SimData_Received(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Dim sim As SimData = CType(data.dwData(0), SimData)
        nEyepoint_Lat = sim.Lat
        nEyepoint_Lon = sim.Lon
        nCos_Eyepoint_Lat = Math.Cos(sim.Lat)
        nEyepoint_Alt_F = CSng(sim.Alt_F)
        fTOD = CInt(sim.TimeOfDay)
        nVisibility_M = sim.Visibility_M
        Dim nTime As Integer = CInt(Math.Floor(sim.LocalTime / 60))

        For Each ap As Airport In listAirports
            ap.Active = ap.PosnKnown
            If ap.Opens <= ap.Closes Then
                ap.Open = nTime >= ap.Opens AndAlso nTime <= ap.Closes
            Else
                ap.Open = nTime >= ap.Opens OrElse nTime <= ap.Closes
            End If
            ' Tune carries three added zeros: Hz for an ADF in kHz, a code times 1000 for the
            ' transponder; they leave a COMM or NAV frequency in MHz as it is.
            Dim nRadio As Double = -1
            Select Case ap.PCL_Trigger
                Case PCL_TRIGGER_COMM : nRadio = sim.Com
                Case PCL_TRIGGER_NAV1 : nRadio = sim.Nav1
                Case PCL_TRIGGER_NAV2 : nRadio = sim.Nav2
                Case PCL_TRIGGER_ADF : nRadio = sim.Adf
                Case PCL_TRIGGER_TRANSPONDER : nRadio = sim.Transponder * 1000
            End Select
            Dim bTuned As Boolean = nRadio >= 0 AndAlso Math.Abs(nRadio - Val(ap.PCL_Tune)) < 0.001
            If bTuned AndAlso ap.PCL_On < 0 Then
                ap.PCL_On = nTicks_20ms
            ElseIf ap.PCL_On >= 0 AndAlso If(ap.PCL_AutoOff > 0, nTicks_20ms - ap.PCL_On > ap.PCL_AutoOff * TICKS_PER_MINUTE, Not bTuned) Then
                ap.PCL_On = -1
            End If
        Next
    End Sub

    Private Sub tmr20ms_Tick(sender As Object, e As EventArgs) Handles tmr20ms.Tick
        nTicks_20ms += 1
        sc.ReceiveMessage()
        Control.Control_SimObjects()
    End Sub

End Class
