Module Files_Binary

#Region "FS9 Library Reader - Constants"

#Region "Constants - BGL codes"
    'BGL Opcodes 
    Friend Const OPCODE_BGL_ANIMATE As Short = &HAD
    Friend Const OPCODE_BGL_ANIMATE_INDIRECT As Short = &HC3
    Friend Const OPCODE_BGL_SCENERY_OBJECT_ATTACHED_OBJECT_START As Integer = &H1000
    Friend Const OPCODE_BGL_SCENERY_OBJECT_ATTACHED_OBJECT_END As Integer = &H1001
    Friend Const OPCODE_BGL_BEGIN As Short = &HBC
    Friend Const OPCODE_BGL_CALL As Short = &H23
    Friend Const OPCODE_BGL_CALL32 As Short = &H8A
    Friend Const OPCODE_BGL_CONCAVE As Short = &H38
    Friend Const OPCODE_BGL_CRASH_START As Short = &H96
    Friend Const OPCODE_BGL_DEFRES As Short = &HE
    Friend Const OPCODE_BGL_DRAW_LINE_LIST As Short = &HBA
    Friend Const OPCODE_BGL_DRAW_POINT_LIST As Short = &HBB
    Friend Const OPCODE_BGL_DRAW_TRIANGLE_LIST As Short = &HB9
    Friend Const OPCODE_BGL_EFFECT As Short = &HA0
    Friend Const OPCODE_BGL_END As Short = &HBD
    Friend Const OPCODE_BGL_IFIN1 As Short = &H24
    Friend Const OPCODE_BGL_IFIN2 As Short = &H1C
    Friend Const OPCODE_BGL_IFINF1 As Short = &HB3
    Friend Const OPCODE_BGL_IFMSK As Short = &H39
    Friend Const OPCODE_BGL_IFSIZEV As Short = &H5F
    Friend Const OPCODE_BGL_INTERPOLATE As Short = &H9E
    Friend Const OPCODE_BGL_JUMP As Short = &HD
    Friend Const OPCODE_BGL_JUMP32 As Short = &H88
    Friend Const OPCODE_BGL_LCOLOR24 As Short = &H2E
    Friend Const OPCODE_BGL_LIGHT As Short = &HB2
    Friend Const OPCODE_BGL_LOW64K2VAR As Short = &H4E
    Friend Const OPCODE_BGL_MATERIAL_LIST As Short = &HB6
    Friend Const OPCODE_BGL_MODWORD As Short = &HC2
    Friend Const OPCODE_BGL_MOUSERECT_LIST As Short = &HBF
    Friend Const OPCODE_BGL_NOOP As Short = &H2
    Friend Const OPCODE_BGL_OVERRIDE As Short = &H9F
    Friend Const OPCODE_BGL_POINT_VICALL As Short = &H46
    Friend Const OPCODE_BGL_RESCALE As Short = &H83
    Friend Const OPCODE_BGL_RETURN As Short = &H22
    Friend Const OPCODE_BGL_SEPARATION_PLANE As Short = &H25
    Friend Const OPCODE_BGL_SET_MATERIAL As Short = &HB8
    Friend Const OPCODE_BGL_SET_MATERIAL_ANIMATE As Short = &HC1
    Friend Const OPCODE_BGL_SET_MATRIX_INDIRECT As Short = &HC4
    Friend Const OPCODE_BGL_SET_MOUSERECT As Short = &HC0
    Friend Const OPCODE_BGL_SETWRD As Short = &H26
    Friend Const OPCODE_BGL_SHADOW_VICALL As Short = &H41
    Friend Const OPCODE_BGL_SHADOW_VPOSITION As Short = &H40
    Friend Const OPCODE_BGL_SUPER_SCALE As Short = &H34
    Friend Const OPCODE_BGL_TAG As Short = &HB1
    Friend Const OPCODE_BGL_TEXT_LIST As Short = &HB7
    Friend Const OPCODE_BGL_TEXT_SIZE As Short = &HB4
    Friend Const OPCODE_BGL_TRANSFORM_END As Short = &HAE
    Friend Const OPCODE_BGL_TRANSFORM_INDIRECT As Short = &HC6
    Friend Const OPCODE_BGL_TRANSFORM_MATRIX As Short = &HAF
    Friend Const OPCODE_BGL_VAR_BASE32 As Short = &H89
    Friend Const OPCODE_BGL_VERT_LIST As Short = &HB5
    Friend Const OPCODE_BGL_VPOSITION As Short = &H3A
    Friend Const OPCODE_BGL_VFILE_MARKER As Short = &H8E
    Friend Const OPCODE_BGL_VINSTANCE As Short = &H3B
    Friend Const OPCODE_BGL_VSCALE As Short = &H4C
    Friend Const OPCODE_BGL_ZBIAS As Short = &HAC


    Friend Const BGL_ERROR As String = "!*"

#End Region

#Region "Constants - File System"

    'Locations in RADI section
    Friend Const OFFSET_RADIUS As Integer = 28
    Friend Const OFFSET_RADIUS_STATIC As Integer = 32

    'Locations within Air File section of BGL
    Friend Const PARBLOCK_LENGTH_OFFSET_AC As Integer = 40  '4 bytes
    Friend Const PRODUCT_CODE_OFFSET_AC As Integer = 48     '32 bytes

    Friend Const SIZE_HDR_FS8 As Integer = 32
    Friend Const SIZE_HDR_FS9 As Integer = 32


#Region "FS9 - Values - BBOX"

    Friend Const BBOX_REC_SIZE As Integer = 24
    Friend Const BBOX_Xmin As Integer = 0
    Friend Const BBOX_Ymin As Integer = 4
    Friend Const BBOX_Zmin As Integer = 8
    Friend Const BBOX_Xmax As Integer = 12
    Friend Const BBOX_Ymax As Integer = 16
    Friend Const BBOX_Zmax As Integer = 20

#End Region

#Region "FS9 - Values - Mouse Rectangle"

    Friend Const SIZE_MOUSERECT As Integer = 44

#End Region

#Region "FS9 - Values - Tran"

    Friend Const TRAN_REC_SIZE As Integer = 64

#End Region

#Region "FS9 - Values - Mate"

    Friend Const MATE_REC_SIZE_9 As Integer = 68
    Friend Const MATE_REC_SIZE_X As Integer = 120
    Friend Const MAT3_REC_SIZE As Integer = 124
    Friend Const MATE_REC_COUNT As Integer = 10

    Friend Const MATE_FLAGS As Integer = 0

#End Region

#Region "FS9 - Values - Dict"

    Friend Const DICT_REC_SIZE As Integer = 28
    Friend Const DICT_TYPE As Integer = 0
    Friend Const DICT_OFFSET As Integer = 4
    Friend Const DICT_LENGTH As Integer = 8
    Friend Const DICT_GUID As Integer = 12

#End Region

#Region "FS9 - Values - Tans"

    Friend Const TANS_REC_SIZE As Integer = 24

#End Region

#Region "FS9 - Values - Vert"

    Friend Const VERT_REC_SIZE As Integer = 32
    Friend Const VERT_X As Integer = 0
    Friend Const VERT_Y As Integer = 4
    Friend Const VERT_Z As Integer = 8
    Friend Const VERT_nX As Integer = 12
    Friend Const VERT_nY As Integer = 16
    Friend Const VERT_nZ As Integer = 20
    Friend Const VERT_tU As Integer = 24
    Friend Const VERT_tV As Integer = 28

    Friend Const VERT_COUNT As Integer = 10

#End Region

#Region "FS9 - Values - Text"

    'Text Library 
    Friend Const TEXT_REC_SIZE_9 As Integer = 80
    Friend Const TEXT_REC_SIZE_X As Integer = 64

    Friend Const TEXT_CATEGORY As Integer = 0
    Friend Const TEXT_CAT_AIRCRAFT As Integer = 1
    Friend Const TEXT_CAT_BUILDING As Integer = 6
    Friend Const TEXT_CAT_DAMAGE As Integer = 8
    Friend Const TEXT_CAT2_NIGHT As Integer = &H100
    Friend Const TEXT_CAT2_REFLECT As Integer = &H200
    Friend Const TEXT_CAT2_LIGHTMAP As Integer = &H300
    Friend Const TEXT_CAT2_LIGHTMAP_A As Integer = &H400
    Friend Const TEXT_CAT2_FF00 As Integer = &HFF00
    Friend Const TEXT_CAT_NONE As Integer = 0

    Friend Const TEXT_CATX_DIFFUSE As Integer = &HFFFFFFFF
    Friend Const TEXT_CATX_DETAIL As Integer = &HFFFFFFFE
    Friend Const TEXT_CATX_BUMPMAP As Integer = &HFFFFFFFD
    Friend Const TEXT_CATX_SPECULAR As Integer = &HFFFFFFFC
    Friend Const TEXT_CATX_EMISSIVE As Integer = &HFFFFFFFB
    Friend Const TEXT_CATX_REFLECTION As Integer = &HFFFFFFFA
    Friend Const TEXT_CATX_RAMP As Integer = &HFFFFFFF9

    Friend Const TEXT_FALLBACK As Integer = 4
    Friend Const TEXT_ALPHA As Integer = 7
    Friend Const TEXT_USE As Integer = 8
    Friend Const TEXT_SIZE As Integer = 12
    Friend Const TEXT_NAME_9 As Integer = 16
    Friend Const TEXT_NAME_X As Integer = 16
    Friend Const TEXT_NAME_SIZE As Integer = 64

    Friend Const TEXT_COUNT As Integer = 10
    Friend Const TEXT_OFFSET_TEXTURES As Integer = 16

    'Extensions used with Texture names in FSX/P3D
    Friend Const TEXTURE_EXT_EMISSIVE As String = "_LM"
    Friend Const TEXTURE_EXT_DETAIL As String = "_Detail"
    Friend Const TEXTURE_EXT_BUMP As String = "_Bump"
    Friend Const TEXTURE_EXT_SPECULAR As String = "_Specular"
    Friend Const TEXTURE_EXT_REFLECT As String = "_Reflect"
    Friend Const TEXTURE_EXT_FRESNEL As String = "_Ramp"

