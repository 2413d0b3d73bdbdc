Imports System.Windows.Forms

Public Class LibraryTests

    ''' <summary>Makes a new element of the light type through the main window and saves it.</summary>
    Friend Shared Sub MakeElement(ByVal f As MainPanel, ByVal sName As String, ByVal sType As String)
        ' The name is queued first so that it answers the name prompt that New raises.
        Inputs.Enqueue(sName)
        f.btnElement_New.PerformClick()
        f.cbType_Light.SelectedItem = sType
        ' Each field is filled only while it is enabled, since the chosen light type decides which
        ' fields are active. The front colour is set only when none is chosen yet.
        If f.cbColor_Front.Enabled AndAlso f.cbColor_Front.SelectedIndex < 0 Then f.cbColor_Front.SelectedItem = "Green"
        If f.cbColor_Back.Enabled Then f.cbColor_Back.SelectedItem = "Red"
        If f.tbHeading.Enabled Then TypeInto(f.tbHeading, "90")
        ' In a single-line If, both statements after Then run only when cbSequence is enabled.
        If f.cbSequence.Enabled Then f.cbSequence.SelectedIndex = 2 : f.cbSeed_Strobe.SelectedIndex = 0
        If f.cbSeed_Beacon.Enabled Then f.cbSeed_Beacon.SelectedIndex = 0
        f.btnGo.PerformClick()
    End Sub

    <Fact>
    Public Sub Library_Settings_And_Elements_Come_Back()
        RunInProgram(GetType(LibraryTests), NameOf(Library_Body))
    End Sub

    Public Shared Sub Library_Body()
        Dim f As MainPanel = MakeArrayTests.StartWithLibrary()
        ' StartWithLibrary only creates Lib itself, so these subfolders come from the program
        ' opening the library.
        Assert.True(Directory.Exists("Lib/Lights") And Directory.Exists("Lib/INI") And Directory.Exists("Lib/Arrays"))
        ' Typed key by key, in lower case.
        For Each sKey As String In {"k", "s", "e", "a"}
            ' Each key is inserted at the caret, and the box shows it in upper case.
            f.tbSimObjects_ID.SelectedText = sKey
        Next
        Assert.Equal("KSEA", f.tbSimObjects_ID.Text)
        f.cbPCL_Trigger.SelectedItem = "COMM Frequency"
        TypeInto(f.tbPCL_Value, "122.8")
        TypeInto(f.tbPCL_AutoOff, "15")
        f.chkOpHours_24.Checked = False
        TypeInto(f.tbOpHours_From, "0600")
        TypeInto(f.tbOpHours_To, "2200")
        TypeInto(f.tbOpHours_UTCOffset, "-8")
        TypeInto(f.tbYBias_Approach, "25")

        MakeElement(f, "Edge", "Omni")
        ' The LOD values are entered after the element exists, and the second Go saves them into
        ' its INI.
        TypeInto(f.tbLOD_Size_Min, "1") : TypeInto(f.tbLOD_Size_Max, "2") : TypeInto(f.tbLOD_Range, "3")
        f.btnGo.PerformClick()
        MakeElement(f, "Glide", "PAPI-Left")
        Assert.Empty(Messages)
        ' Edge makes an extra Edge_Light model, while Glide makes only its own model and INI.
        For Each sFile As String In {"Lights/Edge.mdl", "Lights/Edge_Light.mdl", "INI/Edge.ini", "Lights/Glide.mdl", "INI/Glide.ini"}
            Assert.True(File.Exists("Lib/" & sFile), sFile)
        Next
        ' The save notice is a non-modal form, so the test polls until it appears.
        RunUntil(Function() Application.OpenForms.OfType(Of MessageBox_NonModal).Any)
        Assert.Equal("Light INI file saved.  ", Application.OpenForms.OfType(Of MessageBox_NonModal).Single.lblMsg.Text)
        Assert.Contains("Type=PAPI-Left", File.ReadAllText("Lib/INI/Glide.ini"))

        ' The new name is queued for the prompt that Edit raises. Renaming moves the INI and the
        ' model and removes Edge.ini.
        Inputs.Enqueue("Taxi Edge")
        f.cbElement.SelectedItem = "Edge"
        f.btnElement_Edit.PerformClick()
        Assert.True(File.Exists("Lib/INI/Taxi Edge.ini") And File.Exists("Lib/Lights/Taxi Edge.mdl"))
        Assert.False(File.Exists("Lib/INI/Edge.ini"))
        ' The renamed element keeps its settings and GUID.
        Assert.Equal("Taxi Edge", f.cbElement.Text)
        Assert.Equal("Green", f.cbColor_Front.Text)
        Assert.Contains("Guid to Call=" & f.tbGuid.Text, File.ReadAllText("Lib/INI/Taxi Edge.ini"))
        f.Close()
        ' On close, AFLT.ini records the library, and Library.ini keeps the PCL trigger.
        Assert.Contains("Lib", File.ReadAllText("AFLT.ini"))
        Assert.Contains("COMM Frequency", File.ReadAllText("Lib/Library.ini"))

        ' Started again, the library, its settings and the elements come back.
        Dim f2 As New MainPanel
        f2.Show()
        ' The new window loads in the background, so the test waits for both elements to be
        ' listed.
        RunUntil(Function() f2.cbElement.Items.Count = 2)
        Assert.Equal(Path.GetFullPath("Lib"), f2.cbPath_Library.Text)
        Assert.Equal("Field", f2.tbPath_SceneryFolder.Text)
        Assert.Equal("KSEA", f2.tbSimObjects_ID.Text)
        Assert.Equal("COMM Frequency", f2.cbPCL_Trigger.Text)
        Assert.Equal("122.8", f2.tbPCL_Value.Text)
        Assert.Equal("15", f2.tbPCL_AutoOff.Text)
        Assert.False(f2.chkOpHours_24.Checked)
        Assert.Equal("25", f2.tbYBias_Approach.Text)
        f2.cbElement.SelectedItem = "Taxi Edge"
        Assert.Equal("Omni", f2.cbType_Light.Text)
        Assert.Equal({"1", "2", "3"}, {f2.tbLOD_Size_Min.Text, f2.tbLOD_Size_Max.Text, f2.tbLOD_Range.Text})
        f2.Close()
    End Sub

    ''' <summary>Answers the next folder or file dialogs with asPicks in turn, cancelling where a
    ''' pick is Nothing.</summary>
    Friend Shared Sub PickFolder(ByVal ParamArray asPicks() As String)
        ' nPick counts the dialogs answered so far and indexes asPicks.
        Dim nPick As Integer = 0
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 ' Tag marks a dialog as already handled, so each poll picks up
                                 ' only a visible dialog that has not yet been answered.
                                 Dim d As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.GetType.Name = "DialogForm" AndAlso x.Visible AndAlso x.Tag Is Nothing)
                                 If d IsNot Nothing Then
                                     d.Tag = nPick
                                     Dim sFolder As String = asPicks(nPick)
                                     nPick += 1
                                     ' The timer stops after the last pick, so dialogs opened
                                     ' later are left to the user.
                                     If nPick = asPicks.Length Then tmr.Stop()
                                     ' The owner field holds the common dialog behind the form,
                                     ' and its type decides how the pick is entered.
                                     Dim owner As Object = d.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(d)
                                     If sFolder IsNot Nothing AndAlso TypeOf owner Is FileDialog Then
                                         ' Typed into the name box, then Open.
                                         CType(GetType(FileDialog).GetField("fileNameComboBox", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(owner), ComboBox).Text = sFolder
                                         ' The file dialog closes itself through its Open button,
                                         ' so the method returns without setting a DialogResult.
                                         GetType(FileDialog).GetMethod("OnClickOpenSaveButton", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(owner, {owner, EventArgs.Empty})
                                         Return
                                     ElseIf sFolder IsNot Nothing Then
                                         GetType(FolderBrowserDialog).GetField("selectedPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(owner, sFolder)
                                     End If
                                     ' A folder pick closes with OK, and a Nothing pick closes
                                     ' with Cancel.
                                     d.DialogResult = If(sFolder Is Nothing, DialogResult.Cancel, DialogResult.OK)
                                 End If
                             End Sub
        tmr.Start()
    End Sub

    <Fact>
    Public Sub Switching_Libraries_Saves_The_One_Left_And_Loads_The_One_Picked()
        RunInProgram(GetType(LibraryTests), NameOf(Switch_Body))
    End Sub

    Public Shared Sub Switch_Body()
        Dim f As MainPanel = MakeArrayTests.StartWithLibrary()
        Dim sA As String = Path.GetFullPath("Lib"), sB As String = Path.GetFullPath("LibB")
        Directory.CreateDirectory(sB)
        f.tbSimObjects_ID.Text = "KA"
        TypeInto(f.tbYBias_Wigwag, "26")
        ' The pick is queued before Select is clicked, because the dialog opens inside the click.
        PickFolder(sB)
        f.btnSelect_Library.PerformClick()
        Assert.Equal(sB, f.cbPath_Library.Text)
        ' Leaving library A saves what was typed into its Library.ini.
        Assert.Contains("yBias_Wigwag=26", File.ReadAllLines("Lib/Library.ini"))
        ' Select, then Cancel, keeps what was typed.
        f.tbSimObjects_ID.Text = "KB"
        ' The explicit array is needed because a bare Nothing would bind to the ParamArray itself
        ' rather than to a single pick.
        PickFolder(New String() {Nothing})
        f.btnSelect_Library.PerformClick()
        Assert.Equal("KB", f.tbSimObjects_ID.Text)
        ' Each library picked from the list loads.
        For Each sLib As String In {sA, sB, sA, sB}
            f.cbPath_Library.SelectedIndex = f.cbPath_Library.Items.IndexOf(sLib)
            Assert.Equal(If(sLib = sA, "KA", "KB"), f.tbSimObjects_ID.Text)
        Next
        Assert.Empty(Messages)
        ' After a folder that does not exist, the library loaded before loads again, pasted or picked.
        For Each bPick As Boolean In {False, True}
            f.cbPath_Library.Text = Path.GetFullPath("NoSuchLib")
            ' A path that does not exist disables Make Library until a real library is loaded.
            Assert.False(f.btnMakeLibrary.Enabled)
            If bPick Then f.cbPath_Library.SelectedIndex = f.cbPath_Library.Items.IndexOf(sB) Else f.cbPath_Library.Text = sB
            Assert.True(f.btnMakeLibrary.Enabled)
            Assert.Equal("KB", f.tbSimObjects_ID.Text)
        Next
        ' Each of the two missing-folder attempts adds exactly one message.
        Assert.Equal(2, Messages.Count)
        ' A path typed key by key is taken when the box is left.
        For Each sSub As String In {"Lights", "INI", "Arrays"}
            Directory.CreateDirectory("OtherLib/" & sSub)
        Next
        ' OtherLib gets the three subfolders and a Library.ini whose "P3D ID" entry fills the
        ' SimObjects ID.
        File.WriteAllText("OtherLib/Library.ini", "P3D ID=KC")
        f.Activate() : f.cbPath_Library.Focus()
        f.cbPath_Library.Text = ""
        For Each c As Char In Path.GetFullPath("OtherLib")
            f.cbPath_Library.Text &= c
        Next
        ' The partial paths typed key by key load nothing while the box keeps focus.
        Assert.Equal("KB", f.tbSimObjects_ID.Text)
        f.tbSimObjects_ID.Focus()
        Assert.Equal("KC", f.tbSimObjects_ID.Text)
        ' The unfinished paths typed along the way add no messages.
        Assert.Equal(2, Messages.Count)
    End Sub

    <Fact>
    Public Sub Element_Values_Come_Back_When_Selected()
        RunInProgram(GetType(LibraryTests), NameOf(Element_Body))
    End Sub

    Public Shared Sub Element_Body()
        Dim f As MainPanel = MakeArrayTests.StartWithLibrary()
        MakeElement(f, "Rotating", "Beacon")
        f.chkAttToScenery.Checked = True
        f.chkLightOnly.Checked = True
        f.tbBeacon_On_Sec.Text = "1.5"
        TypeInto(f.tbLOD_Range, "3")
        f.btnGo.PerformClick()
        MakeElement(f, "Edge", "Omni")
        f.chkLightOnly.Checked = False
        ' Messages are cleared so that the check after selecting shows that loading Rotating
        ' raises none.
        Messages.Clear()
        f.cbElement.SelectedItem = "Rotating"
        Assert.Empty(Messages)
        Assert.True(f.chkAttToScenery.Checked And f.chkLightOnly.Checked)
        Assert.Equal({"1.5", "3"}, {f.tbBeacon_On_Sec.Text, f.tbLOD_Range.Text})
        Assert.True(f.btnGo.Enabled)
        ' After the LOD check's message the row can be corrected and saved.
        f.Activate() : f.tbLOD_Size_Min.Focus()
        ' An invalid size is checked when focus leaves the box, and the box stays enabled for a
        ' correction.
        f.tbLOD_Size_Min.Text = "abc"
        f.tbLOD_Size_Max.Focus()
        Assert.Equal("Must be 0 or a valid positive number..", Messages.Single)
        Assert.True(f.tbLOD_Size_Min.Enabled)
        TypeInto(f.tbLOD_Size_Min, "4")
        f.btnGo.PerformClick()
        Assert.Contains("LOD-Variable Size - Min (m.)=4", File.ReadAllLines("Lib/INI/Rotating.ini"))
        ' A range saved in the old unit (above 100) is converted, saved after the size as the
        ' writer orders them.
        File.WriteAllLines("Lib/INI/Old.ini", {"Type=Omni", "LOD-Variable Size - Max (m.)=2", "LOD-Variable Range (nm.)=3340"})
        ' The test expects the range 3340 to be read back as 2.0.
        Assert.Equal(2.0F, Common.INI2Model("Old", FSVersion.FSVER_FSX).Range_NM)
        ' An element attached to scenery is left out of the FSX list.
        f.btnMakeLibrary.PerformClick()
        Dim ml As MakeLibrary = Application.OpenForms.OfType(Of MakeLibrary).Single
        ml.gbSave.Controls.OfType(Of RadioButton).First(Function(rb) rb.Text = "FSX").Checked = True
        ' The empty entries in the list are filtered out before comparing. Rotating is attached to
        ' scenery, so only Edge remains for FSX, while FS9 still lists it.
        Assert.Equal({"Edge"}, ml.lbModels_FSX.Items.Cast(Of String).Where(Function(s) s <> ""))
        Assert.Contains("Rotating", ml.lbModels_FS9.Items.Cast(Of String))
    End Sub

End Class
