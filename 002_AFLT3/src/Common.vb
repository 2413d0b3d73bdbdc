''' <summary>
''' Declares the application's shared state: .ini and settings key strings, light type names with
''' their numeric flags, PCL trigger names, defaults, file names, and the module-wide paths and
''' settings read by the helper functions. It also defines the records those helpers pass around:
''' Color parsed from a pipe-separated line, Light for a light type, Model for one light model,
''' ArrayDef, and LightData. Comparers for sorting and binary-searching lists of these records are
''' included. listLights links the records to each other, because Model.LightTypeIndex is a position
''' in that list.
''' </summary>
Module Common

    Friend Const APP_VERSION As String = "3.1.02(f)"
    Friend Const APP_NAME As String = "Airfield Lights Toolkit"
    Friend Const APP_ABRV As String = "AFLT"
    Friend bAbort As Boolean = False

    Friend Const AFLTforP3D As String = "AFLT for P3D"

    Friend Const INI_LIBRARIES As String = "Previously Selected Libraries"
    Friend Const INI_WIDTH As String = "Dialog Width"
    Friend Const INI_NO_CHECK_FOR_UPDATE As String = "No Check For Update"

    Friend Const INI_SCENERY_FOLDER_PATH As String = "Scenery Folder Path"
    Friend Const INI_SIMOBJECTS_ID As String = "P3D ID"
    Friend Const INI_PATH_ELEMENT As String = "Light Model"
    Friend Const INI_PCL_TRIGGER As String = "PCL Control"
    Friend Const INI_PCL_VALUE As String = "PCL Control Value"
    Friend Const INI_PCL_AUTO_OFF As String = "PCL Auto-Off"
    Friend Const INI_AIRPORT_24HR As String = "Airport Operates 24hr."
    Friend Const INI_AIRPORT_OPENS As String = "Airport Opens"
    Friend Const INI_AIRPORT_CLOSES As String = "Airport Closes"
    Friend Const INI_AIRPORT_UTC_OFFSET As String = "Airport UTC Offset"

    Friend Const INI_YBIAS_APPROACH As String = "yBias_Approach"
    Friend Const INI_YBIAS_PAPI_VASI As String = "yBias_PAPI/VASI"
    Friend Const INI_YBIAS_WIGWAG As String = "yBias_Wigwag"

    Friend Const INI_PATH_ARRAY_LAST As String = "Last Array Accessed"
    Friend Const INI_ARRAY_COMPLEXITY As String = "Array Display Complexity"
    Friend Const INI_LIBRARY_MAKE_FOR As String = "Make Library For"

    Friend Const INI_PATH_AP_XML As String = "Path to Airport .bgl"

    Friend Const INI_SELECT_MODEL_LIST As String = "Select Model List"

    Friend Const INI_BASEFILENAME_LIBRARIES As String = "Base FileName for Libraries"

    Friend Const INI_OVERRIDE_EFFECTS As String = "Override - Effects"
    Friend Const INI_OVERRIDE_ALL_IN_ONE As String = "Override - All In One"

    Friend Const INI_PCL_ADDRESS As String = "PCL Control Variable Address"
    Friend Const INI_PCL_LIMIT_LOWER As String = "PCL Variable Lower Limit"

    Friend Const INI_SAVE_ARRAY As String = "Save Array to "

    ''' <summary>
    ''' These are the model .ini keys that INI2Model matches ignoring case. MakeModelIni writes the
    ''' same text as literals, so renaming a constant here would stop it matching files that
    ''' MakeModelIni writes.
    ''' </summary>
    Friend Const INI_USE_EFFECT As String = "Use Effect"
    Friend Const INI_QTY_BULBS As String = "No. Bulbs"
    Friend Const INI_KILL_SHADOW As String = "Kill Shadow"
    Friend Const INI_LIGHT_ONLY As String = "Light Only"
    Friend Const INI_ATT_TO_SCENERY As String = "Attach to Scenery"
    Friend Const INI_ALL_IN_ONE As String = "All in One"
    Friend Const INI_GUID_CALL As String = "Guid to Call"
    Friend Const INI_GUID_ATTACH As String = "Guid to Attach"
    Friend Const INI_COLOR_FRONT As String = "Color_Front"
    Friend Const INI_COLOR_BACK As String = "Color_Back"
    Friend Const INI_STROBE_SEQUENCE As String = "Strobe Firing Sequence"
    Friend Const INI_STROBE_FLASHES As String = "Total Strobe Flashes"
    Friend Const INI_STROBE_SEED As String = "Strobe Seed"
    Friend Const INI_START_SEED As String = "Start Seed"
    Friend Const INI_BEACON_PERIOD As String = "Beacon Period (sec.)"
    Friend Const INI_BEACON_ON_SEC As String = "Beacon On (sec.)"
    Friend Const INI_BEACON_STROBES As String = "Beacon Strobes/min."
    Friend Const INI_BASEMODEL As String = "Base Model Name"
    Friend Const INI_HEADING As String = "Heading (deg.)"
    ''' <summary>
    ''' The value read under this key is stored in Model.Slope.
    ''' </summary>
    Friend Const INI_TILT As String = "Slope (deg.)"
    Friend Const INI_SPREAD_H As String = "Horizontal Spread (deg.)"
    Friend Const INI_SPREAD_V As String = "Vertical Spread (deg.)"
    Friend Const INI_TYPE As String = "Type"
    Friend Const INI_LOD_SIZE_MIN As String = "LOD-Variable Size - Min (m.)"
    Friend Const INI_LOD_SIZE_MAX As String = "LOD-Variable Size - Max (m.)"
    ''' <summary>
    ''' INI2Model rescales any value above 100 read under this key.
    ''' </summary>
    Friend Const INI_LOD_RANGE As String = "LOD-Variable Range (nm.)"

    Friend Const BEACON_PERIOD_MIN As Integer = 4

    Friend Const LIGHT_ON As String = "3f80h"

    Friend Const SCEN_ATTPT As Integer = 2
    Friend Const TRAN_ATTPT As Integer = 2

    ''' <summary>
    ''' INI2Model compares these names with Light.Style, ignoring case, when setting Model.Type.
    ''' </summary>
    Friend Const TYPE_STRING_OMNI As String = "OMNI"
    Friend Const TYPE_STRING_SPLIT As String = "SPLIT"
    Friend Const TYPE_STRING_APPROACH As String = "APPROACH"
    Friend Const TYPE_STRING_PAPI As String = "PAPI"
    Friend Const TYPE_STRING_VASI As String = "VASI"
    Friend Const TYPE_STRING_STROBE As String = "STROBE"
    Friend Const TYPE_STRING_STROBE_UNI As String = "STROBE_UNI"
    Friend Const TYPE_STRING_WIGWAG As String = "WIGWAG"
    Friend Const TYPE_STRING_BEACON As String = "BEACON"
    Friend Const TYPE_STRING_BEACON_S As String = "BEACON_S"

    ''' <summary>
    ''' Index 0 is "NONE", and indices 1 to 10 follow the TYPE_FLAG values below, so
    ''' A_TYPE_STRING(TYPE_FLAG_PAPI) = A_TYPE_STRING(4) = "PAPI". TYPE_FLAG_NONE is -1, not 0.
    ''' </summary>
    Friend A_TYPE_STRING() As String = {"NONE", TYPE_STRING_OMNI, TYPE_STRING_SPLIT, TYPE_STRING_APPROACH, TYPE_STRING_PAPI, TYPE_STRING_VASI, TYPE_STRING_STROBE, TYPE_STRING_STROBE_UNI, TYPE_STRING_WIGWAG, TYPE_STRING_BEACON, TYPE_STRING_BEACON_S}

    ''' <summary>
    ''' These values are stored in Model.Type. -1 equals the Model default for a type not yet set.
    ''' </summary>
    Friend Const TYPE_FLAG_NONE As Integer = -1
    Friend Const TYPE_FLAG_OMNI As Integer = 1
    Friend Const TYPE_FLAG_SPLIT As Integer = 2
    Friend Const TYPE_FLAG_APPROACH As Integer = 3
    Friend Const TYPE_FLAG_PAPI As Integer = 4
    Friend Const TYPE_FLAG_VASI As Integer = 5
    Friend Const TYPE_FLAG_STROBE As Integer = 6
    Friend Const TYPE_FLAG_STROBE_UNI As Integer = 7
    Friend Const TYPE_FLAG_WIGWAG As Integer = 8
    Friend Const TYPE_FLAG_BEACON As Integer = 9
    Friend Const TYPE_FLAG_BEACON_S As Integer = 10

    ''' <summary>
    ''' GetPCL_P3D accepts only these exact strings as a P3D trigger.
    ''' </summary>
    Friend Const PCL_TRIGGER_ADF As String = "ADF Frequency"
    Friend Const PCL_TRIGGER_COMM As String = "COMM Frequency"
    Friend Const PCL_TRIGGER_NAV1 As String = "NAV1 Frequency"
    Friend Const PCL_TRIGGER_NAV2 As String = "NAV2 Frequency"
    Friend Const PCL_TRIGGER_TRANSPONDER As String = "Transponder Code"

    Friend Const DEFAULT_SPREAD_H As Integer = 180
    Friend Const DEFAULT_SPREAD_V As Integer = 90
    Friend Const DEFAULT_TILT As Single = 3.0F
    Friend Const DEFAULT_BEACON_PERIOD As Integer = 2
    Friend Const DEFAULT_BEACON_ON As Integer = 1

    ''' <summary>
    ''' Holds nine names in a different order from A_TYPE_STRING and without STROBE_UNI, so its
    ''' positions do not match the TYPE_FLAG values.
    ''' </summary>
    Friend aType() As String = {TYPE_STRING_OMNI, TYPE_STRING_SPLIT, TYPE_STRING_APPROACH, TYPE_STRING_PAPI,
                                TYPE_STRING_VASI, TYPE_STRING_WIGWAG, TYPE_STRING_STROBE, TYPE_STRING_BEACON, TYPE_STRING_BEACON_S}

    Friend Const sFilename_Lights_XML As String = "lib_Lights.xml"

    Friend Const sFilename_Bases_XML_FS9 As String = "lib_Bases_FS9.xml"
    Friend Const sFilename_Bases_XML_FSX As String = "lib_Bases_FSX.xml"
    Friend Const sFilename_Bases_XML_PV2 As String = "lib_Bases_P3Dv2.xml"

    Friend sPath_Airport_XML As String = ""
    ''' <summary>
    ''' Both arrays have 12 elements, indices 0 to 11.
    ''' </summary>
    Friend sPath_Scenery_Save(11) As String
    Friend bSaveArray(11) As Boolean
    Friend bSaveArray_SimObjects As Boolean
    Friend sPath_LibraryFolder As String = ""

    Friend sFolder_Airport_XML As String = ""
    Friend sPath_BaseModels As String = ""
    Friend sPath_BaseModels_FS9 As String = ""
    Friend sPath_BaseModels_FSX As String = ""
    Friend sPath_BaseModels_P3D As String = ""
    Friend sPath_BaseModels_Textures As String = ""

    ''' <summary>
    ''' The folder holding one .ini per light model, named after the element, which INI2Model reads.
    ''' </summary>
    Friend sPath_Lights_INI As String = ""
    Friend sPath_Lights As String = ""

    Friend sPath_Bases_FS9 As String = ""
    Friend sPath_Bases_FSX As String = ""

    Friend bPCL_AutoOff As Boolean = False
    ''' <summary>
    ''' These times are written into the P3D OperatingHours element only when bAirport_24Hr is
    ''' False.
    ''' </summary>
    Friend nAirport_Opens As Integer = 0
    Friend nAirport_Closes As Integer = 0
    Friend nAirport_OffsetUTC As Integer = 0
    Friend bAirport_24Hr As Boolean = True

    ''' <summary>
    ''' GetPCL_P3D builds the P3D PCL element from these fields and strips a trailing 'h' from
    ''' sPCL_Value in place.
    ''' </summary>
    Friend nPCL_Clicks As Integer = 0
    Friend nPCL_AutoOff As Integer = 0
    Friend sPCL_Trigger As String = ""
    Friend sPCL_Value As String = ""

    Friend nYBias_Approach As Integer = 0
    Friend nYBias_PAPI_VASI As Integer = 0
    Friend nYBias_Wigwag As Integer = 0

    Friend listColor As New List(Of Common.Color)
    ''' <summary>
    ''' Must stay sorted with Compare_Light for INI2Model's BinarySearch. Model.LightTypeIndex is a
    ''' position in this list, so reordering it after models are loaded changes which light type
    ''' each model points to.
    ''' </summary>
    Friend listLights As New List(Of Common.Light)
    Friend listZipsChecked As New List(Of String)
    Friend listEffects_Used As New List(Of String)

    Friend sPath_Arrays As String = ""
    Friend sPath_Array_Last As String = ""
    Friend sArrayComplexity As String = ""

    Friend bNoCheckForUpdate As Boolean = False

    Friend sBaseFileName_Libraries As String = ""
    Friend bPCL_ErrorMsg_Issued As Boolean = False

    Friend bOverride_AllInOne As Boolean = False

    ''' <summary>
    ''' Substituted for '.' before decimal .ini values are parsed. With the default ".", the
    ''' replacement changes nothing.
    ''' </summary>
    Friend sDecSep As String = "."

    ''' <summary>
    ''' MakeModelIni writes this as the Use Effect line of every model .ini.
    ''' </summary>
    Friend sUseEffect As String = ""
    Friend sSimObjects_ID As String = ""

    Friend sPath_AP As String

    Friend bKillLights_Apron As Boolean
    Friend bKillLights_Approach As Boolean
    Friend bKillLights_VASI_PAPI As Boolean
    Friend bKillLights_Other As Boolean

    Friend sPath_SceneryFolder As String = ""

    Friend fFSVer_LastInstall As Integer = -1

    Friend listAttachpt_Colors As New List(Of String)
    Friend nAttachPt_X As Single
    Friend nAttachPt_Y As Single
    Friend nAttachPt_Z As Single

    Friend bOverride_Effects As Boolean = False
    Friend bOverride_LOD As Boolean = False

    <Serializable()> Friend Class Color
        Friend Name As String
        Friend RGB As String
        Friend Umin As Single
        Friend Umax As Single
        Friend Vmin As Single
        Friend Vmax As Single
        Friend Effect As String

        ''' <summary>
        ''' Parses "Name|RGB|Umin|Umax|Vmin|Vmax|Effect". With exactly 7 fields all of them are set.
        ''' With any other count only Name is set, and the rest stay Nothing or 0. Numbers that fail
        ''' TryParse become 0, and an empty input gives empty strings and zeros.
        ''' </summary>
        Friend Sub New(ByVal sColor As String)
            Dim sArray() As String

            If sColor <> "" Then
                sArray = Split(sColor, "|")
                Name = sArray(0).Trim()
                If sArray.Count = 7 Then
                    RGB = sArray(1).Trim()
                    Single.TryParse(sArray(2), Umin)
                    Single.TryParse(sArray(3), Umax)
                    Single.TryParse(sArray(4), Vmin)
                    Single.TryParse(sArray(5), Vmax)
                    Effect = sArray(6).Trim()
                End If
            Else
                Name = ""
                RGB = ""
                Umin = 0.0F
                Umax = 0.0F
                Vmin = 0.0F
                Vmax = 0.0F
                Effect = ""
            End If
        End Sub

        Friend Function DeepCopy() As Color
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function

    End Class

    Friend Class Compare_Color
        Implements IComparer(Of Color)
        ''' <summary>
        ''' Uppercases both names in place before comparing. Sorting or searching with this comparer
        ''' therefore ignores case, and it also leaves the compared objects' names uppercase.
        ''' </summary>
        Friend Function Compare(x As Color, y As Color) As Integer Implements IComparer(Of Color).Compare
            If Not x.Name Is Nothing Then
                x.Name = x.Name.ToUpper
            End If
            If Not y.Name Is Nothing Then
                y.Name = y.Name.ToUpper
            End If
            Return x.Name.CompareTo(y.Name)
        End Function
    End Class

    ''' <summary>
    ''' Numeric light type values are kept as text and parsed where they are used, for example the
    ''' LOD values in AddLightChars. Each Posn entry is an "x/y/z" string read by ParseLightPosn,
    ''' and Dims_M True leaves those positions unscaled.
    ''' </summary>
    <Serializable()> Friend Class Light
        Friend Name As String = ""
        Friend Style As String = ""
        Friend Spread_H As String = ""
        Friend Spread_V As String = ""
        Friend Size_Min As String = ""
        Friend Size_Max As String = ""
        Friend Range_NM As String = ""
        Friend PCL As Boolean = False
        Friend Dims_M As Boolean = False
        Friend Posn As New List(Of String)
        Friend BaseModel As String = ""
        Friend Qty_Bulbs As Integer = 1

        Friend Sub New()
            ' Constructer
            Name = ""
            Style = ""
            Spread_H = ""
            Spread_V = ""
            Size_Min = ""
            Size_Max = ""
            Range_NM = ""
            PCL = False
            Dims_M = False
            Posn = New List(Of String)
            BaseModel = ""
            Qty_Bulbs = 1
        End Sub

        ''' <summary>
        ''' Sets only Name, which is enough for a search key used with Compare_Light.
        ''' </summary>
        Friend Sub New(ByVal name_ As String)
            ' Constructer
            Name = name_
            Style = ""
            Spread_H = ""
            Spread_V = ""
            Size_Min = ""
            Size_Max = ""
            Range_NM = ""
            PCL = False
            Dims_M = False
            Posn = New List(Of String)
            BaseModel = ""
            Qty_Bulbs = 1
        End Sub

        Friend Function DeepCopy() As Light
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function
    End Class

    <Serializable()> Friend Class ArrayDef
        Friend BaseElement As String = ""
        Friend LightOnly As Boolean = False
        Friend X As Single = 0.0F
        Friend Y As Single = 0.0F
        Friend Z As Single = 0.0F
        Friend Color_Front As String = ""
        Friend Color_Back As String = ""
        Friend Sequence As Integer = -1
        Friend Flashes As Integer = -1

        Friend Function DeepCopy() As ArrayDef
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function

    End Class

    ''' <summary>
    ''' Several defaults mean "not given": Heading -1 keeps the Heading line out of MakeModelIni's
    ''' output, and zero Size_Min, Size_Max and Range_NM are filled from the light type by
    ''' AddLightChars. LightTypeIndex stays -1 until a Type key is read.
    ''' </summary>
    <Serializable()> Friend Class Model
        Friend ElementName As String = ""
        Friend BaseModel As String = ""
        Friend MdlName As String = ""
        Friend KillShadow As Boolean = True
        Friend LightTypeIndex As Integer = -1
        Friend LightOnly As Boolean = False
        Friend AttToScenery As Boolean = False
        Friend Color_Front As String = ""
        Friend Color_Back As String = ""
        Friend QtyBulbs As Integer = 1
        Friend Strobe_Sequence As Integer = -1
        Friend Strobe_Flashes As Integer = 0
        Friend Start_Seed As Integer = 1
        Friend Heading As Single = -1.0F
        Friend Slope As Single = 0.0F
        Friend Spread_H As Integer = 0
        Friend Spread_V As Integer = 0
        Friend Size_Min As Single = 0.0F
        Friend Size_Max As Single = 0.0F
        Friend Range_NM As Single = 0.0F
        Friend Guid_Call As String = ""
        Friend Guid_Attach As String = ""
        Friend Beacon_Period As Integer = 0
        Friend Beacon_On_Sec As Single = 0.0F
        Friend Beacon_Strobes As Integer = 0
        Friend Effect As String = ""
        Friend Type As Integer = -1
        Friend MakeForFS As Integer = -1
        Friend Version_Mdl As Integer = -1
        Friend PCL As Boolean = False

        Friend Sub New()
            ' Constructer
            ElementName = ""
            BaseModel = ""
            MdlName = ""
            KillShadow = True
            LightTypeIndex = -1
            LightOnly = False
            AttToScenery = False
            Color_Front = ""
            Color_Back = ""
            QtyBulbs = 1
            Strobe_Sequence = -1
            Strobe_Flashes = 0
            Start_Seed = 1
            Heading = -1.0F
            Slope = 0.0F
            Spread_H = 0
            Spread_V = 0
            Size_Min = 0.0F
            Size_Max = 0.0F
            Range_NM = 0.0F
            Guid_Call = ""
            Guid_Attach = ""
            Beacon_Period = 0
            Beacon_On_Sec = 0.0F
            Beacon_Strobes = 0
            Effect = ""
            Type = -1
            MakeForFS = -1
            Version_Mdl = -1
            PCL = False
        End Sub

        Friend Function DeepCopy() As Model
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function

    End Class

    Friend Class Compare_Light
        Implements IComparer(Of Light)
        ''' <summary>
        ''' Uses String.CompareTo, which compares by the current culture, so listLights must be
        ''' sorted with this same comparer for BinarySearch to find names.
        ''' </summary>
        Friend Function Compare(x As Light, y As Light) As Integer Implements IComparer(Of Light).Compare
            Return x.Name.CompareTo(y.Name)
        End Function
    End Class

    Friend Class Compare_LightData
        Implements IComparer(Of LightData)
        ''' <summary>
        ''' Orders records by Guid, comparing by the current culture.
        ''' </summary>
        Friend Function Compare(x As LightData, y As LightData) As Integer Implements IComparer(Of LightData).Compare
            Return x.Guid.CompareTo(y.Guid)
        End Function
    End Class

    ''' <summary>
    ''' Lat and Lon are held as Doubles, while Elev and Hdg stay as text.
    ''' </summary>
    Friend Class LightData
        Friend Guid As String
        Friend Lat As Double
        Friend Lon As Double
        Friend Elev As String
        Friend AGL As Boolean
        Friend Hdg As String
        Friend Complexity As String
        Friend LightName As String
    End Class

End Module
