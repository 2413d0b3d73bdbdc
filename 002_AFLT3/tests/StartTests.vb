Imports System.Windows.Forms

Public Class StartTests

    <Fact>
    Public Sub Start_Shows_Types_Colours_And_Simulators()
        RunInProgram(GetType(StartTests), NameOf(Start_Body))
    End Sub

    Public Shared Sub Start_Body()
        Dim f As MainPanel = StartMainPanel()
        Dim sSim As String = SimRoot

        Assert.Equal("Airfield Lights Toolkit - Version 3.1.02(f)", f.Text)
        Assert.Equal(10, f.cbType_Light.Items.Count)
        Assert.Contains("Beacon_S", f.cbType_Light.Items.Cast(Of String))
        Assert.Contains("Amber", f.cbColor_Front.Items.Cast(Of String))
        Assert.DoesNotContain("PAPI-RED", f.cbColor_Front.Items.Cast(Of String))
        Assert.True(Common.listColor.Exists(Function(c) c.Name = "PAPI-RED"))
        Assert.Equal(sSim & "/FSX", FSVersion.sPathFS(FSVersion.FSVER_FSX))
        Assert.Equal(sSim & "/P3Dv4", FSVersion.sPathFS(FSVersion.FSVER_PV4))
        Assert.Empty(Messages)

        ' A scenery folder name gives each simulator its slot under Addon Scenery.
        Directory.CreateDirectory(sSim & "/FSX/Addon Scenery/StartField/scenery")
        f.tbPath_SceneryFolder.Text = "StartField"
        Assert.Equal(sSim & "/FSX\Addon Scenery\StartField\scenery", Common.sPath_Scenery_Save(FSVersion.FSVER_FSX))
        Assert.Equal("", Common.sPath_Scenery_Save(FSVersion.FSVER_FS9))

        f.Close()
        Assert.Contains("Path to FSX=" & sSim & "/FSX", File.ReadAllText("AFLT.ini"))
    End Sub

    <Fact>
    Public Sub Start_Reports_An_Invalid_Types_Line()
        RunInProgram(GetType(StartTests), NameOf(Invalid_Types_Body))
    End Sub

    Public Shared Sub Invalid_Types_Body()
        File.WriteAllLines("Types.txt", {"; comment", "Edge|Stake|OMNI|1||||||False|M|0/0.3/0", "Bad|Stake|NOSTYLE|1||||||False|M|0/0/0", "Later|Stake|OMNI|1||||||False|M|0/0/0"})
        Dim f As MainPanel = StartMainPanel()
        Assert.Equal("""Types.txt"" contains an invalid entry at Line 3", Messages(0))
        Assert.Equal({"Edge"}, f.cbType_Light.Items.Cast(Of String).ToArray)
        f.Close()
    End Sub

End Class
