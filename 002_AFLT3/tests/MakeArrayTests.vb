Imports System.Windows.Forms

Public Class MakeArrayTests

    ''' <summary>Starts the program with the stand-in simulators and opens a new library "Lib" whose
    ''' scenery folder "Field" exists under each simulator's Addon Scenery.</summary>
    Friend Shared Function StartWithLibrary() As MainPanel
        Dim f As MainPanel = StartMainPanel()
        For Each sFS As String In {"FS9", "FSX", "P3Dv4"}
            ' Each of the three simulator roots gets the same scenery folder, so a build can write
            ' into all of them.
            Directory.CreateDirectory(SimRoot & "/" & sFS & "/Addon Scenery/Field/scenery")
        Next
        Directory.CreateDirectory("Lib")
        ' Setting the path text is what opens the library in the main window.
        f.cbPath_Library.Text = Path.GetFullPath("Lib")
        f.tbPath_SceneryFolder.Text = "Field"
        Return f
    End Function

    Private Shared Function MakeArrayFrom(ByVal f As MainPanel, ByVal asDef() As String) As MakeArray
        ' Lib/Arrays already exists here because opening the library creates it.
        File.WriteAllLines("Lib/Arrays/Field.def", asDef)
        f.btnMakeArray.PerformClick()
        Dim ma As MakeArray = Application.OpenForms.OfType(Of MakeArray).Single
        ' The definition path is added and selected, so the window works from this file without a
        ' dialog.
        ma.cbPath_Def.Items.Add(Path.GetFullPath("Lib/Arrays/Field.def"))
        ma.cbPath_Def.SelectedIndex = ma.cbPath_Def.Items.Count - 1
        ' All three simulators are checked, so Go builds one BGL for each.
        For Each nFS As Integer In {FSVersion.FSVER_FS9, FSVersion.FSVER_FSX, FSVersion.FSVER_PV4}
            ma.listChks.First(Function(c) c.fsver = nFS).chk.Checked = True
        Next
        ma.btnGo.PerformClick()
        Return ma
    End Function

    <Fact>
    Public Sub Array_Is_Compiled_Into_Each_Checked_Simulator()
        RunInProgram(GetType(MakeArrayTests), NameOf(Array_Body))
    End Sub

    Public Shared Sub Array_Body()
        Dim f As MainPanel = StartWithLibrary()
        ' Each block is a header line with position, altitude and heading, followed by element
        ' lines and closed by "/>".
        MakeArrayFrom(f, {"; two blocks", "<47.5|-122.25|100F|90", "Omni|0|10|0|Blue", "Split|5|0|0|Green/Red", "/>",
                          "<S33 30.0|E151 15.0|10M|0|North", "PAPI-Left|0|0|0|1/3.0", "/>"})
        Assert.Empty(Messages)
        For Each sFS As String In {"FS9", "FSX", "P3Dv4"}
            Assert.True(File.Exists(SimRoot & "/" & sFS & "/Addon Scenery/Field/scenery/Field.bgl"), sFS)
        Next
        Dim sXml As String = File.ReadAllText("Lib/Arrays/Field.xml")
        ' The two blocks hold three lights in all, and each light becomes one SceneryObject.
        Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches(sXml, "<SceneryObject").Count)
        Assert.Contains("imageComplexity=""NORMAL""", sXml)
        ' The light 10 m along heading 90 from the first header lies east of it.
        Assert.Matches("lat=""47\.49999999\d*""\s+lon=""-122\.2498", sXml)
        ' One INI is written for each distinct light type in the definition: Omni, Split and
        ' PAPI-Left.
        Assert.Equal(3, Directory.GetFiles("Lib/INI", "*.ini").Length)
        f.Close()
    End Sub

    <Fact>
    Public Sub A_Missing_Compiler_Is_Asked_For_Until_Cancelled()
        RunInProgram(GetType(MakeArrayTests), NameOf(Missing_Compiler_Body))
    End Sub

    Public Shared Sub Missing_Compiler_Body()
        Dim f As MainPanel = StartWithLibrary()
        ' The FSX compiler is gone; a wrong file is picked for it, then the question cancelled.
        File.Delete(FSVersion.sPath_BGLComp(FSVersion.FSVER_FSX).Replace("\", "/"))
        File.Delete(SimRoot & "/FSX/Addon Scenery/Field/scenery/Field.bgl")
        ' The first dialog is answered with the program's own executable, a wrong file, and the
        ' second is cancelled.
        LibraryTests.PickFolder(Path.GetFullPath("AFLT3.exe"), Nothing)
        MakeArrayFrom(f, {"<47.5|-122.25|100F|90", "Omni|0|10|0|Blue", "/>"})
        Assert.StartsWith("Please locate BGLComp.exe for FSX", Messages(0))
        Assert.Equal("That is not the FSX compiler.", Messages(1))
        ' With no compiler, no FSX BGL is written.
        Assert.False(File.Exists(SimRoot & "/FSX/Addon Scenery/Field/scenery/Field.bgl"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Bad_Latitude_Is_Reported_And_Nothing_Compiled()
        RunInProgram(GetType(MakeArrayTests), NameOf(Bad_Latitude_Body))
    End Sub

    Public Shared Sub Bad_Latitude_Body()
        Dim f As MainPanel = StartWithLibrary()
        For Each sFS As String In {"FS9", "FSX", "P3Dv4"}
            File.Delete(SimRoot & "/" & sFS & "/Addon Scenery/Field/scenery/Field.bgl")
        Next
        MakeArrayFrom(f, {"<47.5|-122.25|100F|90", "Omni|0|10|0|Blue", "/>", "<95.5|10|0|0", "Omni|0|10|0|Blue", "/>"})
        Assert.Equal({"Invalid latitude at Line 4"}, Messages)
        ' One bad block stops the whole build, so neither the XML nor any BGL is written, even for
        ' the valid first block.
        Assert.False(File.Exists("Lib/Arrays/Field.xml"))
        Assert.False(File.Exists(SimRoot & "/FSX/Addon Scenery/Field/scenery/Field.bgl"))
        f.Close()
    End Sub

End Class
