Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Each test runs its body in a separate program process; the body builds a P3Dv4 light library
''' from a scratch library and then reads the add-on folder and the AFLT XML file written into it.
''' </summary>
Public Class MakeLibraryP3DTests

    ''' <summary>
    ''' The nine light types are made into elements "E0" to "E8" in this order, so E1 is Split, E3
    ''' is PAPI-Left, E7 is Beacon and E8 is Beacon_S; the checks below rely on these indexes.
    ''' </summary>
    Private Shared ReadOnly aTypes() As String = {"Omni", "Split", "Approach", "PAPI-Left", "VASI", "Wigwag", "Strobe", "Beacon", "Beacon_S"}

    ''' <summary>A library "KTST" with an element of each light type, an airport XML placing each
    ''' one (with the Airport element when bAirport), and Make Library for P3Dv4 run on it, with
    ''' LOD-Variable Size when bLOD.</summary>
    Private Shared Function Make_P3D_Library(ByVal bAirport As Boolean, Optional ByVal WriteArray As Action(Of String) = Nothing, Optional ByVal bLOD As Boolean = False) As String
        Dim f As MainPanel = MakeArrayTests.StartWithLibrary()
        f.tbSimObjects_ID.Text = "KTST"
        Dim sXml As String = "<?xml version=""1.0""?>" & vbCrLf & "<FSData version=""9.0"">" & vbCrLf
        If bAirport Then sXml &= "<Airport ident=""KTST"" lat=""47.5"" lon=""-122.3"" alt=""100M""/>" & vbCrLf
        For i As Integer = 0 To aTypes.Length - 1
            LibraryTests.MakeElement(f, "E" & i, aTypes(i))
            ' Substring(13) drops the 13 characters of "Guid to Call=", which leaves the GUID that
            ' the scenery XML uses to call the element.
            Dim sGuid As String = File.ReadAllLines("Lib/INI/E" & i & ".ini").First(Function(s) s.StartsWith("Guid to Call=")).Substring(13)
            ' The callback only gets the first element's GUID, so a test can write an array file
            ' that uses it before the library is made.
            If i = 0 AndAlso WriteArray IsNot Nothing Then WriteArray(sGuid)
            ' Each light sits 0.0001° further north, so E3 lands at 47.5003. The invariant culture
            ' keeps the decimal point whatever the machine's locale.
            sXml &= "<SceneryObject lat=""" & (47.5 + i / 10000).ToString(Globalization.CultureInfo.InvariantCulture) & """ lon=""-122.3"" alt=""100M"" altitudeIsAgl=""FALSE"" pitch=""0"" bank=""0"" heading=""90"" imageComplexity=""NORMAL"">" &
                    "<LibraryObject name=""" & sGuid & """ scale=""1.0""/></SceneryObject>" & vbCrLf
        Next
        File.WriteAllText("KTST.xml", sXml & "</FSData>")
        f.btnMakeLibrary.PerformClick()
        Dim ml As MakeLibrary = Application.OpenForms.OfType(Of MakeLibrary).Single
        ml.gbSave.Controls.OfType(Of RadioButton).First(Function(rb) rb.Text = "P3Dv4").Checked = True
        ml.tbBaseFileName.Text = "AFLT_Lib"
        ml.tbPath_XML.Text = Path.GetFullPath("KTST.xml")
        ' All nine models should already be checked before anything is changed in the dialog.
        Assert.Equal(aTypes.Length, ml.lbModels_FSX.CheckedItems.Count)
        ' rbSource_Alt is the LOD-Variable Size option.
        If bLOD Then ml.rbSource_Alt.PerformClick()
        ' Message boxes stay open for 400 ms before they are answered, which gives the dialog's
        ' own timer time to run during the build.
        AnswerDelay = 400
        ml.btnGo.PerformClick()
        ' The build finishes asynchronously, so the test waits for the non-modal result box before
        ' it reads that box's text.
        RunUntil(Function() Application.OpenForms.OfType(Of MessageBox_NonModal).Any)
        Assert.Equal("P3Dv4 light libraries created.", Application.OpenForms.OfType(Of MessageBox_NonModal).Single.lblMsg.Text)
        ' The add-on is written under the user's Personal folder, not under SimRoot.
        Return Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "/Prepar3d v4 Add-ons/AFLT for P3D"
    End Function

    <Fact>
    Public Sub Library_For_P3D_Makes_SimObjects_And_The_Add_On()
        RunInProgram(GetType(MakeLibraryP3DTests), NameOf(P3D_Body))
    End Sub

    Public Shared Sub P3D_Body()
        ' A library made for P3D before has its effects forced; every light type still saves.
        Directory.CreateDirectory("Lib")
        ' The library is marked as having its effects overridden before it is made.
        File.WriteAllText("Lib/Library.ini", "Override - Effects=True")
        Dim sAddOn As String = Make_P3D_Library(True)
        ' E1 (Split) and E7 (Beacon) should each get an INI and a light model.
        For Each sFile As String In {"INI/E1.ini", "Lights/E1_Light.mdl", "INI/E7.ini", "Lights/E7_Light.mdl"}
            Assert.True(File.Exists("Lib/" & sFile), sFile)
        Next
        ' E3 is the PAPI-Left, so its model folder and model.cfg must exist in the SimObjects
        ' tree.
        For Each sFile As String In {"AFLT (SimObjects).exe", "LockheedMartin.Prepar3D.SimConnect.dll", "add-on.xml", "Effects/fx_AFLT_White.fx",
                                     "SimObjects/KTST/Texture/Lights_Calnonex.dds", "SimObjects/KTST/Model.E3_Light/model.cfg", "SimObjects/KTST/Model.E3_Light/E3_Light.mdl"}
            Assert.True(File.Exists(sAddOn & "/" & sFile), sFile)
        Next
        ' E8 (Beacon_S) gets its own Sim.cfg entry, titled from the airport ID and the element
        ' name.
        Assert.Contains("title=KTST_E8_Light", File.ReadAllText(sAddOn & "/SimObjects/KTST/Sim.cfg"))
        Assert.True(File.Exists(SimRoot & "/P3Dv4/Addon Scenery/Field/scenery/AFLT_Lib_FSX_Bases.bgl"))
        ' One SimObject per light, each with its type, place and visibility.
        Dim doc As New XmlDocument
        ' Exactly one file must match the XML name pattern.
        doc.Load(Directory.GetFiles(sAddOn & "/XML", "KTST (KTST (*)).xml").Single)
        Assert.Equal("47.5", doc.SelectSingleNode("/AFLT/Airport/@lat").Value)
        ' Sorting both lists makes the comparison independent of the order of the SimObjects, and
        ' PAPI-Left is written with the PAPI type.
        Assert.Equal({"APPROACH", "BEACON", "BEACON_S", "OMNI", "PAPI", "SPLIT", "STROBE", "VASI", "WIGWAG"},
                     doc.SelectNodes("/AFLT/SimObject/Model/@Type").Cast(Of XmlNode).Select(Function(n) n.Value).OrderBy(Function(v) v))
        Dim papi As XmlNode = doc.SelectSingleNode("/AFLT/SimObject[Model/@SimTitle='KTST_E3_Light']")
        ' 47.5 + 3/10000 gives 47.5003.
        Assert.Equal("47.5003", papi.SelectSingleNode("Placement/@Lat").Value)
        Assert.Equal("PAPI-Left", papi.SelectSingleNode("Model/PAPI_VASI/@Type").Value)
        Assert.Equal("30", papi.SelectSingleNode("Model/ConditionalVisibility/@Spread_H").Value)
        ' Beacons with strobes flash as beacons do.
        Assert.Equal("2", doc.SelectSingleNode("/AFLT/SimObject/Model[@Type='BEACON_S']/Flash/@Duration_Seq").Value)
    End Sub

    <Fact>
    Public Sub Airport_XML_Without_An_Airport_Centres_It_On_The_Arrays()
        RunInProgram(GetType(MakeLibraryP3DTests), NameOf(No_Airport_Body))
    End Sub

    Public Shared Sub No_Airport_Body()
        ' An array placing the first element twice, as Make Array writes it.
        Directory.CreateDirectory("Lib/Arrays")
        Dim sPlace As String = "<SceneryObject lat=""{0}"" lon=""-122.3"" alt=""100M"" altitudeIsAgl=""FALSE"" heading=""0"" imageComplexity=""NORMAL""><LibraryObject name=""{1}"" scale=""1.0""/></SceneryObject>"
        ' No Airport element is written here, and the array places E0 twice, at 47.6 and at 47.8.
        Dim sAddOn As String = Make_P3D_Library(False, Sub(sGuid) File.WriteAllText("Lib/Arrays/Field_SO.xml", "<FSData>" & String.Format(sPlace, "47.6", sGuid) & String.Format(sPlace, "47.8", sGuid) & "</FSData>"))
        Dim doc As New XmlDocument
        doc.Load(Directory.GetFiles(sAddOn & "/XML", "KTST (KTST (*)).xml").Single)
        ' The midpoint of the two array places, (47.6 + 47.8) / 2 = 47.7, becomes the airport
        ' latitude; it is compared to 6 digits.
        Assert.Equal(47.7, Double.Parse(doc.SelectSingleNode("/AFLT/Airport/@lat").Value), 6)
        ' The nine placed lights plus the two array places make 11 SimObjects.
        Assert.Equal(aTypes.Length + 2, doc.SelectNodes("/AFLT/SimObject").Count)
    End Sub

    <Fact>
    Public Sub LOD_Variable_Size_Leaves_Plain_Lights_To_The_Scenery()
        RunInProgram(GetType(MakeLibraryP3DTests), NameOf(LOD_Body))
    End Sub

    Public Shared Sub LOD_Body()
        ' Sizes vary from a minimum size of 0; the Omni, always on, is no SimObject.
        Dim sAddOn As String = Make_P3D_Library(True, Nothing, True)
        Dim doc As New XmlDocument
        doc.Load(Directory.GetFiles(sAddOn & "/XML", "KTST (KTST (*)).xml").Single)
        ' Eight SimObjects remain, because the Omni is left out.
        Assert.Equal(aTypes.Length - 1, doc.SelectNodes("/AFLT/SimObject").Count)
    End Sub

End Class