#End Region

#Region "FS9 - Values - Anic"

    Friend Const ANIC_REC_SIZE As Integer = 6
    Friend Const ANIC_TRAN_IN As Integer = 2
    Friend Const ANIC_TRAN_OUT As Integer = 4

#End Region

#Region "FS9 - Values - Scenery Hierarchy"

    Friend Const SCEN_NUMRECS As Integer = 0    '4 bytes
    Friend Const SCEN_LENGTH As Integer = 2     '4 bytes

    Friend Const SCEN_REC_NO As Integer = 0      '2 bytes
    Friend Const SCEN_REC_SIZE As Integer = 12

    Friend Const SCEN_CHILD As Integer = 2      '2 bytes
    Friend Const SCEN_PEER As Integer = 4       '2 bytes
    Friend Const SCEN_ANIC_SIZE As Integer = 6  '2 bytes   'A one type ANIB (ANIM instruction) is 6 bytes long
    Friend Const SCEN_ANIC_OFFSET As Integer = 8 '4 bytes  'Byte offset of the ANIM instructions

    Friend Const SCEN_REC_SIZE_X As Integer = 8
    Friend Const SCEN_CHILD_X As Integer = 0   '2 bytes
    Friend Const SCEN_PEER_X As Integer = 2   '2 bytes
    Friend Const SCEN_AMAP_OFFSET_X As Integer = 4   '2 bytes
    Friend Const SCEN_AMAP_X As Integer = 4 'Offset of first AMAP record -1
    Friend Const SCEN_UNKN_X As Integer = 6   '2 bytes


#End Region

#Region "FS9 - Values - Scenery AMAP"

    Friend Const AMAP_REC_SIZE As Integer = 8
    Friend Const AMAP_UNKNOWN As Integer = 0  '2 bytes
    Friend Const AMAP_TRAN As Integer = 4   '2 bytes   'AMAP transform's the index of an object into a pointer to a TRAN record.

#End Region

#Region "FS9 - Values - INDE, SGAL, SGVL, SGJC, SGBR"

    Friend Const INDE_REC_SIZE As Integer = 2
    Friend Const IND3_REC_SIZE As Integer = 4
    Friend Const SGAL_REC_SIZE As Integer = 2
    Friend Const SGVL_REC_SIZE As Integer = 2
    Friend Const SGJC_REC_SIZE As Integer = 2
    Friend Const SGBR_REC_SIZE As Integer = 2

#End Region

#Region "FS9 - Values - Part"

    Friend Const PART_REC_SIZE As Integer = 36
    Friend Const PART_TYPE As Integer = 0
    Friend Const PART_SCEN As Integer = 4
    Friend Const PART_MATE As Integer = 8
    Friend Const PART_VERB As Integer = 12
    Friend Const PART_VERT As Integer = 16
    Friend Const PART_COUNT_VERT As Integer = 20
    Friend Const PART_INDE As Integer = 24
    Friend Const PART_COUNT_INDE As Integer = 28
    Friend Const PART_MOUSE As Integer = 32

    Friend Const PART_TYPE_LIST As Integer = &H1
    Friend Const PART_TYPE_FAN As Integer = &H2
    Friend Const PART_TYPE_STRIP As Integer = &H3

#End Region

#Region "FS9 - Values - LODT"

    Friend Const LODE_LENGTH As Integer = 4
    Friend Const LODE_LOD As Integer = 0

#End Region

#Region "FS9 - Values - XANI"

    Friend Const XANI_GUID As Integer = 0
    Friend Const XANI_LENGTH As Integer = 16
    Friend Const XANI_TYPE As Integer = 20
    Friend Const XANI_PARAM As Integer = 36

#End Region

#Region "FS9 - Values - XANS"

    Friend Const XANS_TYPE As Integer = 0       ' 0 = rotate, 2 = translate
    Friend Const XANS_ID As Integer = 4
    Friend Const XANS_LENGTH As Integer = 8
    Friend Const XANS_TYPE_TRANSLATE As Integer = &H2
    Friend Const XANS_TYPE_ROTATE As Integer = &H0

    Friend Const XANS_REC_SIZE As Integer = 12

    Friend Const ANIM_TRANS As Short = 1
    Friend Const ANIM_QUAT As Short = 3

#End Region

#Region "FS9 - Values - XANK"

    Friend Const XANK_TYPE As Integer = 0
    Friend Const XANK_TIME As Integer = 1   '4 bytes
    Friend Const XANK_DATA As Integer = 5

    Friend Const XANK_TYPE_TRANSLATE As Integer = &H3
    Friend Const XANK_TYPE_ROTATE As Integer = &H4

#End Region

#Region "FS9 - Values - PLAL"

    Friend Const PLAT_SURFACE As Integer = 0       '4 bytes
    Friend Const PLAT_SCEN As Integer = 4
    Friend Const PLAT_VERT_COUNT As Integer = 8

    'Material Types for Platform library records
    Friend Const PLAT_SURFACE_CONCRETE As Integer = &H0
    Friend Const PLAT_SURFACE_GRASS As Integer = &H1
    Friend Const PLAT_SURFACE_WATER As Integer = &H2
    Friend Const PLAT_SURFACE_GRASS_BUMPY As Integer = &H3
    Friend Const PLAT_SURFACE_ASPHALT As Integer = &H4
    Friend Const PLAT_SURFACE_SHORT_GRASS As Integer = &H5
    Friend Const PLAT_SURFACE_LONG_GRASS As Integer = &H6
    Friend Const PLAT_SURFACE_HARD_TURF As Integer = &H7
    Friend Const PLAT_SURFACE_SNOW As Integer = &H8
    Friend Const PLAT_SURFACE_ICE As Integer = &H9
    Friend Const PLAT_SURFACE_URBAN As Integer = &HA            'Platform
    Friend Const PLAT_SURFACE_FOREST As Integer = &HB           'Platform
    Friend Const PLAT_SURFACE_DIRT As Integer = &HC
    Friend Const PLAT_SURFACE_CORAL As Integer = &HD
    Friend Const PLAT_SURFACE_GRAVEL As Integer = &HE
    Friend Const PLAT_SURFACE_OIL_TREATED As Integer = &HF      'Platform
    Friend Const PLAT_SURFACE_STEEL_MATS As Integer = &H10
    Friend Const PLAT_SURFACE_BITUMINUS As Integer = &H11       'Platform
    Friend Const PLAT_SURFACE_BRICK As Integer = &H12           'Platform
    Friend Const PLAT_SURFACE_MACADAM As Integer = &H13         'Platform
    Friend Const PLAT_SURFACE_PLANKS As Integer = &H14          'Platform
    Friend Const PLAT_SURFACE_SAND As Integer = &H15
    Friend Const PLAT_SURFACE_SHALE As Integer = &H16
    Friend Const PLAT_SURFACE_TARMAC As Integer = &H17          'Platform
    Friend Const PLAT_SURFACE_WRIGHT_FLYER_TRACK As Integer = &H18

#End Region

#Region "FS9 - Values - REFL"

    Friend Const REFP_SCEN As Integer = 0       '4 bytes
    Friend Const REFP_NAME_LENGTH As Integer = 4
    Friend Const REFP_NAME As Integer = 8

#End Region

#Region "FS9 - Values - ATTA"

    Friend Const ATTA_QTY As Integer = 8
    Friend Const ATTA_START As Integer = 12
    Friend Const ATTA_START_X As Integer = 8
    Friend Const ATTA_SCEN As Integer = 0   '2 bytes
    Friend Const ATTA_OFFSET_NAME As Integer = 2   '2 bytes
    Friend Const ATTA_RECSIZE As Integer = 4


#End Region

#Region "FS9 - Values - ATTO"

    Friend Const ATTO_UNKNOWN As Integer = 0
    Friend Const ATTO_START As Integer = 8
    Friend Const ATTO_ATTACHED_OBJECT_START As Integer = &H41000
    Friend Const ATTO_TYPE As Integer = 0 '2 bytes
    Friend Const ATTO_LENGTH As Integer = 2 '2 bytes
    Friend Const ATTO_OFFSET_NAME As Integer = 4  '4 bytes
    Friend Const ATTO_DATA As Integer = 24

    Friend Const ATTO_TYPE_OBJECT As Short = &H2
    Friend Const ATTO_TYPE_EFFECT As Short = &H4

    Friend Const ATTO_EFFECT_NAME As Short = 24
    Friend Const ATTO_EFFECT_PMTRS As Short = 104

    Friend Const ATTO_OBJECT_GUID As Short = 24
    Friend Const ATTO_OBJECT_SCALE As Short = 40

    Friend Const ATTO_ATTACHED_OBJECT_END As Integer = &H41001

