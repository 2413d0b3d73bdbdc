''' <summary>
''' Rebuilds a base model's binary chunk file so that it carries an attach point, then builds the
''' light model for it. AdjustBaseModel_SO is the entry point. It stores the model and simulator
''' version in module fields and calls AdjustBaseModel. AdjustBaseModel uses GetSections to cut the
''' input into one byte array per section, then reassembles them in order into the output array,
''' patching counts and lengths as it goes. For an attach point build, Make_BBOX and Make_RADI
''' replace the bounding box and radius sections before they are written. Once the base model step
''' returns empty, the vertical attach offset is lowered by a per-type bias and MakeLight_Att_X
''' builds the light bytes.
''' </summary>
Module MakeSimObject

    ' Make_Base_Model_MdlLibs - modifies base model with attachpt data
    '                           adds scenery
    '                           makes AFLT3_Light.mdl files
    ' used in Make_Attachpt

#Region " ======================  Variable Declarations ======================"

    Dim byGetTexture() As Byte = {}
    Dim iTEXT_Base, iTEXT_DayGlo As Integer
    Dim iMATL_Lens As Integer
    Dim iTEXT_Wigwag, iTEXT_Wigwag_On, iMATL_Wigwag As Integer

    Private Const USE_ANIM As Boolean = False
    Private Const INCREMENTS As Integer = 25 ' MDLG
    Private Const COUNT_LOD As Integer = 50
    ''' <summary>
    ''' fFSVer is set on each AdjustBaseModel_SO call and read by Make_RADI to choose between a
    ''' fixed and a computed radius.
    ''' </summary>
    Private fFSVer, nInc_LOD As Integer

    Private model As Model

