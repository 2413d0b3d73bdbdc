' Stand-in for the simulator's managed SimConnect (LockheedMartin.Prepar3D.SimConnect): not a
' simulator, only the members the SimObjects program calls, working against files. The folder
' $AFLT_SIM (default $HOME/AFLT-sim) holds them:
' - simconnect-state.txt: while it exists the stand-in simulator is running and a connection is
'   accepted; its "datum name=value" lines give the values the data requests deliver (positions
'   in degrees, converted when radians are asked for). A run edits it, e.g. to move the eyepoint.
' - simconnect.log: every object created ("Create <id> <title> <lat> <lon> <alt> <hdg>") and every
'   value set on an object ("Set <id> <value>") is appended to it.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace LockheedMartin.Prepar3D.SimConnect

    Public Enum SIMCONNECT_DATATYPE
        INVALID
        INT32
        INT64
        FLOAT32
        FLOAT64
    End Enum

    Public Enum SIMCONNECT_DATA_SET_FLAG
        [DEFAULT] = 0
    End Enum

    Public Enum SIMCONNECT_PERIOD
        NEVER
        ONCE
        VISUAL_FRAME
        SIM_FRAME
        SECOND
    End Enum

    Public Enum SIMCONNECT_DATA_REQUEST_FLAG
        [DEFAULT] = 0
    End Enum

    Public Structure SIMCONNECT_DATA_INITPOSITION
        Public Latitude As Double
        Public Longitude As Double
        Public Altitude As Double
        Public Pitch As Double
        Public Bank As Double
        Public Heading As Double
        Public OnGround As UInteger
        Public Airspeed As UInteger
    End Structure

    Public Class SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_ASSIGNED_OBJECT_ID
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwObjectID As UInteger
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwObjectID As UInteger
        Public dwDefineID As UInteger
        Public dwData() As Object
    End Class

    Public Class SimConnect
        Implements IDisposable

        Public Const SIMCONNECT_OBJECT_ID_USER As UInteger = 0

        Public Delegate Sub RecvAssignedObjectIdEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
        Public Delegate Sub RecvSimobjectDataEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Public Event OnRecvAssignedObjectId As RecvAssignedObjectIdEventHandler
        Public Event OnRecvSimobjectData As RecvSimobjectDataEventHandler

        Private ReadOnly sFolder As String
        Private ReadOnly dictDefinitions As New Dictionary(Of UInteger, List(Of String()))
        Private ReadOnly dictStructs As New Dictionary(Of UInteger, Type)
        Private ReadOnly listRequests As New List(Of UInteger())
        Private ReadOnly queueAssigned As New Queue(Of SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
        Private nNextObjectID As UInteger = 1
        Private tLastData As Date = Date.MinValue

        ''' <summary>Connects to the stand-in simulator; a COMException while it isn't running.</summary>
        Public Sub New(ByVal szName As String, ByVal hWnd As IntPtr, ByVal UserEventWin32 As UInteger, ByVal hEventHandle As WaitHandle, ByVal ConfigIndex As UInteger)
            sFolder = If(Environment.GetEnvironmentVariable("AFLT_SIM"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "AFLT-sim"))
            If Not File.Exists(StatePath) Then Throw New COMException("The simulator is not running.", &H80004005)
        End Sub

        Private ReadOnly Property StatePath As String
            Get
                Return Path.Combine(sFolder, "simconnect-state.txt")
            End Get
        End Property

        Private Sub Log(ByVal sLine As String)
            File.AppendAllText(Path.Combine(sFolder, "simconnect.log"), sLine & Environment.NewLine)
        End Sub

        Public Sub AddToDataDefinition(ByVal DefineID As [Enum], ByVal DatumName As String, ByVal UnitsName As String, ByVal DatumType As SIMCONNECT_DATATYPE, ByVal fEpsilon As Single, ByVal DatumID As UInteger)
            Dim nID As UInteger = Convert.ToUInt32(DefineID)
            If Not dictDefinitions.ContainsKey(nID) Then dictDefinitions(nID) = New List(Of String())
            dictDefinitions(nID).Add({DatumName, UnitsName})
        End Sub

        Public Sub RegisterDataDefineStruct(Of T)(ByVal dwID As [Enum])
            dictStructs(Convert.ToUInt32(dwID)) = GetType(T)
        End Sub

        Public Sub AICreateSimulatedObject(ByVal szContainerTitle As String, ByVal InitPos As SIMCONNECT_DATA_INITPOSITION, ByVal RequestID As [Enum])
            Dim data As New SIMCONNECT_RECV_ASSIGNED_OBJECT_ID With {.dwRequestID = Convert.ToUInt32(RequestID), .dwObjectID = nNextObjectID}
            nNextObjectID += 1UI
            Log(String.Format(CultureInfo.InvariantCulture, "Create {0} {1} {2:0.000000} {3:0.000000} {4:0.0} {5:0.0}", data.dwObjectID, szContainerTitle, InitPos.Latitude, InitPos.Longitude, InitPos.Altitude, InitPos.Heading))
            queueAssigned.Enqueue(data)
        End Sub

        Public Sub SetDataOnSimObject(ByVal DefineID As [Enum], ByVal ObjectID As UInteger, ByVal Flags As SIMCONNECT_DATA_SET_FLAG, ByVal pDataSet As Object)
            Log(String.Format(CultureInfo.InvariantCulture, "Set {0} {1}", ObjectID, pDataSet))
        End Sub

        Public Sub RequestDataOnSimObject(ByVal RequestID As [Enum], ByVal DefineID As [Enum], ByVal ObjectID As UInteger, ByVal Period As SIMCONNECT_PERIOD, ByVal Flags As SIMCONNECT_DATA_REQUEST_FLAG, ByVal origin As UInteger, ByVal interval As UInteger, ByVal limit As UInteger)
            listRequests.Add({Convert.ToUInt32(RequestID), Convert.ToUInt32(DefineID), ObjectID})
        End Sub

        ''' <summary>Hands out the assigned object IDs, then the requested data from the state file,
        ''' read again at most four times a second.</summary>
        Public Sub ReceiveMessage()
            Do While queueAssigned.Count > 0
                RaiseEvent OnRecvAssignedObjectId(Me, queueAssigned.Dequeue)
            Loop
            If listRequests.Count = 0 OrElse (Now - tLastData).TotalMilliseconds < 250 OrElse Not File.Exists(StatePath) Then Return
            tLastData = Now
            Dim dictState As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sLine As String In File.ReadAllLines(StatePath)
                Dim n As Integer = sLine.IndexOf("="c)
                If n > 0 Then dictState(sLine.Substring(0, n).Trim) = sLine.Substring(n + 1).Trim
            Next
            For Each aRequest As UInteger() In listRequests
                ' The data arrive as the simulator sends them: one 64-bit float per datum, in the
                ' order of the definition, laid out into the registered structure.
                Dim listDatums As List(Of String()) = dictDefinitions(aRequest(1))
                Dim aValues(listDatums.Count - 1) As Double
                For i As Integer = 0 To listDatums.Count - 1
                    If dictState.ContainsKey(listDatums(i)(0)) Then aValues(i) = Double.Parse(dictState(listDatums(i)(0)), CultureInfo.InvariantCulture)
                    If listDatums(i)(1).Equals("radians", StringComparison.OrdinalIgnoreCase) Then aValues(i) *= Math.PI / 180
                Next
                Dim pData As IntPtr = Marshal.AllocHGlobal(8 * aValues.Length)
                Marshal.Copy(aValues, 0, pData, aValues.Length)
                Dim oData As Object = Marshal.PtrToStructure(pData, dictStructs(aRequest(1)))
                Marshal.FreeHGlobal(pData)
                RaiseEvent OnRecvSimobjectData(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA With {.dwRequestID = aRequest(0), .dwObjectID = aRequest(2), .dwDefineID = aRequest(1), .dwData = {oData}})
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