#End Region

#Region "FS9 - Values - BGL Header & Section Pointer"

    Friend Const BGLHEADER_SIZE As Integer = 56
    Friend Const BGLHEADER_QTY_SECTPTR As Integer = 20

    Friend Const SECTPTR_OFFSET As Integer = 56
    Friend Const SECTPTR_ID As Integer = 0          '4 bytes
    Friend Const SECTPTR_SIZE As Integer = 20
    Friend Const SECTPTR_OFFSET_SUBSECTPTRS As Integer = 12     '4 bytes
    Friend Const SECTPTR_QTY_SUBSECT As Integer = 8             '4 bytes

#End Region

#Region "FS9 - Values - Subsection Pointers"

    Friend Const SECT_SIZE_SUBSECTPTR As Integer = 16

#End Region

#Region "FS9 - Values - Subsection Headers"

    Friend Const SUBSECT_HDR_SIZE As Integer = 16
    Friend Const SUBSECT_HDR_QTY As Integer = 4
    Friend Const SUBSECT_HDR_OFFSET As Integer = 8
    Friend Const SUBSECT_HDR_SUBSECT_SIZE As Integer = 12 '2 Bytes

#End Region

#Region "FS9 - Values - Subsection Table of Content"

    Friend Const SUBSECT_OFFSET_SECT As Integer = 8     'Offset from start of Subsection
    Friend Const SUBSECT_SIZE As Integer = 12           'Size of Subsection - 4 Bytes
    Friend Const SUBSECT_QTY_REC As Integer = 4         'Number of entries in Subsection - 4 Bytes

    Friend Const SECTPTR_ID_AIRPORT As Integer = &H3

#End Region

#Region "FS9 - Values - Airports"

#Region "FS9 - Values - Airports - Header"

    Friend Const AIRPORT_ID_FS9 As Integer = 3
    Friend Const AIRPORT_ID_FSX As Integer = 60
    Friend Const AIRPORT_ID_PV3 As Integer = 0

    Friend Const AIRPORT_ICAO As Integer = 40
    Friend Const ICAOCODE_MULT As Integer = 38
    Friend Const AIRPORT_SIZE_REC As Integer = 2


#End Region

#End Region

#Region "FS9 - Values - Library Objects"

    Friend Const SECTPTR_ID_SCENERY As Integer = &H25

    Friend Const LIBRARYOBJECT_ID_FS9 As Integer = &H2
    Friend Const LIBRARYOBJECT_ID_FSX As Integer = &HB
    Friend Const LIBRARYOBJECT_ID_P3D As Integer = &H0
    Friend Const LIBRARYOBJECT_SIZE As Integer = 2

#End Region

#Region "FS9 - Values - MDL Data"

    Friend Const SECTPTR_ID_MDLDATA As Integer = &H2B

    Friend Const MDLDATA_GUID As Integer = 0        '16 bytes
    Friend Const MDLDATA_OFFSET As Integer = 16
    Friend Const MDLDATA_FILELEN As Integer = 20    '4 bytes

#End Region

#Region "FS9 - Values - VORILS"

    Friend Const SECTPTR_ID_VORILS As Integer = &H13

#End Region

#Region "FS9 - Values - NDB"

    Friend Const SECTPTR_ID_NDB As Integer = &H17

#End Region

#Region "FS9 - Values - MARKER"

    Friend Const SECTPTR_ID_MARKER As Integer = &H18

#End Region

#Region "FS9 - Values - BOUNDARY"

    Friend Const SECTPTR_ID_BOUNDARY As Integer = &H20

#End Region

#Region "FS9 - Values - WAYPOINT"

    Friend Const SECTPTR_ID_WAYPOINT As Integer = &H22

#End Region

#Region "FS9 - Values - GEOPOL"

    Friend Const SECTPTR_ID_GEOPOL As Integer = &H23

#End Region

#Region "FS9 - Values - NAMES"

    Friend Const SECTPTR_ID_NAMES As Integer = &H27

#End Region

#Region "FS9 - Values - AP Subsections"

    Friend Const AP_ID_RUNWAY As Integer = &H4
    Friend Const AP_ID_TAXIWAY As Integer = &H1C
    Friend Const AP_ID_TWYPOINT As Integer = &H1A
    Friend Const AP_ID_TWYNAME As Integer = &H1D
    Friend Const AP_ID_APRON As Integer = &H37

#End Region

#End Region

#End Region

#Region "FS9 - private structures"


#Region "FS9 - structures - subsection data sizes"

    Friend SUBSECTSIZE(,) As Integer = { _
                {SECTPTR_ID_AIRPORT, 56}, _
                {SECTPTR_ID_VORILS, -1}, _
                {SECTPTR_ID_NDB, -1}, _
                {SECTPTR_ID_MARKER, AP_ID_TAXIWAY}, _
                {SECTPTR_ID_BOUNDARY, -1}, _
                {SECTPTR_ID_WAYPOINT, -1}, _
                {SECTPTR_ID_GEOPOL, -1}, _
                {SECTPTR_ID_SCENERY, -1}, _
                {SECTPTR_ID_MDLDATA, 24}, _
                {SIZE_MOUSERECT, 50}, _
                {46, 20}, _
                {AIRPORT_ID_FSX, 56}}
#End Region

#End Region