#Region "FS9 Variables"
    ''' <summary>
    ''' Each array holds one whole section, with its tag at offset 0 and length at offset 4, as cut
    ''' from the input by GetSections; AdjustBaseModel edits some of them in place and writes them
    ''' out in its own order.
    ''' </summary>
    Dim byMDLH() As Byte = {}
    Dim byMDLG() As Byte = {}
    Dim bySMAP() As Byte = {}
    Dim byPARA() As Byte = {}
    Dim byBBOX() As Byte = {}
    Dim byRADI() As Byte = {}
    Dim byTEXT() As Byte = {}
    Dim byMATE() As Byte = {}
    Dim byVERT() As Byte = {}
    Dim byINDE() As Byte = {}
    Dim byVERB() As Byte = {}
    Dim byTRAN() As Byte = {}
    Dim byVISL() As Byte = {}

    Dim byAMAP() As Byte = {}
    Dim bySCEN() As Byte = {}
    Dim bySGAL() As Byte = {}
    Dim bySGVL() As Byte = {}
    Dim bySGJC() As Byte = {}
    Dim bySGBR() As Byte = {}
    Dim byLODT() As Byte = {}
    Dim byANIB() As Byte = {}
    Dim byPLAL() As Byte = {}
    Dim byREFL() As Byte = {}
    Dim byATTO() As Byte = {}
    Dim bySHAM() As Byte = {}
    Dim listLOD As New List(Of Integer)

#End Region

#End Region

#Region " ======================  General Routines  -  Make_Base_Model_MdlLibs =========="

    ''' <summary>
    ''' Returns an empty string on success; any non-empty text from AdjustBaseModel is passed back
    ''' unchanged and no light bytes are made. byMdl_Adjusted receives the rebuilt model, or an
    ''' empty array when the model is light-only or uses the Surface base model.
    ''' </summary>
    Friend Function AdjustBaseModel_SO(ByRef model_ As Model, ByRef byMdl() As Byte, _
                        ByRef byMdl_Adjusted() As Byte, ByRef byLight() As Byte, _
                        ByVal fFSver_ As Integer, ByVal bLOD_Override As Boolean, _
                        ByVal bAttPt As Boolean) As String
        Dim strOut As String = ""
        Dim listErrors As New List(Of String)
        Dim nYBias As Integer
        ' AdjustBaseModel reads the model field and Make_RADI reads fFSVer instead of taking
        ' parameters, so both fields must be set before either runs.
        model = model_
        fFSVer = fFSver_

        ' The offsets start at zero, so an empty input model, which skips AdjustBaseModel, still
        ' gives a light at the origin less the type bias below.
        nAttachPt_X = 0.0 : nAttachPt_Y = 0.0 : nAttachPt_Z = 0.0
        If (byMdl.Length > 0) Then _
            strOut = AdjustBaseModel(byMdl, byMdl_Adjusted, bAttPt)

        ' A non-empty scenery result ends the call here: no bias is applied and byLight is left as
        ' passed in.
        If (strOut = "") Then
            Select Case (model.Type)
                Case (3) : nYBias = nYBias_Approach ' 8R, 31, 09, 26
                Case 4, 5 : nYBias = nYBias_PAPI_VASI ' PAPI and VASI Lights
                Case (8) : nYBias = nYBias_Wigwag
                Case Else : nYBias = 0
            End Select
            ' The biases are in hundredths, so a bias of 25 lowers the attach point Y by 0.25;
            ' types other than 3, 4, 5 and 8 keep Y unchanged.
            nAttachPt_Y -= CSng(nYBias / 100.0)

            strOut = MakeLight_Att.MakeLight_Att_X(model, byLight, bLOD_Override, bAttPt)
        End If

        Return strOut
    End Function

    ''' <summary>
    ''' Builds byMdl_Adjusted section by section. nStartSection is the write position and moves past
    ''' each copy, so lengths written ahead of their content are patched afterwards from saved
    ''' positions.
    ''' </summary>
    Private Function AdjustBaseModel(ByRef byMdl() As Byte, ByRef byMdl_Adjusted() As Byte, ByVal bAttPt As Boolean) As String
        Dim dataBaseModel() As Byte = {}, byLOD() As Byte = {}
        Dim nStartSection As Integer, nStartLOD As Integer, nEndMDLD As Integer
        Dim listErrors As New List(Of String)
        Dim idxAttPt As Integer, numAttPts As Integer
        Dim strSceneryID, strMODEL_GUID, strREFLName As String
        Dim lenATTO_sub As Integer
        Dim ugGUID As Guid
        ' GetSections must run first, because it fills every section array used below, including
        ' the AMAP, SCEN and REFL arrays passed to the scenery lookup.
        GetSections(byMdl)

        strSceneryID = MakeModels.GetSceneForAttachpt_FSX(model, idxAttPt, numAttPts, byAMAP, bySCEN, byREFL)
        ' Work is done only when the lookup returns an empty string; otherwise that string is
        ' returned and byMdl_Adjusted is left as it came in.
        If (strSceneryID = "") Then
            ' --------------------------  Adjust DataBase Model  -------------------------
            listAttachpt_Colors.Clear()
            ' Reads the attach point offsets from the TRAN section at position idxAttPt.
            MakeModels.GetOffsets_XYZ(byTRAN, idxAttPt, nAttachPt_X, nAttachPt_Y, nAttachPt_Z)
            MakeLight_9.makeLightASM(model, listErrors, 1)

            If (Not model.LightOnly) Then
                If (Not model.BaseModel.Equals("Surface")) Then

                    ' --------------------------  MDLH and MDLG  ---------------------------
                    If (model.Type = 3 Or model.Type = 1 Or model.Type = 2) Then
                        MakeModels.AdjustColor(model, byVERB)
                    End If
                    nStartSection = 0
                    ' The first 12 bytes of the input are reused as the file header; its size
                    ' field at offset 4 is overwritten at the end.
                    Files_Binary.CopyBytes(byMdl, byMdl_Adjusted, 0, nStartSection, 12)

                    ' ---- MDLH 
                    Files_Binary.CopySection(byMDLH, byMdl_Adjusted, 0, nStartSection)

                    ' ------------------  MDLG ---------------------------
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MDLG"), byMdl_Adjusted, 0, nStartSection, 4)
                    ' MDLG holds only the 16-byte model GUID; when Version_Mdl is non-zero, the
                    ' stored string is first converted from FS9 format.
                    Files_Binary.CopyBytes(BitConverter.GetBytes(16), byMdl_Adjusted, 0, nStartSection, 4)
                    strMODEL_GUID = model.Guid_Call
                    If (model.Version_Mdl <> 0) Then
                        strMODEL_GUID = Files_Binary.GuidFromFS9Format(strMODEL_GUID)
                    End If
                    ugGUID = Files_Binary.MakeGuidFromString(strMODEL_GUID)
                    Files_Binary.CopyBytes(ugGUID.ToByteArray(), byMdl_Adjusted, 0, nStartSection, 16)

                    ' ------------------  MDLN ---------------------------
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MDLN"), byMdl_Adjusted, 0, nStartSection, 4)
                    ' The MDLN length counts one byte past the name, and that same count of bytes
                    ' is written.
                    Files_Binary.CopyBytes(BitConverter.GetBytes(model.ElementName.Length + 1), byMdl_Adjusted, 0, nStartSection, 4)
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(model.ElementName), byMdl_Adjusted, 0, nStartSection, model.ElementName.Length + 1)

                    Files_Binary.CopySection(bySMAP, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopySection(byPARA, byMdl_Adjusted, 0, nStartSection)

                    ' ------------------  CRAS ---------------------------
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("CRAS"), byMdl_Adjusted, 0, nStartSection, 4)
                    ' CRAS is written with a zero length and no content.
                    Files_Binary.CopyBytes(BitConverter.GetBytes(0), byMdl_Adjusted, 0, nStartSection, 4)

                    ' For an attach point build, the bounding box and radius are replaced;
                    ' otherwise the input's BBOX and RADI go out unchanged.
                    If (bAttPt) Then
                        Make_BBOX(model)
                        Make_RADI(model)
                    End If
                    Files_Binary.CopySection(byBBOX, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopySection(byRADI, byMdl_Adjusted, 0, nStartSection)

                    ' --------------------------  MDLD  ------------------------------------
                    nEndMDLD = nStartSection ' for AMAP
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MDLD"), byMdl_Adjusted, 0, nStartSection, 4)
                    nStartSection += 4

                    ' These six sections are copied as cut; MATE and INDE may hold MAT3 or IND3
                    ' data, whichever GetSections found.
                    Files_Binary.CopySection(byTEXT, byMdl_Adjusted, 0, nStartSection) ' TEXT
                    Files_Binary.CopySection(byMATE, byMdl_Adjusted, 0, nStartSection) ' MATE
                    Files_Binary.CopySection(byINDE, byMdl_Adjusted, 0, nStartSection) ' INDE
                    Files_Binary.CopySection(byVERB, byMdl_Adjusted, 0, nStartSection) ' VERB
                    Files_Binary.CopySection(byTRAN, byMdl_Adjusted, 0, nStartSection) ' TRAN
                    Files_Binary.CopySection(byVISL, byMdl_Adjusted, 0, nStartSection) ' VISL

                    ' modify base model's scene and animate parts
                    If (bAttPt = False) Then
                        Files_Binary.CopyBytes(BitConverter.GetBytes(8 * numAttPts), bySCEN, 0, 4, 4)
                        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, 8 + (8 * (numAttPts - 1)) + 0, 2) ' index in matrix to transforms
                        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, 8 + (8 * (numAttPts - 1)) + 2, 2) ' number of animations
                    Else
                        ' An attach point build counts one more entry, which sizes the AMAP and
                        ' scene graph lengths below.
                        numAttPts += 1
                    End If
                    Files_Binary.CopySection(bySCEN, byMdl_Adjusted, 0, nStartSection)

                    ' modules in FSX.cfg
                    Files_Binary.CopyBytes(BitConverter.GetBytes(numAttPts * 8), byAMAP, 0, 4, 4)
                    Files_Binary.CopySection(byAMAP, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopyBytes(BitConverter.GetBytes(numAttPts * 2), bySGAL, 0, 4, 4)
                    Files_Binary.CopySection(bySGAL, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopyBytes(BitConverter.GetBytes(numAttPts * 2), bySGVL, 0, 4, 4)
                    Files_Binary.CopySection(bySGVL, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopyBytes(BitConverter.GetBytes(numAttPts * 2), bySGJC, 0, 4, 4)
                    Files_Binary.CopySection(bySGJC, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopyBytes(BitConverter.GetBytes(numAttPts * 2), bySGBR, 0, 4, 4)
                    Files_Binary.CopySection(bySGBR, byMdl_Adjusted, 0, nStartSection)

                    Files_Binary.CopySection(byLODT, byMdl_Adjusted, 0, nStartSection)
                    Files_Binary.CopySection(byANIB, byMdl_Adjusted, 0, nStartSection)

                    ' REFL and a new ATTO section are written only for an attach point build with
                    ' a non-empty Guid_Attach; the name reused in ATTO is read from REFL starting
                    ' at its byte 24.
                    If (bAttPt And model.Guid_Attach <> "") Then
                        ' Avionics >= Version L, don't create BUS Attach pt
                        Files_Binary.CopySection(byREFL, byMdl_Adjusted, 0, nStartSection)
                        strREFLName = Files_Binary.GetStringFromBytes(byREFL, 24, -1)

                        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ATTO"), byMdl_Adjusted, 0, nStartSection, 4)
                        ' Skips the ATTO length field; nStartLOD marks where the content starts,
                        ' so the length can be patched at nStartLOD - 4.
                        nStartSection += 4

                        nStartLOD = nStartSection

                        Files_Binary.CopyBytes(BitConverter.GetBytes(266240), byMdl_Adjusted, 0, nStartSection, 4)
                        ' lenATTO_sub marks the start of the sub-record, whose fields at offsets 2
                        ' and 4 are filled in after the name is placed.
                        lenATTO_sub = nStartSection

                        Files_Binary.CopyBytes(BitConverter.GetBytes(2S), byMdl_Adjusted, 0, nStartSection, 2)
                        Files_Binary.CopyBytes(BitConverter.GetBytes(0), byMdl_Adjusted, 0, nStartSection, 22)

                        strMODEL_GUID = model.Guid_Attach
                        If (model.Version_Mdl <> 0) Then
                            strMODEL_GUID = Files_Binary.GuidFromFS9Format(strMODEL_GUID)
                        End If
                        ' Unlike MDLG, this GUID string goes straight to the Guid constructor.
                        ugGUID = New Guid(strMODEL_GUID)
                        Files_Binary.CopyBytes(ugGUID.ToByteArray(), byMdl_Adjusted, 0, nStartSection, 16)
                        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byMdl_Adjusted, 0, nStartSection, 4)
                        ' Writes, as a 2-byte value at sub-record offset 4, where the name begins,
                        ' counted from lenATTO_sub; after the 2, 22, 16 and 4 bytes above, that is
                        ' 44.
                        Files_Binary.CopyBytes(BitConverter.GetBytes(nStartSection - lenATTO_sub), byMdl_Adjusted, 0, lenATTO_sub + 4, 2)
                        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(strREFLName), byMdl_Adjusted, 0, nStartSection, strREFLName.Length + 1)

                        ' fix length of sub-section
                        Files_Binary.CopyBytes(BitConverter.GetBytes(nStartSection - lenATTO_sub), byMdl_Adjusted, 0, lenATTO_sub + 2, 2)

                        ' fix length of entire sub-section
                        Files_Binary.CopyBytes(BitConverter.GetBytes(266241), byMdl_Adjusted, 0, nStartSection, 4)
                        ' The trailing value is written before this, so the ATTO length, measured
                        ' from nStartLOD to the write position, includes it. A 5-character name
                        ' gives a sub-record length of 44 + 5 + 1 = 50 at offset 2.
                        Files_Binary.CopyBytes(BitConverter.GetBytes(nStartSection - nStartLOD), byMdl_Adjusted, 0, nStartLOD - 4, 4)
                    End If

                    ' fix length of MODEL
                    Files_Binary.CopyBytes(BitConverter.GetBytes(nStartSection - nEndMDLD - 8), byMdl_Adjusted, 0, nEndMDLD + 4, 4)

                    ' fix length of MDLD section
                    Files_Binary.CopySection(byLOD, byMdl_Adjusted, 0, nStartSection)

                    ' The whole output size less the 8-byte tag and size field goes into the
                    ' header at offset 4; MDLD's length, set above, likewise excludes its own 8
                    ' bytes.
                    Files_Binary.CopyBytes(BitConverter.GetBytes(nStartSection - 8), byMdl_Adjusted, 0, 4, 4)
                Else
                    ' A Surface base model gives no model bytes and resets the attach offsets read
                    ' from TRAN to zero.
                    byMdl_Adjusted = New Byte() {} : nAttachPt_X = 0.0 : nAttachPt_Y = 0.0 : nAttachPt_Z = 0.0
                End If
            Else
                ' A light-only model gives no model bytes but keeps the offsets read from TRAN.
                byMdl_Adjusted = New Byte() {}
            End If
        End If
        Return strSceneryID
    End Function

    ''' <summary>
    ''' Cuts each named section out of the input into its module array; the calls given MDLD as an
    ''' extra argument fetch the sections that AdjustBaseModel writes inside MDLD.
    ''' </summary>
    Private Sub GetSections(ByRef dataBaseModel() As Byte)
        Dim nStart As Integer = 0

        ' ------------------  MODEL ---------------------------

        Files_Binary.CopySection(dataBaseModel, byMDLH, "MDLH", 0)
        Files_Binary.CopySection(dataBaseModel, bySMAP, "SMAP", 0)
        Files_Binary.CopySection(dataBaseModel, byPARA, "PARA", 0)
        Files_Binary.CopySection(dataBaseModel, byBBOX, "BBOX", 0)
        Files_Binary.CopySection(dataBaseModel, byRADI, "RADI", 0)
        Files_Binary.CopySection(dataBaseModel, byTEXT, "TEXT", "MDLD", 0)

        ' A positive position from FindSectionInRIFF means MATE exists; otherwise the MAT3 section
        ' fills byMATE. INDE and IND3 are chosen the same way below.
        If (Files_Binary.FindSectionInRIFF(dataBaseModel, 0, "MATE") > 0) Then '  has MATE
            Files_Binary.CopySection(dataBaseModel, byMATE, "MATE", "MDLD", 0)
        Else
            Files_Binary.CopySection(dataBaseModel, byMATE, "MAT3", "MDLD", 0)
        End If

        If (Files_Binary.FindSectionInRIFF(dataBaseModel, 0, "INDE") > 0) Then '  has INDE
            Files_Binary.CopySection(dataBaseModel, byINDE, "INDE", "MDLD", 0)
        Else
            Files_Binary.CopySection(dataBaseModel, byINDE, "IND3", "MDLD", 0)
        End If

        Files_Binary.CopySection(dataBaseModel, byVERB, "VERB", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byANIB, "ANIB", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byTRAN, "TRAN", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byVISL, "VISL", "MDLD", 0)

        ' ----------------  AMAP section -------------------------------

        Files_Binary.CopySection(dataBaseModel, byAMAP, "AMAP", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySCEN, "SCEN", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySGAL, "SGAL", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySGVL, "SGVL", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byLODT, "LODT", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySGJC, "SGJC", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySGBR, "SGBR", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byPLAL, "PLAL", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byREFL, "REFL", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, byATTO, "ATTO", "MDLD", 0)
        Files_Binary.CopySection(dataBaseModel, bySHAM, "SHAM", 0)
    End Sub

    ''' <summary>
    ''' Overwrites byBBOX with a 24-byte box of six floats at offsets 8 to 28: -100, 0, -100, 100,
    ''' 200 and 100. The integer 0 has the same four bytes as 0.0F.
    ''' </summary>
    Private Sub Make_BBOX(ByVal model As Model)
        'Bounding Box
        'BBOX
        'Version
        '00 00 00 00 - Version 0
        '01 00 00 00 - Version 1
        '02 00 00 00 - Version 2

        'Number of vertices
        '18 00 00 00 - 6 vertices - 4 corners face, and 2 corners for back face

        'Bounding box vertices
        'FF FF 9C C2 - Face top left (-80,00000) - Version 0
        '00 00 00 00 - Face top left
        'FF FF 9C C2 - Face 1 point (-80,00000) - Version 1
        '00 00 CC 45 - Face 1 point (1625.0000)
        '00 00 00 00 - Face 1 point
        'FF FF 9C C2 - Face left top (-80,00000) - Version 2
        '00 00 CC 45 - Face left top 
        '00 00 00 00 - Face left top 
        'FF FF 9C C2 - Face left top (-80,00000) - Version 2
        'FF FF 9C C2 - Face top left (-80,00000)
        '00 00 CC 45 - Face top left (1625.0000)
        '00 00 00 00 - Face top left (0,00000)

        'FF FF 9C C2 - Face top left (-80,00000)
        '00 00 00 00 - Face top left (0,00000)

        '00 00 CC 45 - Face top right (1625.0000)
        '00 00 00 00 - Face top right (0,00000)
        '00 00 00 00 - Face top right (0,00000)

        'FF FF 9C C2 - Face left top (-80,00000)
        '00 00 CC 45 - Face left top (1625.0000)
        '00 00 00 00 - Face left top (0,00000)

        'FF FF 9C C2 - Back left top (-80,00000)
        '00 00 48 C2 - Back left top (-50.00000)
        '00 00 C8 42 - Back left top (100.00000)

        '00 00 CC 45 - Back right top (1625.0000)
        '00 00 48 C2 - Back right top (-50.00000)
        '00 00 C8 42 - Back right top (100.00000)

        'FF FF 9C C2 - Back left top (-80,00000)
        '00 00 CC 45 - Back left top (1625.0000)
        '00 00 C8 42 - Back left top (100.00000)

        Dim fSizeMax As Single = model.Size_Max

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("BBOX"), byBBOX, 0, 0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(24), byBBOX, 0, 4, 4)

        Files_Binary.CopyBytes(BitConverter.GetBytes(-100.0F), byBBOX, 8, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(0), byBBOX, 12, 4)

        Files_Binary.CopyBytes(BitConverter.GetBytes(-100.0F), byBBOX, 16, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(100.0F), byBBOX, 20, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(200.0F), byBBOX, 24, 4)

        Files_Binary.CopyBytes(BitConverter.GetBytes(100.0F), byBBOX, 28, 4)
    End Sub

    ''' <summary>
    ''' The radius is fixed at 60 when fFSVer is 4 or more. Otherwise it is the largest absolute
    ''' BBOX value times the square root of 2, which for the box Make_BBOX writes is 200 × 1.414 ≈
    ''' 282.84, so Make_BBOX must run first.
    ''' </summary>
    Private Sub Make_RADI(ByVal model As Model)
        Dim fRadius As Single = 0
        If (fFSVer >= 4) Then
            fRadius = 60.0F
        Else
            For i As Integer = 8 To 28 Step 4
                fRadius = Math.Max(fRadius, Math.Abs(BitConverter.ToSingle(byBBOX, i)))
            Next
            fRadius = CType(Math.Sqrt((fRadius * fRadius) * 2), Single)
        End If

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("RADI"), byRADI, 0, 0, 4)
        ' RADI holds one 4-byte float at offset 8.
        Files_Binary.CopyBytes(BitConverter.GetBytes(4), byRADI, 0, 4, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(fRadius), byRADI, 8, 4)
    End Sub

#End Region

End Module
