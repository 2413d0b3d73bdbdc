Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Class RulesTests

    <Fact>
    Public Sub Settings_Lists_And_Copies_Keep_Their_Values()
        ' A setting whose name starts another one's leaves that one alone.
        Dim listIni As New List(Of String) From {"Path to FSX SDK=C:\SDK", "Path to FSX=C:\FSX"}
        Files_Text.UpdateIniFile("Path to FSX", "D:\FSX", listIni)
        Assert.Equal({"Path to FSX SDK=C:\SDK", "Path to FSX=D:\FSX"}, listIni)
        Assert.Empty(Utilities.UniqueList_Str(CType(Nothing, List(Of Integer))))
        ' A colour copies, and the unidirectional strobe has its own type name.
        Dim c As Common.Color = New Common.Color("Blue|0000FF|0|1|0|1|fx_AFLT_Blue").DeepCopy()
        Assert.Equal("fx_AFLT_Blue", c.Effect)
        Assert.Equal(Common.TYPE_STRING_STROBE_UNI, Common.A_TYPE_STRING(Common.TYPE_FLAG_STROBE_UNI))
        ' A colour missing from the list has no effect.
        Assert.Equal("", MakeModels.GetEffect(New Common.Model, "NoSuchColour"))
    End Sub

    <Fact>
    Public Sub Files_Are_Written_And_Unzipped_Over_Older_Ones()
        RunInProgram(GetType(RulesTests), NameOf(Files_Body))
    End Sub

    Public Shared Sub Files_Body()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "aflt-files-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder & "/in")
        File.WriteAllBytes(sFolder & "/in/a.mdl", New Byte(99) {})
        ' A smaller model saved over a larger file leaves nothing of the old one behind. Paths are
        ' given as the program builds them.
        Dim buffer() As Byte = {Asc("R"), Asc("I"), Asc("F"), Asc("F"), 4, 0, 0, 0, 1, 2, 3, 4}
        Assert.True(Files_Binary.SaveMdlFile(sFolder & "\in\a.mdl", buffer, False))
        Assert.Equal(buffer, File.ReadAllBytes(sFolder & "/in/a.mdl"))
        ' Unzipped twice into the same folder, the second run overwrites the first.
        Assert.True(Files_Zip.ZipFolder(sFolder & "\in", sFolder & "\a.zip", False))
        Assert.Equal(1, Files_Zip.UnzipFile(sFolder & "\a.zip", sFolder & "\out", False))
        Assert.Equal(1, Files_Zip.UnzipFile(sFolder & "\a.zip", sFolder & "\out", False))
        Assert.Empty(Messages)
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub List_Views_Fit_Their_Columns()
        RunInProgram(GetType(RulesTests), NameOf(List_View_Body))
    End Sub

    Public Shared Sub List_View_Body()
        Dim nWidths() As Integer = {}, bNumeric() As Boolean = {}
        ' With no rows a blank one stands in.
        Dim lv As New ListView With {.Width = 300}
        Utilities.LoadListView(lv, {"Light", "Colour"}, New List(Of String), nWidths, bNumeric)
        Assert.Single(lv.Items)
        ' A long entry in a later row is shortened like the first rows.
        Dim listRows As New List(Of String)
        For i As Integer = 0 To 4
            listRows.Add("Light " & i & vbTab & If(i = 4, New String("W"c, 200), "Blue"))
        Next
        Utilities.LoadListView(lv, {"Light", "Colour"}, listRows, nWidths, bNumeric)
        Assert.EndsWith("...", lv.Items(4).SubItems(1).Text)
    End Sub

    <Fact>
    Public Sub Shared_Windows_Open_Once_And_Free_Their_Slots()
        RunInProgram(GetType(RulesTests), NameOf(Windows_Body))
    End Sub

    Public Shared Sub Windows_Body()
        ' A report asked for twice before it shows opens once, with the later text.
        Report.ShowReport("first", "Title", "Report")
        Report.ShowReport("second", "Title", "Report")
        RunUntil(Function() Application.OpenForms.OfType(Of Report).Any)
        Dim tEnd As Date = Now.AddMilliseconds(300)
        RunUntil(Function() Now > tEnd)
        Assert.Equal("second", Application.OpenForms.OfType(Of Report).Single.tbReport.Text)
        ' A progress window the user closes frees its slot.
        Dim pb As New ProgressBar
        pb.NewProgressBar_1(10, "first", "test", ProgressBarStyle.Continuous, False)
        RunUntil(Function() Application.OpenForms.OfType(Of ProgressBar).Any)
        Application.OpenForms.OfType(Of ProgressBar).Single.Close()
        pb.UpdateProgressBar_1(10, 5, "second")
        Assert.False(pb.IsProgressBarOpen_1)
    End Sub

    <Fact>
    Public Sub Printing_Goes_On_To_The_Next_Page()
        RunInProgram(GetType(RulesTests), NameOf(Print_Body))
    End Sub

    ''' <summary>Prints through the dialog to a preview; returns the number of pages.</summary>
    Private Shared Function PrintPages(ByVal Open As Action) As Integer
        Dim nPages As Integer = 0
        WhenShown(Of DumpToFile)(Sub(d)
                                     d.Printer.PrintController = New PreviewPrintController
                                     AddHandler d.Printer.PrintPage, Sub() nPages += 1
                                     d.btnPrint.PerformClick()
                                 End Sub)
        Open()
        RunUntil(Function() nPages > 0 AndAlso Not Application.OpenForms.OfType(Of DumpToFile).Any)
        Return nPages
    End Function

    Public Shared Sub Print_Body()
        ' A list view in two groups, too long for one page.
        Dim lv As New ListView
        lv.Columns.Add("Light") : lv.Columns.Add("Colour")
        lv.Groups.Add("Runway", "Runway") : lv.Groups.Add("Taxiway", "Taxiway")
        For i As Integer = 0 To 149
            lv.Items.Add(New ListViewItem({"Light " & i, "Blue"}, lv.Groups(i \ 75)))
        Next
        Dim nGrouped As Integer = PrintPages(Sub() Call New DumpToFile().Open(lv, "Lights", "Light list", "", False, True))
        Assert.True(nGrouped > 1, nGrouped & " pages")
        ' A text list prints the same pages each time.
        Dim list As New List(Of String)
        For i As Integer = 0 To 149
            list.Add("Line " & i)
        Next
        Dim nText As Integer = PrintPages(Sub() Call New DumpToFile().Open(list, "Lines", "Line list", "", False, True))
        Assert.True(nText > 1, nText & " pages")
        Assert.Equal(nText, PrintPages(Sub() Call New DumpToFile().Open(list, "Lines", "Line list", "", False, True)))
    End Sub

End Class