#Region "FS9 - Process Reader - Types and Variables"


    Public Delegate Function Process_GetBglData(ByRef data() As Byte, iOffset_Section As Integer, iOffset_SubSect As Integer, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Boolean

    Public Delegate Function Process_GetAirportData(ByRef data() As Byte, iRec As Integer, iNameData As Integer, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Boolean


#End Region

#Region "FS9 - Process Reader - Methods"

#Region "FS9 - Process Reader - FindSectionInRIFF()"

    Friend Function FindSectionInRIFF(ByRef data() As Byte, iOffset_RIFF As Integer, sLookFor As String) As Integer
        Return FindSectionInRIFF(data, iOffset_RIFF, sLookFor, "", 1)
    End Function

    Friend Function FindSectionInRIFF(ByRef data() As Byte, iOffset_RIFF As Integer, sLookFor As String, sInSection As String) As Integer
        Return FindSectionInRIFF(data, iOffset_RIFF, sLookFor, sInSection, 1)
    End Function

    Friend Function FindSectionInRIFF(ByRef data() As Byte, iOffset_RIFF As Integer, sLookFor As String, sInSection As String, nInstance As Integer) As Integer

        Dim sSections_1 = {"MDLH", "DICT", "BGL "}
        Dim sSections_MDL9 = {"MDLH", "DICT", "ISFT", "BBOX", "CRAS", "EXTE", "SHAD"}
        Dim sSections_9_EXTE = {"EXTE_TEXT", "EXTE_MATE", "EXTE_VERT", "EXTE_BGL ", "EXTE_TRAN", "EXTE_SCEN", "EXTE_ANIP", "EXTE_ANIC", "EXTE_ATTA", "EXTE_ATTO", "EXTE_PLAT",
                                           "SHAD_MATE", "SHAD_VERT", "SHAD_BGL ", "SHAD_TRAN", "SHAD_ANIP", "SHAD_ANIC", "SHAD_SCEN"}
        Dim sSections_9 = {"MDLH", "MDLG", "MDLN", "SMAP", "PARA", "RADI", "BBOX", "CRAS", "MDLD"}
        Dim sSections_MDLD = {"MDLD_TEXT", "MDLD_MATE", "MDLD_INDE", "MDLD_VERB", "MDLD_TRAN", "MDLD_AMAP", "MDLD_SCEN", _
                                                                    "MDLD_SGAL", "MDLD_SGVL", "MDLD_SGJC", "MDLD_SGBR", _
                                                                    "MDLD_VISL", "MDLD_LODT", "MDLD_ANIB", "MDLD_PLAL", "MDLD_REFL", _
                                                                    "MDLD_ATTO", "MDLD_SHAM", "MDLD_MAT3", "MDLD_IND3"}
        Dim sSections_DATA = {"VERB_VERT", "VERB_TANS", "VERB_BMAP", "VERB_SKIN", _
                              "ANIB_RIFF", "LODT_LODE", _
                              "VISL_VISS", "VISL_VINS", "VISL_VISC", "VISL_VINC", _
                              "PLAL_PLAT", "REFL_REFP", _
                              "SHAM_MATE", "SHAM_INDE", "SHAM_VERB", "SHAM_LODT", "SHAM_TRAN", "SHAM_AMAP", "SHAM_SCEN", "SHAM_MAT3", "SHAM_IND3"}

        Dim sSections_LODE = {"LODE_PART", "VISL_VISS", "VISL_VINS", "VISL_VISC", "VISL_VINC", "RIFF_XANH", "RIFF_XANL"}
        Dim sSections_XANH As String() = {"XANL_XANI"}
        Dim sSections_XANL = {"XANI_XAPC", "XANI_XANS"}
        Dim sSections_XANI = {"XANS_XANK"}

        Dim asSectionPath(7) As String

        '----- Data structure ---------------------------------------------
        ': <offset to start>, <length of section in bytes>
        ':         <offset to end>
        ': <Offset RIFF start>, 8: <RIFF start to END of section>
        '----------------------------------------------------------------------------
        Dim sResult As String, iEnd As Integer

        asSectionPath(0) = ""
        asSectionPath(1) = ""
        asSectionPath(2) = ""
        asSectionPath(3) = ""
        asSectionPath(4) = ""
        asSectionPath(5) = ""
        asSectionPath(6) = ""
        asSectionPath(7) = ""

        If sLookFor.Length <> 4 OrElse iOffset_RIFF < 0 OrElse iOffset_RIFF >= data.GetUpperBound(0) OrElse iOffset_RIFF > data.Length - 12 OrElse
           GetStringFromBytes(data, iOffset_RIFF, 4).Equals("RIFF", StringComparison.OrdinalIgnoreCase) = False Then
            FindSectionInRIFF = -1
            Exit Function
        End If

        'Sections
        'mdl headers - same for all FS Versions (FS8=5 FS9=9)    RIFF types of sections
        '------------
        'MDLH Header
        'MDLG GUID
        'MDLN ModelName
        'SMAP
        'PARA
        'RADI Radius
        'BBOX Bounding Box
        'MDLD! ModelData

        'mdl data info - Changes with FS revisions
        '-------------
        'MDLD_TEXT
        'MDLD_MATE
        'MDLD_INDE
        'MDLD_VERB
        'MDLD_TRAN
        'MDLD_AMAP
        'MDLD_SCEN
        'MDLD_SGAL
        'MDLD_SGVL
        'MDLD_SGJC
        'MDLD_SGBR
        'MDLD_VISL
        'MDLD_LODT
        'MDLD_ANIB
        'MDLD_PLAL
        'MDLD_REFL

        'FS-specific info
        '----------------
        'EXTE... something that surrounds the data... same for both FS8 and FS9
        'SHAD... A copy of EXTE data, it seems.  Only exists if 2 models have the same data

        sResult = GetStringFromBytes(data, iOffset_RIFF + 8, 4)

        If sResult.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Then

            sResult = GetSection(sSections_1, asSectionPath(0), "", sLookFor, sInSection)

        ElseIf sResult.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then

            sResult = GetSection(sSections_9_EXTE, asSectionPath(1), "", sLookFor, sInSection)
            sResult = GetSection(sSections_MDL9, asSectionPath(0), sResult, sLookFor, sInSection)

        Else

            sResult = GetSection(sSections_XANL, asSectionPath(5), "", sLookFor, sInSection)
            sResult = GetSection(sSections_XANH, asSectionPath(4), sResult, sLookFor, sInSection)
            sResult = GetSection(sSections_LODE, asSectionPath(3), sResult, sLookFor, sInSection)
            sResult = GetSection(sSections_DATA, asSectionPath(2), sResult, sLookFor, sInSection)
            sResult = GetSection(sSections_MDLD, asSectionPath(1), sResult, sLookFor, sInSection)
            sResult = GetSection(sSections_9, asSectionPath(0), sResult, sLookFor, sInSection)

        End If


        If Not asSectionPath(0) = "" Then

            'Try to find section in RIFF

            iEnd = CInt(Math.Min(CLng(iOffset_RIFF) + System.BitConverter.ToInt32(data, iOffset_RIFF + 4), data.Length))

            'Offsets are relative to first byte AFTER the length value
            'i.e. Offset 4 is the first byte AFTER the length val which is stored 
            'in bytes 0-3.

            iOffset_RIFF = iOffset_RIFF + 12
            Dim iCount As Integer = 0

            Do While iOffset_RIFF < iEnd AndAlso iOffset_RIFF > 0 AndAlso iOffset_RIFF <= data.Length - 8

                'Keep searching until either:
                '   1. We find what we are looking for (sResult will match the search value)
                '   2. We reach the END of the RIFF

                sResult = GetStringFromBytes(data, iOffset_RIFF, 4)

                If sResult.Equals(asSectionPath(iCount)) Then

                    '---------------------- Check for match ----------------------------

                    If sResult = sLookFor Then
                        If nInstance = 1 Then
                            Exit Do
                        Else
                            nInstance -= 1
                            iOffset_RIFF = NextSectionOffset(data, iOffset_RIFF)
                        End If
                    Else
                        'Go DOWN a level and see if we can find the section we are looking for

                        If Not asSectionPath(iCount + 1) = "" Then

                            '----- Move into the section so we can keep look for the sub-section -----
                            iOffset_RIFF += 8

                            '----- There is sub-sections to check into.  Move to next level -----
                            iEnd = CInt(Math.Min(CLng(iOffset_RIFF) + System.BitConverter.ToInt32(data, iOffset_RIFF - 4) - 1, data.Length))

                            iCount += 1
                        Else
                            'There should always be a subsection if we are here
                            iEnd = 0    'Force Loop to exit
                            Exit Do

                        End If

                    End If
                Else

                    '---------------------- Move to next item in this section ----------------------
                    iOffset_RIFF = NextSectionOffset(data, iOffset_RIFF)

                End If

            Loop

            If iOffset_RIFF >= iEnd Or iOffset_RIFF < 0 Or iOffset_RIFF > data.Length - 8 Then
                iOffset_RIFF = -1
            End If

        Else
            iOffset_RIFF = -1
        End If

        FindSectionInRIFF = iOffset_RIFF

    End Function

    Private Function GetSection(ByRef aSections() As String, _
                                ByRef sSection As String, _
                                sNextSection As String, _
                                sLookfor As String, _
                                sInSection As String) As String

        'Finds the section that holds sLookfor (or sNextSection) and returns the name of its parent

        Dim iCount As Integer
        Dim sName As String

        sName = ""

        For iCount = 0 To aSections.GetUpperBound(0)
            If aSections(iCount).EndsWith(sLookfor) And (sInSection = "" Or aSections(iCount).StartsWith(sInSection)) Then
                sSection = sLookfor
                sName = aSections(iCount).Substring(0, 4)
                Exit For
            ElseIf Not sNextSection = "" And aSections(iCount).EndsWith(sNextSection) Then
                sSection = sNextSection
                sName = aSections(iCount).Substring(0, 4)
                Exit For
            End If
        Next

        Return sName

    End Function

    Private Function NextSectionOffset(ByRef data() As Byte, iOffset As Integer) As Integer
        'Returns the offset of the section after the one at iOffset, or -1 if its length runs past the data
        Dim nLen As Integer = System.BitConverter.ToInt32(data, iOffset + 4)

        If nLen < 0 OrElse nLen > data.Length - iOffset - 8 Then
            Return -1
        End If

        Return iOffset + nLen + 8

    End Function

    Friend Function SectionLength(ByRef data() As Byte, iOffset As Integer) As Integer
        'Returns the length of the section that starts with the 4 bytes at Offset
        'This value is the section REGION, it *DOES* include the 8 bytes that
        'specify the RIFF ID and Segment Length

        If iOffset >= 0 And data.Length >= iOffset + 4 Then
            SectionLength = System.BitConverter.ToUInt32(data, iOffset + 4) + 8

        Else
            SectionLength = 0
        End If

    End Function

    Friend Function SectionDataSize(ByRef data() As Byte, iOffset As Integer) As Integer
        'Returns the length of the section that starts with the 4 bytes at Offset
        'This value is the section REGION, it DOES NOT include the 8 bytes that
        'specify the RIFF ID and Segment Length

        If iOffset >= 0 And data.Length >= iOffset + 4 Then
            SectionDataSize = System.BitConverter.ToInt32(data, iOffset + 4)

        Else
            SectionDataSize = 0
        End If

    End Function

    Friend Function SectionEnd(ByRef data() As Byte, iOffset As Integer) As Integer
        'Returns the LOCATION of the last byte OF A SECTION that starts with the 
        ' 4 bytes at iOFfset.
        '
        'this is not the same as the section REGION size

        If iOffset >= 0 And data.Length >= iOffset + 4 Then
            SectionEnd = iOffset + SectionLength(data, iOffset) - 1

        Else
            SectionEnd = -1
        End If

    End Function

    Friend Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, sName As String, ByRef iOffset_Dest As Integer) As Boolean
        'Finds the first instance of sName and copies the section to iOffset_Dest of data_Dest()
        Dim iOffset_Source As Integer = FindSectionInRIFF(data_Source, 0, sName)

        If iOffset_Source > 0 Then
            CopySection = CopySection(data_Source, data_Dest, iOffset_Source, iOffset_Dest)

        Else
            CopySection = False
        End If

    End Function

    Friend Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, iOffset_Source As Integer, ByRef iOffset_Dest As Integer) As Boolean
        'Copies a section from Data_Source at iOffset to iOffset_Dest of data_Dest()
        'iOFfset_Dest is the offset into data_dest and will be updated to be just after the Section that was copied
        Dim fSuccess As Boolean, nLengthEnd As Integer

        If iOffset_Source <= data_Source.GetUpperBound(0) Then

            'Find length of section so we can adjust data_dest if it is too small
            nLengthEnd = SectionLength(data_Source, iOffset_Source)

            'Make sure destination array is large enough
            If data_Dest.GetUpperBound(0) < iOffset_Dest + nLengthEnd - 1 Then
                ReDim Preserve data_Dest(iOffset_Dest + nLengthEnd)
            End If

            'Copy the section
            CopyBytes(data_Source, data_Dest, iOffset_Source, iOffset_Dest, nLengthEnd)
            fSuccess = True

        Else
            fSuccess = False
        End If

        Return fSuccess

    End Function

    Friend Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, sName As String, sSection As String, ByRef iOffset_Dest As Integer) As Boolean
        'Finds the first instance of sName AND sSection and copies the section to iOffset_Dest of data_Dest()
        Dim iOffset_Source As Integer = FindSectionInRIFF(data_Source, 0, sName, sSection)

        If iOffset_Source > 0 Then
            Return CopySection(data_Source, data_Dest, iOffset_Source, iOffset_Dest)

        Else
            If iOffset_Dest = 0 Then
                ReDim data_Dest(-1)
            End If
            Return False

        End If

    End Function

