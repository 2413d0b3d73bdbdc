Imports System.Windows.Forms

Public Class DumpTests

    <Fact>
    Public Sub List_Is_Saved_In_Each_Separator_Style()
        RunInProgram(GetType(DumpTests), NameOf(Save_Body))
    End Sub

    Public Shared Sub Save_Body()
        Dim lv As New ListView
        lv.Columns.Add("Light") : lv.Columns.Add("Colour")
        lv.Items.Add(New ListViewItem({"Edge", "Blue"}))
        lv.Items.Add(New ListViewItem({"Threshold", "Green"}))
        For Each sStyle As String In {"Comma", "Tab", "Padded"}
            WhenShown(Of DumpToFile)(Sub(d)
                                         ' The separator radio button is found by its name,
                                         ' "rbSep_" followed by the style.
                                         d.Controls.Find("rbSep_" & sStyle, True).OfType(Of RadioButton).Single.Checked = True
                                         ' Notepad is switched off so that saving does not open
                                         ' the file.
                                         d.chkNotepad.Checked = False
                                         d.btnSave.PerformClick()
                                     End Sub)
            ' The dialog actions are set up before this call because Open returns only after the
            ' dialog has been answered, and it reports True for a save.
            Assert.True(New DumpToFile().Open(lv, "Lights_" & sStyle, "Light list", "", False, True))
        Next
        Dim sWork As String = Application.StartupPath & "/Work/"
        ' The expected file is the title, a blank line, the path line, the header, a blank line
        ' and the rows, and each field is followed by its separator. SelectMany splits the entries
        ' that contain CRLF into single lines.
        Assert.Equal({"Light list", vbCrLf & "File: AIFP\Work\Lights_Comma" & vbCrLf, "Light,Colour,", "", "Edge,Blue,", "Threshold,Green,"}.SelectMany(Function(s) s.Split({vbCrLf}, StringSplitOptions.None)),
                     File.ReadAllLines(sWork & "Lights_Comma.txt"))
        ' In the Tab style, each field is also followed by its separator, including the last one.
        Assert.Equal("Threshold" & vbTab & "Green" & vbTab, File.ReadAllLines(sWork & "Lights_Tab.txt").Last)
        Dim asPadded() As String = File.ReadAllLines(sWork & "Lights_Padded.txt")
        ' Padded with spaces to the widest entry of the first column (as wide as the font measures).
        Assert.True(asPadded(asPadded.Length - 2).IndexOf("Blue") > "Threshold".Length And asPadded.Last.IndexOf("Green") > "Threshold".Length)
        Assert.DoesNotContain(",", asPadded.Last)
    End Sub

    <Fact>
    Public Sub Message_List_Keeps_Its_Size_And_Hands_Back_The_Selection()
        RunInProgram(GetType(DumpTests), NameOf(Message_List_Body))
    End Sub

    Public Shared Sub Message_List_Body()
        Dim listSelected As New List(Of Integer)
        WhenShown(Of MsgBox_List)(Sub(l)
                                      ' The list window is resized before the choice is made, so
                                      ' the size kept afterwards can be told apart from the
                                      ' default size.
                                      l.Size = New Drawing.Size(l.Width + 100, l.Height + 50)
                                      l.lbList.SelectedIndex = 1
                                      l.btn1.PerformClick()
                                  End Sub)
        ' The index selected in the list comes back through listSelected once btn1 is clicked.
        Call New MsgBox_List().Open(New List(Of String) From {"temp.asm(3) : error : undefined symbol x", "second line"}, "", "Errors/Compiler Output", listSelected, False)
        Assert.Equal({1}, listSelected)
        ' rectForm is shared across instances, so it holds the size the list window was closed at.
        Dim szKept As Drawing.Size = MsgBox_List.rectForm.Size
        Call New MsgBox_List().MultiLineMsg("a" & vbCrLf & "b", "", "again")
        ' MultiLineMsg leaves its window open, so the test waits for the form to show before
        ' reading its size.
        RunUntil(Function() Application.OpenForms.OfType(Of MsgBox_List).Any)
        Dim szShown As Drawing.Size = Application.OpenForms.OfType(Of MsgBox_List).Single.Size
        Assert.Equal(szKept, szShown)
        ' A message shown after a list leaves that list alone.
        Application.OpenForms.OfType(Of MsgBox_List).Single.Close()
        Dim listShown As New List(Of String) From {"one", "two"}
        WhenShown(Of MsgBox_List)(Sub(l) l.btn1.PerformClick())
        ' Open is called here with listShown and no selection list, and its entries are checked
        ' below after another message.
        Call New MsgBox_List().Open(listShown, "shown", "shown")
        Call New MsgBox_List().MultiLineMsg("c", "", "next")
        Assert.Equal({"one", "two"}, listShown)
    End Sub

    <Fact>
    Public Sub Abort_Stops_Make_Library_With_The_Models_Made_So_Far()
        RunInProgram(GetType(DumpTests), NameOf(Abort_Body))
    End Sub

    Public Shared Sub Abort_Body()
        ' A Make Library window is opened for FSX with these five elements.
        Dim ml As MakeLibrary = MakeLibraryTests.OpenMakeLibrary("FSX", "Approach", "VASI", "Beacon", "Split")
        ' Abort as soon as the first model is in Lights (emptied of the elements' own models first).
        For Each sFile As String In Directory.GetFiles("Lib/Lights")
            File.Delete(sFile)
        Next
        ' The bases BGL is deleted first, so its absence afterwards shows that the aborted run
        ' compiled nothing.
        File.Delete(SimRoot & "/FSX/Addon Scenery/Field/scenery/AFLT_Lib_FSX_Bases.bgl")
        ' The first visible Abort button is clicked only once the second function holds, that is,
        ' once at least one .mdl exists in Lib/Lights.
        WhenShown(Of ProgressBar)(Sub(pb) pb.Controls.Find("btnAbort", True).OfType(Of Button).First(Function(b) b.Visible).PerformClick(),
                                   Function(pb) Directory.GetFiles("Lib/Lights", "*.mdl").Length > 0)
        ml.btnGo.PerformClick()
        Dim nMade As Integer = Directory.GetFiles("Lib/Lights", "*.mdl").Length
        ' Some models were made, but fewer than 14, so the run stopped part of the way through.
        Assert.True(nMade > 0 And nMade < 14, nMade & " models")
        ' After an abort, neither the library XML nor the bases BGL is written.
        Assert.False(File.Exists("Lib/AFLT_Lib_FSX_Bases.xml"))
        Assert.False(File.Exists(SimRoot & "/FSX/Addon Scenery/Field/scenery/AFLT_Lib_FSX_Bases.bgl"))
    End Sub

End Class
