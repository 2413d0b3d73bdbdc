Imports System.Windows.Forms
Imports SO = AFLT_SimObjects_

''' <summary>
''' Each test runs the SimObjects program in its own process against files under "sim" and "XML",
''' and checks what it writes to sim/simconnect.log.
''' </summary>
Public Class SimObjectsTests

    ' Declared as XML, with a comment among the airport's settings.
    Private Const AIRPORT As String = "<?xml version=""1.0""?><AFLT><Airport ident=""KTST"" lat=""47.5"" lon=""-122.3""><PCL Clicks=""0"" Trigger="""" Tune="""" AutoOff=""0""/><!-- hours --><OperatingHours Opens=""360"" Closes=""1320""/></Airport>"

    ''' <summary>Points the SimConnect stand-in at a folder of this run; with bRunning its state file
    ''' says the simulator runs.</summary>
    Private Shared Function StandInSimulator(ByVal bRunning As Boolean) As String
        Dim sSim As String = Path.GetFullPath("sim")
        Directory.CreateDirectory(sSim)
        ' The SimConnect library reads and writes its files in the folder named by AFLT_SIM.
        Environment.SetEnvironmentVariable("AFLT_SIM", sSim)
        ' The eye starts 425 ft above the light's 328 ft at 43200 s, which is noon.
        If bRunning Then SetEye(328 + 425, 43200)
        Return sSim
    End Function

    ''' <summary>The eye 1 nm south of the light at altitude nAlt_F, at local time nTime (s).</summary>
    Private Shared Sub SetEye(ByVal nAlt_F As Double, ByVal nTime As Integer)
        ' 1/60° of latitude is 1 nm south. The invariant culture keeps the decimal point whatever
        ' the machine's locale.
        File.WriteAllLines("sim/simconnect-state.txt", {"PLANE LATITUDE=" & (47.5 - 1 / 60).ToString(Globalization.CultureInfo.InvariantCulture),
            "PLANE LONGITUDE=-122.3", "PLANE ALTITUDE=" & nAlt_F.ToString(Globalization.CultureInfo.InvariantCulture),
            "TIME OF DAY=3", "AMBIENT VISIBILITY=10000", "LOCAL TIME=" & nTime})
    End Sub

    <Fact>
    Public Sub PAPI_Shows_Its_Colours_As_The_Eye_Descends()
        RunInProgram(GetType(SimObjectsTests), NameOf(PAPI_Body))
    End Sub

    Public Shared Sub PAPI_Body()
        StandInSimulator(True)
        Directory.CreateDirectory("XML")
        File.WriteAllText("XML/KTST.xml", AIRPORT & "<SimObject Name=""KTST_P1""><Placement Lat=""47.5"" Lon=""-122.3"" Alt=""100"" AGL=""False"" Hdg=""0""/>" &
            "<Model SimTitle=""KTST_PAPI_Light"" Type=""PAPI""><ConditionalVisibility Heading=""0"" Spread_H=""60"" Spread_V=""10"" Range=""5"" PCL=""False""/>" &
            "<PAPI_VASI Slope=""3"" Type=""PAPI-Left""/></Model></SimObject></AFLT>")
        Dim f As New SO.MainPanel
        f.Show()
        Dim nLines As Integer = 0
        ' Above the slope all white, then one more red box at each band, all red below; past the
        ' vertical spread and while the airport is closed (06:00 to 22:00 in minutes), dark.
        For Each aStep As Integer() In {({425, 43200, &H55}), ({352, 43200, &H95}), ({317, 43200, &HA5}), ({280, 43200, &HA9}),
                                        ({180, 43200, &HAA}), ({1300, 43200, 0}), ({425, 43200, &H55}), ({425, 82800, 0}), ({425, 50400, &H55}), ({425, 18000, 0})}
            ' Each step's height is added to the light's 328 ft (its 100 m), and its time is local
            ' seconds: 82800 is 23:00 and 18000 is 05:00, both outside the hours 360 to 1320
            ' minutes.
            SetEye(328 + aStep(0), aStep(1))
            ' The first log line is the Create, so the first step waits for a second line. After
            ' that nLines is the last length minus one, so each later step waits for one new Set
            ' line.
            RunUntil(Function() File.Exists("sim/simconnect.log") AndAlso File.ReadAllLines("sim/simconnect.log").Length > nLines + 1)
            Dim asLog() As String = File.ReadAllLines("sim/simconnect.log")
            Assert.Equal("Set 1 " & aStep(2), asLog.Last)
            nLines = asLog.Length - 1
        Next
        ' The Create line carries the placement, with 100 m written as 328.1 ft and heading 0.
        Assert.StartsWith("Create 1 KTST_PAPI_Light 47.500000 -122.300000 328.1 0.0", File.ReadAllLines("sim/simconnect.log").First)
        f.Close()
    End Sub

    <Fact>
    Public Sub Beacons_Flash_One_After_Another()
        RunInProgram(GetType(SimObjectsTests), NameOf(Beacons_Body))
    End Sub

    Public Shared Sub Beacons_Body()
        StandInSimulator(True)
        Directory.CreateDirectory("XML")
        Dim sBeacon As String = "<SimObject Name=""KTST_B{0}""><Placement Lat=""47.5"" Lon=""-122.3"" Alt=""100"" AGL=""False"" Hdg=""0""/>" &
            "<Model SimTitle=""KTST_Beacon"" Type=""BEACON""><Flash Duration_Seq=""4"" Flashes=""0"" Duration_Flash=""100"" SeqNum=""{0}""/></Model></SimObject>"
        File.WriteAllText("XML/KTST.xml", AIRPORT & String.Format(sBeacon, 1) & String.Format(sBeacon, 2) & "</AFLT>")
        Dim f As New SO.MainPanel
        f.Show()
        ' The array starts empty so the wait can be checked before the log file exists.
        Dim asSets() As String = {}
        RunUntil(Function()
                     If File.Exists("sim/simconnect.log") Then asSets = File.ReadAllLines("sim/simconnect.log").Where(Function(s) s.StartsWith("Set")).ToArray
                     Return asSets.Length >= 2
                 End Function)
        ' One beacon's flash ends before the next one's begins.
        Assert.Equal(asSets(0).Substring(0, asSets(0).LastIndexOf(" ") + 1) & "0", asSets(1))
        f.Close()
    End Sub

    ''' <summary>Starts the program on an XML folder whose one file is not AFLT; it is reported. An
    ''' error box that comes back after every answer ends the run.</summary>
    Private Shared Function Start_On_A_File_Not_AFLT(ByVal bRunning As Boolean) As SO.MainPanel
        StandInSimulator(bRunning)
        Directory.CreateDirectory("XML")
        File.WriteAllText("XML/Other.xml", "<AFLT><Lights/></AFLT>")
        ' If a second box appears after the main panel shows, the boxes are printed and the
        ' process exits with code 1, so the test fails instead of looping.
        WhenShown(Of SO.MainPanel)(Sub(x)
                                       Console.WriteLine("Boxes: " & String.Join(" | ", Messages))
                                       Environment.Exit(1)
                                   End Sub, Function(x) Messages.Count > 1)
        Dim f As New SO.MainPanel
        f.Show()
        ' Show returns only after the timer has answered the box, so exactly one text is recorded
        ' by then.
        Assert.Equal("""" & Application.StartupPath & "/XML/Other.xml"" does not appear to be an AFLT SimObjects XML file.", Messages.Single)
        Return f
    End Function

    <Fact>
    Public Sub A_File_That_Is_Not_AFLT_Switches_Nothing()
        RunInProgram(GetType(SimObjectsTests), NameOf(Not_AFLT_Running_Body))
    End Sub

    Public Shared Sub Not_AFLT_Running_Body()
        Dim f As SO.MainPanel = Start_On_A_File_Not_AFLT(True)
        ' The program keeps ticking for over 100 of its counter's ticks, and no further box may
        ' appear in that time.
        RunUntil(Function() SO.Common.nTicks_20ms > 100)
        Assert.Single(Messages)
        f.Close()
    End Sub

    <Fact>
    Public Sub A_File_That_Is_Not_AFLT_Is_Reported_And_The_Wait_Aborted()
        RunInProgram(GetType(SimObjectsTests), NameOf(Not_AFLT_Body))
    End Sub

    Public Shared Sub Not_AFLT_Body()
        Dim f As SO.MainPanel = Start_On_A_File_Not_AFLT(False)
        RunUntil(Function() Application.OpenForms.OfType(Of SO.MessageBox_NonModal).Any)
        Dim box As SO.MessageBox_NonModal = Application.OpenForms.OfType(Of SO.MessageBox_NonModal).Single
        Assert.Equal("Waiting for the simulator...", box.lblMsg.Text)
        box.btnAbort.PerformClick()
        ' After Abort, no message box is reported open.
        Assert.False(New SO.MessageBox_NonModal().IsMsgBoxOpen)
        ' The abort also closes the main window.
        RunUntil(Function() f.IsDisposed)
    End Sub

End Class