#End Region

#Region "FS9 - Process Reader - ModelVersion()"

    Friend Function ModelVersion(ByRef data() As Byte) As String
        'Returns FS9, FSX or P3D depending on the header of the MDL data.
        'An empty string is returned if the header is unknown.


        Dim sVersion As String = "", sName As String
        sName = ""
        If data.GetUpperBound(0) > 11 Then
            sVersion = GetStringFromBytes(data, 8, 4)
        End If

        If sVersion.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Or _
           sVersion.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then
            sName = "FS9"

        ElseIf sVersion.Equals("MDLX", StringComparison.OrdinalIgnoreCase) Then
            sName = "FSX"

        ElseIf sVersion.Equals("PV20", StringComparison.OrdinalIgnoreCase) Then
            sName = "P3D"

        Else
            sName = ""

        End If

        Return sName

    End Function

    Friend Function GetMdlFSVer(ByRef data() As Byte) As Integer
        Return GetMdlFSVer(data, 0)
    End Function

    Friend Function GetMdlFSVer(ByRef data() As Byte, iOffset As Integer) As Integer

        'MDL8, MDL9 return = 0
        'MDLX return = 1
        'PV20 return = 4
        'Error    = -1

        Dim nVersion As Integer = -1
        Dim sVersion As String

        sVersion = GetStringFromBytes(data, iOffset + 8, 4)

        If sVersion.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Or _
           sVersion.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then
            nVersion = FSVER_FS9             '= 0

        ElseIf sVersion.Equals("MDLX", StringComparison.OrdinalIgnoreCase) Then
            nVersion = FSVER_FSX             ' = 1

        ElseIf sVersion.Equals("PV20", StringComparison.OrdinalIgnoreCase) Then
            nVersion = FSVER_P3D      '= 4

        Else
            nVersion = FSVER_NONE        '= -1

        End If

        Return nVersion

    End Function

#End Region

#Region "FS9 - Process Reader - GetMdlRadius()"

    Friend Function GetMdlRadius(ByRef data_mdl() As Byte) As Integer
        'Returns the Radius of a model file

        Dim iOffset As Integer
        Dim nR As Integer = -1

        If data_mdl.Length > 40 AndAlso GetStringFromBytes(data_mdl, 0, 4).Equals("RIFF") Then
            Dim sHeader As String

            'Get mdl version
            sHeader = GetStringFromBytes(data_mdl, 8, 4)

            'Find Radius
            If sHeader.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Or sHeader.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then
                nR = System.BitConverter.ToInt32(data_mdl, 32)

            Else
                'FSX
                iOffset = FindSectionInRIFF(data_mdl, 0, "RADI")

                If iOffset > 0 AndAlso iOffset <= data_mdl.Length - 12 Then
                    nR = System.BitConverter.ToInt32(data_mdl, iOffset + 8)
                End If

            End If

        End If

        Return nR

    End Function
#End Region

#Region "FS9 - Process Reader - GetMdlGuid()"

    Friend Function GetMdlGuid(ByRef data_mdl() As Byte) As String
        'Returns the GUID of a model from the data of an MDL file
        Dim iOffset As Integer
        Dim sValue As String

        sValue = ""
        iOffset = FindSectionInRIFF(data_mdl, 0, "MDLG")

        If Not iOffset = -1 Then
            sValue = MakeGuidFromBytes(data_mdl, iOffset + 8).ToString
        End If

        Return sValue

    End Function


#End Region

#Region "FS9 - Process Reader - GetMdlName()"

    Friend Function GetMdlName(ByRef data_mdl() As Byte) As String
        'Returns ModelName only from the data of an MDL file
        Dim iOffset As Integer, sSection As String, sValue As String = ""

        If GetMdlFSVer(data_mdl) = FSVER_FS9 Then
            sSection = "ISFT"

        Else
            sSection = "MDLN"

        End If


        iOffset = FindSectionInRIFF(data_mdl, 0, sSection)

        If iOffset > 0 Then
            sValue = GetStringFromBytes(data_mdl, iOffset + 8, -1)
        End If

        Return sValue

    End Function

#End Region

#Region "FS9 - Process Reader - GetMdlTextures()"

    Friend Sub GetMdlTextures(data_mdl() As Byte, fFSVer As Integer, ByRef listtextures As List(Of String))
        'Adds the names of all the textures used by the MDL file to listtextures

        Dim nSectionID As Integer, item As Integer, iEndSection As Integer

        nSectionID = FindSectionInRIFF(data_mdl, 0, "TEXT")

        If nSectionID > 0 Then
            If fFSVer = FSVER_FS9 Then

                item = nSectionID + 16
                iEndSection = CInt(Math.Min(CLng(nSectionID) + System.BitConverter.ToInt32(data_mdl, nSectionID + 4) - 1, data_mdl.Length - 1))
                nSectionID = item

                Do While nSectionID <= iEndSection
                    '-------------- TEXT Section --------------
                    listtextures.Add(GetStringFromBytes(data_mdl, nSectionID + 16, TEXT_NAME_SIZE).Trim)
                    nSectionID += TEXT_REC_SIZE_9

                Loop

            Else
                item = nSectionID + 8
                iEndSection = CInt(Math.Min(CLng(nSectionID) + System.BitConverter.ToInt32(data_mdl, nSectionID + 4) - 1, data_mdl.Length - 1))
                nSectionID = item

                Do While nSectionID <= iEndSection
                    '-------------- TEXT Section --------------
                    listtextures.Add(GetStringFromBytes(data_mdl, nSectionID, TEXT_NAME_SIZE).Trim)
                    nSectionID += TEXT_NAME_SIZE

                Loop


            End If

        End If

    End Sub

#End Region

#Region "FS9 - Process Reader - ReadBGL()"

    Friend Function ReadBGL(sPath As String, ByRef data() As Byte) As Integer

        'File types
        'BGL
        'BGL.AFCAD
        'BGL.BC

        Dim fs As IO.FileStream = Nothing

        'Read data from the file.  Data() will be resized as needed to hold the file
        ReadBGL = ReadDataFile(sPath, data, 0, data.Length, False)
        If Not (ReadBGL <= 0 OrElse (data.Count >= BGLHEADER_SIZE AndAlso System.BitConverter.ToInt32(data, 0) = &H19920201 AndAlso System.BitConverter.ToInt16(data, 4) = 56)) Then
            ReadBGL = 0

        End If

    End Function

#End Region

