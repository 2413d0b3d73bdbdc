Imports System.Windows.Forms

Public Class MakeLibraryTests

    ''' <summary>A library with elements on FS9 and FSX bases and a light-only one, and the Make
    ''' Library dialog open for the target sTarget with all models of its list checked.</summary>
    Friend Shared Function OpenMakeLibrary(ByVal sTarget As String, ParamArray asMore() As String) As MakeLibrary
        Dim f As MainPanel = MakeArrayTests.StartWithLibrary()
        For Each sType As String In asMore
            LibraryTests.MakeElement(f, "More_" & sType, sType)
        Next
        LibraryTests.MakeElement(f, "Edge", "Omni")
        LibraryTests.MakeElement(f, "Glide", "PAPI-Left")
        LibraryTests.MakeElement(f, "Flash", "Strobe")
        f.chkLightOnly.Checked = True
        f.btnGo.PerformClick()
        f.btnMakeLibrary.PerformClick()
        Dim ml As MakeLibrary = Application.OpenForms.OfType(Of MakeLibrary).Single
        ml.gbSave.Controls.OfType(Of RadioButton).First(Function(rb) rb.Text = sTarget).Checked = True
        ml.tbBaseFileName.Text = "AFLT_Lib"
        Return ml
    End Function

    ''' <summary>Makes the library for sTarget with every model of its list checked, and returns
    ''' the target's scenery folder.</summary>
    Private Shared Function Make_Library_For(ByVal sTarget As String) As String
        Dim ml As MakeLibrary = OpenMakeLibrary(sTarget)
        Dim sScenery As String = SimRoot & "/" & sTarget & "/Addon Scenery/Field/scenery/"
        Assert.Equal(3, If(sTarget = "FS9", ml.lbModels_FS9, ml.lbModels_FSX).CheckedItems.Count)
        ' The dialog's timer runs while the box is open, as when a user reads it.
        AnswerDelay = 400
        ml.btnGo.PerformClick()
        Assert.Equal({"Library will be saved to """ & Path.GetDirectoryName(sScenery) & """." & vbCrLf & vbCrLf}, Messages.Select(Function(s) s.Replace("\", "/")))
        RunUntil(Function() Application.OpenForms.OfType(Of MessageBox_NonModal).Any)
        Assert.Equal(sTarget & " light libraries created.", Application.OpenForms.OfType(Of MessageBox_NonModal).Single.lblMsg.Text)
        Return sScenery
    End Function

    <Fact>
    Public Sub Library_For_FS9()
        RunInProgram(GetType(MakeLibraryTests), NameOf(FS9_Body))
    End Sub

    Public Shared Sub FS9_Body()
        Dim sScenery As String = Make_Library_For("FS9")
        Assert.Equal({"Edge.mdl", "Flash.mdl", "Glide.mdl"}, Directory.GetFiles("Lib/Lights").Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Assert.True(File.Exists(sScenery & "AFLT_Lib_FS9.bgl"))
        Assert.Contains("Lights\Glide.mdl", File.ReadAllText("Lib/AFLT_Lib_FS9.xml"))
    End Sub

    <Fact>
    Public Sub Library_For_FSX()
        RunInProgram(GetType(MakeLibraryTests), NameOf(FSX_Body))
    End Sub

    Public Shared Sub FSX_Body()
        Dim sScenery As String = Make_Library_For("FSX")
        Assert.Equal(6, Directory.GetFiles("Lib/Lights").Length)
        Assert.True(File.Exists(sScenery & "AFLT_Lib_FSX_Bases.bgl"))
        Assert.Contains("Lights\Edge.mdl", File.ReadAllText("Lib/AFLT_Lib_FSX_Bases.xml"))
        ' The lights of FSX models are FS9 models.
        Assert.True(File.Exists(sScenery & "AFLT_Lib_FS9 (For FSX).bgl"))
    End Sub

    <Fact>
    Public Sub Library_Made_Again_Into_The_Same_Folder()
        RunInProgram(GetType(MakeLibraryTests), NameOf(Again_Body))
    End Sub

    Public Shared Sub Again_Body()
        Dim sScenery As String = Make_Library_For("FS9")
        Messages.Clear()
        Application.OpenForms.OfType(Of MakeLibrary).Single.btnGo.PerformClick()
        ' Only the "Library will be saved" box: the XML written again keeps its encoding.
        Assert.Single(Messages)
        Assert.True(File.Exists(sScenery & "AFLT_Lib_FS9.bgl"))
    End Sub

    <Fact>
    Public Sub Missing_Base_Model_Is_Reported_And_The_Others_Made()
        RunInProgram(GetType(MakeLibraryTests), NameOf(Missing_Base_Body))
    End Sub

    Public Shared Sub Missing_Base_Body()
        Dim ml As MakeLibrary = OpenMakeLibrary("FS9")
        File.Delete("BaseModels/FS9/Box.mdl")
        ml.btnGo.PerformClick()
        Assert.Equal("Unable to create 3D model and/or light (to/for) ""Glide""." & vbCrLf & vbCrLf & "Base model not found.." & vbCrLf & vbCrLf & "Continue?", Messages(1))
        Assert.True(File.Exists("Lib/Lights/Edge.mdl") And File.Exists("Lib/Lights/Flash.mdl") And Not File.Exists("Lib/Lights/Glide.mdl"))
        Assert.DoesNotContain("Glide", File.ReadAllText("Lib/AFLT_Lib_FS9.xml"))
    End Sub

    <Fact>
    Public Sub Light_Code_That_Does_Not_Assemble_Is_Reported()
        RunInProgram(GetType(MakeLibraryTests), NameOf(Assemble_Body))
    End Sub

    Public Shared Sub Assemble_Body()
        Dim ml As MakeLibrary = OpenMakeLibrary("FSX")
        ' The assembler refuses the light code that an FSX model's lights are made of.
        Environment.SetEnvironmentVariable("BGLC_9_ERROR", "VAR_BASE_32 0")
        ml.btnGo.PerformClick()
        Assert.Contains(Messages, Function(s) s.StartsWith("Unable to create 3D model") AndAlso s.Contains("Unable to assemble the light code for .mdl file"))
    End Sub

End Class