#Region "FS9 - Process Reader - GetBglData()"

    ''' <summary>
    ''' Retreives the specifed data across all sections of a BGL file
    ''' </summary>
    ''' <param name="sPath">The path to the data file</param>
    ''' <param name="iID">The SectionID of the section to retreive</param>
    ''' <param name="pProcessBGLData">Reference to a subroutine that processes each record of the specified section.  
    ''' Should return TRUE if the record was processed.</param>
    ''' <returns>Return = 1 the last record was processed, Return = 0 nothing was processed, Return &lt; 0 was an error
    ''' </returns>
    Friend Function GetBglData(ByVal sPath As String, iID As Integer, pProcessBGLData As Process_GetBglData, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Integer

        Dim data(-1) As Byte
        Dim iStart As Integer, iEnd As Integer
        Dim iCount As Integer, iID_SubSect As Integer
        Dim iOffset_SubSect As Integer, iRec As Integer
        Dim iHdrSize As Integer

        'Open the BGL file.
        GetBglData = ReadBGL(sPath, data)

        If GetBglData > 0 Then

            iEnd = CInt(Math.Min(56 + CLng(System.BitConverter.ToUInt32(data, 20)) * 20 - 1, data.Length))

            GetBglData = 0

            If data.Count > iEnd Then

                '---------------------------------- Each SectionTable ----------------------------------
                'Loop through each of the section headers
                For iStart = 56 To iEnd Step 20

                    iOffset_SubSect = System.BitConverter.ToInt32(data, iStart + 12)

                    If iOffset_SubSect < 0 Then
                        Continue For
                    End If

                    '---------------------------------- Each Subsection data type ----------------------------------
                    'Loop through each of the subsection pointers of this section
                    For iCount = iOffset_SubSect To CInt(Math.Min(CLng(iOffset_SubSect) + System.BitConverter.ToInt32(data, iStart + 16), data.Length - SECT_SIZE_SUBSECTPTR + 1)) - 1 Step 16

                        If System.BitConverter.ToInt32(data, iStart + 0) = iID Then

                            iID_SubSect = System.BitConverter.ToInt32(data, iCount + 8)

                            iOffset_SubSect = iID_SubSect

                            '---------------------------------- Each Subsection entry ----------------------------------
                            For iRec = 1 To System.BitConverter.ToInt32(data, iCount + 4)

                                If iOffset_SubSect < 0 OrElse iOffset_SubSect >= data.Length Then
                                    Exit For
                                End If

                                If Not pProcessBGLData Is Nothing Then
                                    If pProcessBGLData(data, iID_SubSect, iOffset_SubSect, param1, param2, param3) Then
                                        GetBglData = 1
                                    Else
                                        GetBglData = 0
                                    End If

                                Else
                                    'Record has been successfully parsed
                                    GetBglData = 1

                                End If

                                'Move to the next record using the record size of this section
                                For iHdrSize = SUBSECTSIZE.GetUpperBound(0) To 0 Step -1

                                    If SUBSECTSIZE(iHdrSize, 0) = iID Then
                                        If SUBSECTSIZE(iHdrSize, 1) > 0 Then
                                            iOffset_SubSect += SUBSECTSIZE(iHdrSize, 1)
                                        Else
                                            iOffset_SubSect += System.BitConverter.ToInt32(data, iOffset_SubSect + 2)
                                        End If
                                        Exit For
                                    End If
                                Next

                                If iHdrSize < 0 Then
                                    MsgBox("Unknown Subsection ID encountered.")
                                    GetBglData = -1
                                    Exit For
                                End If

                            Next

                            If GetBglData < 0 Then
                                'An error has occured
                                Exit For
                            End If

                        End If

                    Next

                    If GetBglData < 0 Then
                        Exit For
                    End If

                Next

            End If

        End If

        data = New Byte() {}

        System.Windows.Forms.Application.DoEvents()

    End Function

#End Region

#Region "FS9 - Process Reader - FileContainsAirportData()"

    Friend Function FileContainsAirportData(ByRef sPath As String) As Integer
        Return GetAirportData(sPath, "", Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region "FS9 - Process Reader - GetAirportICAOinFile()"
    Friend Function GetAirportICAOinFile(sPath_File As String) As String
        'Returns the ICAO code if sPath_file contains data specific to a single 
        'airport.  If the file contains more that one airport, the user is 
        'prompted to select the ICAO code.  Otherwise an empty string is
        'returned

        Dim aICAOsInFile As New List(Of String)
        Dim sICAO As String = "", iCount As Integer, iQtyICAOs As Integer

        If Not sPath_File = "" Then

            iQtyICAOs = GetAirportData(sPath_File, "", AddressOf GetAirportData_ICAOs, CObj(aICAOsInFile), Nothing, Nothing)

            If iQtyICAOs > 0 Then
                If aICAOsInFile.Count > 1 Then
                    'Prompt the user to select an ICAO code in the file
                    sICAO = ""
                    For iCount = 0 To aICAOsInFile.Count - 1
                        sICAO &= vbCrLf & "   " & (iCount + 1).ToString.PadLeft(3) & ". " & aICAOsInFile.Item(iCount)
                    Next

                    sICAO = InputBox("Please enter the number of the airport you wish to display:" & sICAO.Substring(1), "")

                    If Not sICAO = "" Then
                        Integer.TryParse(sICAO, iCount)

                        If iCount > 0 And iCount <= aICAOsInFile.Count Then
                            sICAO = aICAOsInFile.Item(iCount - 1)
                        Else
                            sICAO = ""
                        End If
                    End If

                Else
                    'Only 1 ICAO code, set it
                    sICAO = aICAOsInFile(0)

                End If

            ElseIf iQtyICAOs = 0 Then
                'No airports
                MsgBox("This file does not contain any airport data.")
            End If

        End If

        Return sICAO


    End Function

    Private Function GetAirportData_ICAOs(ByRef data() As Byte, iRec As Integer, iNameData As Integer, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Boolean

        Dim fData As Boolean = False
        Dim iOffset As Integer, iEnd As Integer, iQty As Integer, iICAO As Integer, sICAO As String = ""
        Dim Digit(4) As Integer, i As Integer

        Try
            'Identify each aiport in input file
            'Get String Table start and calculate end
            iOffset = iNameData + System.BitConverter.ToInt32(data, iNameData + 38)
            iQty = System.BitConverter.ToInt16(data, iNameData + 16)
            iEnd = iOffset + iQty * 20 - 1

            'Get Starting location for each ICAO code and add it to the file list
            For iOffset = iOffset To iEnd Step 20

                iICAO = System.BitConverter.ToInt32(data, iOffset + 8)

                iICAO >>= 5         'Bits 5-... are the ICAO code

                For i = 0 To 3
                    Digit(i) = iICAO Mod 38

                    iICAO = (iICAO - Digit(i)) \ 38

                    If iICAO = 0 Then
                        Exit For
                    End If
                Next

                sICAO = ""

                For i = i To 0 Step -1

                    If Digit(i) > 0 Then

                        If Digit(i) < 12 Then
                            sICAO &= Chr(PRODUCT_CODE_OFFSET_AC + Digit(i) - 2)
                        Else
                            sICAO &= Chr(65 + Digit(i) - 12)
                        End If

                    End If
                Next

                DirectCast(param1, List(Of String)).Add(sICAO)

                fData = True

            Next

        Catch ex As Exception
            MsgBox("Invalid file data.  (Name data extends past end of file.)")
        End Try

        Return fData

    End Function

#End Region

#Region "FS9 - Process Airports - Get Data"

    Friend Function GetAirportData(sPath As String, _
                                   sICAO As String, _
                                   pProcessAirportData As Process_GetAirportData, _
                                   ByRef param1 As Object, _
                                   ByRef param2 As Object, _
                                   ByRef param3 As Object) As Integer
        'Calls pProcessAirportData for the airports in the file that match sICAO.
        'sICAO = "" processes the first airport found, sICAO = "*" processes every airport.

        'File types
        'BGL
        'BGL.AFCAD
        'BGL.BC
        Dim data(-1) As Byte
        Dim iERROR As Integer
        Dim iMSN As Integer
        Dim iStart As Integer
        Dim iStartAIRPORT As Integer

        Dim iEnd As Integer
        Dim iEndSect As Integer
        Dim iSect As Integer
        Dim iSubSect As Integer
        Dim iAirport As Integer
        Dim bFound As Boolean = False
        Dim iNameData As Integer

        Dim aICAO As Integer
        Dim sFindICAO As String

        iNameData = -1

        Try

            ReDim data(1000)

            'Read the start of the file
            iERROR = ReadBGL(sPath, data)

            If iERROR > 24 Then

                'Get where the section table ends
                iEnd = 56 + CInt(System.BitConverter.ToUInt32(data, 20)) * 20

                If data.Length < iEnd Then

                    'We did not read enough data for all of the section pointers.
                    'Resize data() to hold all of them and read again
                    ReDim data(iEnd - 1)

                    If ReadBGL(sPath, data) < iEnd Then
                        'The file is no longer able to be read
                        'Just ignore it
                        iERROR = 0
                    End If

                End If

                If iERROR > 0 Then

                    'Look for the airport section
                    For iStart = 56 To iEnd - 1 Step 20
                        If data(iStart) = SECTPTR_ID_AIRPORT Then
                            Exit For
                        End If
                    Next

                    If iStart < iEnd Then

                        'We have found the airport section, read the whole file
                        ReDim data(-1)

                        If ReadBGL(sPath, data) > 0 Then

                            'Convert the ICAO code to its Base-38 value (A-Z, 0-9)
                            iMSN = 0

                            If Not sICAO = "" Then
                                sFindICAO = sICAO.ToUpper

                                Do While sFindICAO.Length > 0
                                    aICAO = Asc(sFindICAO(0))

                                    If aICAO > 0 Then
                                        If aICAO >= 65 Then
                                            aICAO -= 53
                                        Else
                                            aICAO -= 46
                                        End If
                                        iMSN = iMSN * 38 + aICAO
                                        sFindICAO = sFindICAO.Substring(1)
                                    End If
                                Loop
                            End If

                            iEndSect = 56 + CInt(System.BitConverter.ToUInt32(data, 20)) * 20 - 1

                            iERROR = 0

                            If data.Count > iEndSect Then

                                'Find the start of the name data
                                iNameData = -1

                                For iSect = 56 To iEndSect Step 20
                                    If System.BitConverter.ToInt32(data, iSect + 0) = SECTPTR_ID_NAMES Then
                                        iSubSect = System.BitConverter.ToInt32(data, iSect + 12)
                                        iNameData = System.BitConverter.ToInt32(data, iSubSect + 8)
                                        Exit For
                                    End If
                                Next

                                '----------- Find every airport that matches the requested ICAO code -----------
                                For iSect = 56 To iEndSect Step 20

                                    iStart = System.BitConverter.ToInt32(data, iSect + 12)

                                    For iSubSect = iStart To iStart + System.BitConverter.ToInt32(data, iSect + 16) - 1 Step 16

                                        If System.BitConverter.ToInt32(data, iSect + 0) = SECTPTR_ID_AIRPORT Then

                                            iStartAIRPORT = System.BitConverter.ToInt32(data, iSubSect + 8)

                                            For iAirport = 1 To CInt(System.BitConverter.ToUInt32(data, iSubSect + 4))

                                                If sICAO = "" Or sICAO = "*" Or iMSN = CInt(System.BitConverter.ToUInt32(data, iStartAIRPORT + AIRPORT_ICAO) \ 32) Then

                                                    If Not pProcessAirportData Is Nothing Then
                                                        If pProcessAirportData(data, iStartAIRPORT, iNameData, param1, param2, param3) Then
                                                            iERROR = 1
                                                        Else
                                                            iERROR = 0
                                                        End If
                                                    Else
                                                        iERROR = 1
                                                    End If

                                                    'A specific airport was requested and found
                                                    If Not sICAO = "" And Not sICAO = "*" Then
                                                        sICAO = ""
                                                    End If

                                                    If sICAO = "" Then
                                                        bFound = True
                                                        Exit For
                                                    End If

                                                End If

                                                If System.BitConverter.ToUInt32(data, iStartAIRPORT + 2) = 0 Then
                                                    Exit For
                                                End If

                                                iStartAIRPORT += CInt(System.BitConverter.ToUInt32(data, iStartAIRPORT + 2))

                                            Next

                                        End If

                                        If bFound Then
                                            Exit For
                                        End If

                                    Next

                                    If bFound Then
                                        Exit For
                                    End If

                                Next

                            End If

                        Else
                            iERROR = 0
                        End If

                    Else
                        iERROR = 0
                    End If
                End If

            Else
                iERROR = 0
            End If


        Catch ex As Exception When TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
            Dim s(4) As String

            s(0) = "Airport """
            s(1) = sICAO
            s(2) = """ included in the file """
            s(3) = sPath
            s(4) = """ appears to be in a non-standard format"

            MsgBox(String.Concat(s))
        End Try

        data = New Byte() {}

        System.Windows.Forms.Application.DoEvents()

        Return iERROR

    End Function


#End Region

#Region "FS9 - Process Reader - CompileASM()"

    Friend Function CompileASM(sPath_asm As String, ByRef sMsg As String) As Boolean
        'If succcessful, returns TRUE with sMsg as an empty string
        'If failure occures, returns FALSE and sMsg set to error message

        Dim shell As Process = Nothing

        sMsg = ""
        Dim sResult As String = ""

        shell = New Process

        Try

            'Set the name of the compiler to run
            shell.StartInfo.FileName = Application.StartupPath & "\FS9 Compilers\BGLC_9.exe"

            shell.StartInfo.Arguments = "/MDL """ & sPath_asm & """"

            'We'll be reading the output of the program:
            shell.StartInfo.UseShellExecute = False
            shell.StartInfo.RedirectStandardOutput = True


            shell.Start()

            sResult = shell.StandardOutput.ReadToEnd()
            shell.WaitForExit()


            If sResult.IndexOf("error", StringComparison.OrdinalIgnoreCase) > 0 Then
                sMsg = sResult
            End If

        Catch ex As Exception
            sMsg = "Unable to compile " & sPath_asm & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf

        Finally
            shell.Dispose()

        End Try

        Return sMsg = ""

    End Function

#End Region

#Region "FS9 - Process Reader - Get/Set MDL file"

    ''' <summary>
    ''' Gets an entire RIFF model file
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <param name="bMsg">FALSE prevents out-of-range error messages from being displayed</param>
    ''' <returns></returns>
    Friend Function GetMdlFile(ByVal sPath As String, ByRef buffer() As Byte, bMsg As Boolean) As Integer
        Return ReadBinaryFile(sPath, buffer, 0, -1, bMsg)
    End Function

    ''' <summary>
    ''' Saves the FSX/FS9/P3D mdl data
    ''' </summary>
    Friend Function SaveMdlFile(ByVal sPath As String, ByRef buffer() As Byte, bBackup As Boolean) As Boolean

        Return WriteBinaryFile(sPath, buffer, 0, System.BitConverter.ToInt32(buffer, 4) + 8, bBackup)

    End Function
#End Region

#Region "FS9 - Process Reader - Get/Set data"

    ''' <summary>
    ''' Gets a portion of a data file
    ''' </summary>
    ''' <param name="sPath">The path of the data file to process</param>
    ''' <param name="buffer">Reference to an array</param>
    ''' <param name="nOffset">the location within sPath to begin transfering date tobuffer().  The first byte is 0.</param>
    ''' <param name="nBytesToRead">The nubmer of bytes to transfer to the output array.  If nBytesToRead &lt;= 0, automatically set the length to the length 
    ''' of the file.</param>
    ''' <param name="bMsg">When TRUE, displays error messages, when FALSE it does not display error messages</param>
    ''' <returns>0 or less if data could not be returned, LENGTH READ if data was returned</returns>
    ''' <remarks>If the length of the data to read is greater than the length of buffer(), the buffer is automatically
    ''' resized</remarks>
    Friend Function ReadDataFile(ByVal sPath As String, ByRef buffer() As Byte, nOffset As Long, nBytesToRead As Integer, bMsg As Boolean) As Integer
        Return ReadBinaryFile(sPath, buffer, nOffset, nBytesToRead, bMsg)
    End Function

    ''' <summary>
    ''' Save a portion of a data file
    ''' </summary>
    ''' <param name="sPath">The path of the data file to save the data to</param>
    ''' <param name="buffer">Reference to an array containing the data</param>
    ''' <param name="nOffset">Offset to start the data transfer.  Offset of the first byte is 0</param>
    ''' <param name="nBytesToWrite">The length of the array to add or overwrite in the file.</param>
    ''' <param name="bBackup">If TRUE a backup is created, if FALSE no backup created</param>
    Friend Function WriteDataFile(ByVal sPath As String, ByRef buffer() As Byte, nOffset As Long, nBytesToWrite As Integer, bBackup As Boolean) As Boolean
        Return WriteBinaryFile(sPath, buffer, nOffset, nBytesToWrite, bBackup)
    End Function

    Private Function ReadBinaryFile(sPath As String, ByRef buffer() As Byte, nOffset As Long, nBytesToRead As Integer, bMsg As Boolean) As Integer
        Dim stream As IO.FileStream = Nothing

        'Read the file
        ReadBinaryFile = -1

        Try
            If Not sPath = "" Then
                If IO.File.Exists(sPath) Then
                    stream = IO.File.OpenRead(sPath)

                    'Check the length of the data to read
                    If nBytesToRead <= 0 And stream.Length < Integer.MaxValue Then
                        nBytesToRead = stream.Length
                    End If

                    If buffer.GetUpperBound(0) < nBytesToRead - 1 Then
                        ReDim buffer(nBytesToRead - 1)
                    End If

                    If (nOffset = 0 OrElse stream.Seek(nOffset, IO.SeekOrigin.Begin) = nOffset) AndAlso _
                       stream.Read(buffer, 0, nBytesToRead) > 0 Then
                        ReadBinaryFile = nBytesToRead
                    End If
                Else
                    If bMsg Then
                        MsgBox("File """ & sPath & """ does not exist.")
                    End If
                    ReadBinaryFile = 0
                End If
            Else
                ReadBinaryFile = 0

            End If

        Catch ex As Exception
            MsgBox("Unable to access """ & sPath & """." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            ReadBinaryFile = -1

        Finally
            If Not stream Is Nothing Then
                stream.Close()
                stream.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Writes binary data to a file starting at the specified offset
    ''' </summary>
    Private Function WriteBinaryFile(sPath As String, buffer() As Byte, nOffset As Long, nBytesToWrite As Integer, ByRef bBackup As Boolean) As Boolean
        Dim stream As IO.FileStream = Nothing, sDir As String
        'Save the data to the file
        WriteBinaryFile = False

        If Not sPath = "" And (Not bBackup OrElse BackupFile(sPath) >= 0) Then
            Try
                sDir = GetFolder(sPath)

                If Not My.Computer.FileSystem.DirectoryExists(sDir) Then
                    My.Computer.FileSystem.CreateDirectory(sDir)
                End If

                stream = IO.File.OpenWrite(sPath)

                If Not stream Is Nothing AndAlso (nOffset = 0 OrElse stream.Seek(nOffset, IO.SeekOrigin.Begin) = nOffset) Then
                    'Write the data
                    stream.Write(buffer, nOffset, nBytesToWrite)
                    If nOffset = 0 Then stream.SetLength(stream.Position)
                    WriteBinaryFile = stream.Position > nOffset

                End If

            Catch ex As Exception
                ExMessage("Unable to write", sPath, ex.Message, True)

            Finally
                If Not stream Is Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If

            End Try


        End If

    End Function

    Friend Function HexStrToInt(sOffset As String) As Integer
        Try
            If sOffset = "" Then
                HexStrToInt = 0
            Else
                HexStrToInt = Integer.Parse(sOffset, System.Globalization.NumberStyles.HexNumber)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            HexStrToInt = -1

        End Try

    End Function

#End Region

#Region "FS9 - Process Reader - Get Label, Text"

    ''' <summary>
    ''' Converts a string into an array of bytes
    ''' </summary>
    Friend Function GetBytesFromString_ASCII(ByRef sString As String) As Byte()

        Dim Encoding As System.Text.Encoding

        Encoding = System.Text.Encoding.Default
        Return Encoding.GetBytes(sString)

    End Function

    Friend Function GetStringFromBytes(ByRef aByte() As Byte, _
                                        iChr As Integer, _
                                        nChr As Integer) As String
        Dim iMax As Integer
        Dim sString As String = ""

        iMax = UBound(aByte)

        Do While iChr <= iMax AndAlso (Not aByte(iChr) = 0 And Not nChr = 0)
            sString &= Chr(aByte(iChr))
            nChr = nChr - 1
            iChr = iChr + 1
        Loop
        Return sString
    End Function

    Friend Function GetHexStringFromBytes(ByRef aByte() As Byte, _
                               iChr As Integer, _
                               nChr As Integer, _
                               bUpper As Boolean, _
                               bPairs As Boolean) As String
        Dim iMax As Integer
        Dim sString As String = ""

        iMax = UBound(aByte)

        Dim sFormat As String

        If bUpper Then
            sFormat = "X2"
        Else
            sFormat = "x2"
        End If

        Do While iChr <= iMax And nChr > 0
            If bPairs Then
                sString &= aByte(iChr).ToString(sFormat) & " "
            Else
                sString = aByte(iChr).ToString(sFormat) & sString
            End If
            nChr = nChr - 1
            iChr = iChr + 1

        Loop
        Return sString
    End Function

    Friend Function GetIntsFromSinglesFromBytes(ByRef aByte() As Byte, _
                                                iStart As Integer, _
                                                nInts As Integer, _
                                                nMul As Integer, _
                                                bMinus As Boolean) As String
        '2147483647 0x7FFFFFFF   LonMax

        Dim iMax As Integer = UBound(aByte)
        Dim sValue As String, sItem As String
        sValue = ""

        Do While iStart <= iMax And nInts > 0
            sItem = CInt(System.BitConverter.ToSingle(aByte, iStart) * nMul).ToString
            If bMinus And Not sItem.StartsWith("-") Then
                sItem = " " & sItem
            End If
            sValue &= sItem.PadLeft(nMul.ToString.Length) & " "
            nInts = nInts - 1
            iStart = iStart + 4
        Loop
        Return sValue.Substring(0, sValue.Length - 1)
    End Function

    Friend Function GetSinglesFromBytes(ByRef aByte() As Byte, _
                                        iStart As Integer, _
                                        nSingles As Integer, _
                                        sFormat As String, _
                                        sSep As String, _
                                        bMinus As Boolean) As String
        Dim iMax As Integer = UBound(aByte)
        Dim nValue As Single, sValue As String, sItem As String
        sValue = ""

        Do While iStart <= iMax And nSingles > 0
            nValue = System.BitConverter.ToSingle(aByte, iStart)
            sItem = nValue.ToString(sFormat)
            If bMinus And Not sItem.StartsWith("-") Then
                sItem = " " & sItem
            End If
            sValue &= sItem.PadLeft(sFormat.Replace("#", "").Length) & sSep
            nSingles = nSingles - 1
            iStart = iStart + 4
        Loop
        Return sValue.Substring(0, sValue.Length - sSep.Length)
    End Function

    Friend Sub CopyBytes(ByVal bSource() As Byte, ByRef bDest() As Byte, ByRef iOffset_Dest As Integer, nBytes As Integer)
        CopyBytes(bSource, bDest, 0, iOffset_Dest, nBytes)
    End Sub

    Friend Sub CopyBytes(ByVal bSource() As Byte, ByRef bDest() As Byte, ByRef iOffset_Source As Integer, ByRef iOffset_Dest As Integer, nBytes As Integer)
        'Copies bytes from bSource starting at iOffset_Source to bDest(iOffset_Dest)
        'Adds bytes to bDest() if needed.

        Dim iMax As Integer

        Try
            If nBytes < 0 Then
                'Copy ALL bytes
                nBytes = bSource.Length
            End If

            'Make sure bDest() is large enough
            If UBound(bDest) < iOffset_Dest + nBytes - 1 Then
                ReDim Preserve bDest(iOffset_Dest + nBytes + Math.Max(UBound(bDest) \ 2, nBytes))
            End If

            'Copy the bytes
            iMax = iOffset_Dest

            For iOffset_Source = iOffset_Source To Math.Min(iOffset_Source + nBytes, bSource.Length) - 1
                bDest(iOffset_Dest) = bSource(iOffset_Source)
                iOffset_Dest += 1
            Next

            For iOffset_Dest = iOffset_Dest To iMax + nBytes - 1
                bDest(iOffset_Dest) = 0
            Next

        Catch ex As Exception

        End Try

    End Sub

    Friend Function GetBytes(ByVal bSource() As Byte, ByRef iOffset As Integer, nBytes As Integer) As Byte()
        Dim bDest() As Byte
        Dim iCount As Integer
        'Returns nBytes from the byte array starting at iOffset.
        If nBytes < 0 Then
            'Copy ALL bytes
            nBytes = bSource.Length
        End If

        'Create an array large enough to hold the data
        ReDim bDest(nBytes - 1)

        'Copy the bytes
        For iCount = 0 To Math.Min(nBytes, bSource.Length - iOffset) - 1
            bDest(iCount) = bSource(iOffset)
            iOffset += 1
        Next

        'Make sure the array is padded with nulls
        For iCount = iCount To nBytes - 1
            bDest(iCount) = 0
        Next

        Return bDest

    End Function

    Friend Function MakeGuidFromString(sGuid As String) As Guid
        'Processes GUID in the FS9 format: 
        'Sample	String1 = FS9 Format:      58763CC36B02375A1A19319413416688
        '       String2 = |cC74Ac7dA8CC4C0045CCA1C5230a5C77|r
        'Sample	String1: GUID value:	    c74ac7da-8cc4-c004-5cca-1c5230a5c77
        '       String2: GUID value:        C74Ac7dA-8CC4-C004-5CcA-1c5230A5C77

        Try
            If sGuid = "" Then
                MakeGuidFromString = Nothing
                Exit Function
            End If

            If sGuid.IndexOf("-") < 0 Then
                sGuid = GuidFromFS9Format(sGuid)

                If sGuid = "" Then
                    MakeGuidFromString = Guid.Empty
                    Exit Function
                End If
            End If

            MakeGuidFromString = New Guid(sGuid)

        Catch ex As Exception
            MakeGuidFromString = Guid.Empty

        End Try

    End Function

    Friend Function MakeGuidFromBytes(data() As Byte, iOffset As Integer) As Guid
        Dim bBuffer As Byte() = New Byte() {}
        CopyBytes(data, bBuffer, iOffset, 0, 16)

        Try
            ReDim Preserve bBuffer(15)
            MakeGuidFromBytes = New Guid(bBuffer)

        Catch ex As Exception
            MakeGuidFromBytes = Guid.Empty

        End Try

    End Function

    Friend Function GuidToFS9Format(sGuid As String) As String
        'Sample String 1 = FS9 Format:      58763CC36B02375A1A19319413416688
        'Sample String 2 = X Format:        |cC74Ac7dA8CC4C0045CCA1C5230a5C77|r
        'GUID Standard:   C74Ac7dA-8CC4-C004-5CcA-1c5230A5C77

        'Remove brackets
        If sGuid.StartsWith("{") Then
            sGuid = sGuid.Substring(1, sGuid.Length - 2)
        End If

        'Check that there are the correct number of characters
        If sGuid.Length = 36 Then
            Dim i As Integer

            'Verify the guid format
            For i = sGuid.Length - 1 To 0 Step -1
                If sGuid(i) = "-" Then
                    If Not (i = 8 Or i = 13 Or i = 18 Or i = 23) Then
                        Return ""
                    End If
                Else
                    If "1234567890ABCDEFabcdef".IndexOf(sGuid(i)) < 0 Then
                        'String contains an invalid character
                        Return ""
                    End If
                End If
            Next

            'Create FS9 format
            Return sGuid.Substring(0, 8) & sGuid.Substring(14, 4) & sGuid.Substring(9, 4) & _
                   sGuid.Substring(26, 2) & sGuid.Substring(24, 2) & sGuid.Substring(21, 2) & sGuid.Substring(19, 2) & _
                   sGuid.Substring(34, 2) & sGuid.Substring(32, 2) & sGuid.Substring(30, 2) & sGuid.Substring(28, 2)

        Else
            Return ""

        End If

    End Function

    Friend Function GuidFromFS9Format(sGuid As String) As String
        'Sample String 1 = FS9 Format:      58763CC36B02375A1A19319413416688
        'Sample String 2 = X Format:        |cC74Ac7dA8CC4C0045CCA1C5230a5C77|r
        'GUID Standard:   C74Ac7dA-8CC4-C004-5CcA-1c5230A5C77

        'Check that there are the correct number of characters
        If sGuid.Length = 32 Then
            Dim i As Integer

            'Verify the guid format
            For i = 0 To sGuid.Length - 1
                If "1234567890ABCDEFabcdef".IndexOf(sGuid(i)) < 0 Then
                    'String contains an invalid character
                    Return ""
                End If

            Next

            'Create GUID format
            Return sGuid.Substring(0, 8) & "-" & sGuid.Substring(12, 4) & "-" & sGuid.Substring(8, 4) & "-" & _
                   sGuid.Substring(22, 2) & sGuid.Substring(20, 2) & "-" & sGuid.Substring(18, 2) & sGuid.Substring(16, 2) & _
                   sGuid.Substring(30, 2) & sGuid.Substring(28, 2) & sGuid.Substring(26, 2) & sGuid.Substring(24, 2)


        Else
            Return ""

        End If


    End Function

#End Region

#End Region

End Module
