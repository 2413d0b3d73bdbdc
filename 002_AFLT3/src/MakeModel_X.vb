' Rebuilds a model file's RIFF chunk stream, where every chunk is a 4-byte tag followed by a
' 4-byte size that counts only the bytes after it. GetSections splits the input into one
' module-level byte array per chunk. AdjustBaseModel then writes a fresh header through
' MakeFSXHeader, appends the chunks after it and patches the MDLD and RIFF sizes last, and
' AdjustBaseModel_X runs the light step afterwards. Animate_FSX, MakeVISL and AddAnimations_FSX
' extend those same arrays with one entry per attach point in listAttachpt_Colors. Because the
' arrays, Model and that list are shared state, GetSections must run before any routine that reads
' the arrays.
Imports AFLT3.Common

Imports System.IO

Module MakeModel_X
    '8/23/2014
    Const USE_ANIM = False

    ''' <summary>
    ''' Set by AdjustBaseModel_X on each call and handed to the light step.
    ''' </summary>
    Dim Model As Model

    private byGetTexture(-1) as byte

    ''' <summary>
    ''' One array per chunk of the current input, filled by GetSections; later routines read and
    ''' grow these in place, so each call works on the previous call's contents until GetSections
    ''' runs again.
    ''' </summary>
    Dim byMDLH(-1) As Byte
    Dim byMDLG(-1) As Byte
    Dim bySMAP(-1) As Byte
    Dim byPARA(-1) As Byte
    Dim byBBOX(-1) As Byte
    Dim byRADI(-1) As Byte
    Dim byCRAS(-1) As Byte
    Dim byTEXT(-1) As Byte
    Dim byMATE(-1) As Byte
    Dim byINDE(-1) As Byte
    Dim byVERB(-1) As Byte
    Dim byTRAN(-1) As Byte
    Dim byVISL(-1) As Byte
    Dim byAMAP(-1) As Byte
    Dim bySCEN(-1) As Byte
    Dim bySGAL(-1) As Byte
    Dim bySGVL(-1) As Byte
    Dim bySGJC(-1) As Byte
    Dim bySGBR(-1) As Byte
    Dim byLODT(-1) As Byte
    Dim byANIB(-1) As Byte
    Dim byPLAL(-1) As Byte
    Dim byREFL(-1) As Byte
    Dim byATTO(-1) As Byte
    Dim bySHAM(-1) As Byte

    Dim iTEXT_Base As Integer
    Dim iTEXT_DayGlo As Integer
    Dim iMATL_Lens As Integer
    Dim iTEXT_Wigwag As Integer
    Dim iTEXT_Wigwag_On As Integer
    Dim iMATL_Wigwag As Integer

    '*****************************************
    '*****************************************

    Friend Function AdjustBaseModel_X(ByRef model_ As Model, ByRef byMdl() As Byte, ByRef byMdl_Adjusted() As Byte, ByRef byLight() As Byte) As String
        'Base model has no transparent sections or cab glass, for example
        '... and then animations are added... unlike V2 and V3 async generator

        Dim listSections As New List(Of String)
        Dim bModelHasBeenAnimated As Boolean = False


        ' Kept at module level so code run after this call sees the same model.
        Model = model_

        AdjustBaseModel_X = ""

        ' Reset first so that, when the rebuild below is skipped, the attach point offsets stay at
        ' zero instead of keeping the previous model's values.
        nAttachPt_X = 0 : nAttachPt_Y = 0 : nAttachPt_Z = 0

        ' An empty input skips the rebuild entirely, leaving byMdl_Adjusted untouched, while the
        ' light step below still runs.
        If byMdl.Length > 0 Then
            AdjustBaseModel_X = AdjustBaseModel(Model, byMdl, byMdl_Adjusted)
        End If

        ' A non-empty string from AdjustBaseModel is returned unchanged, and the light step is
        ' skipped.
        If AdjustBaseModel_X = "" Then
            AdjustBaseModel_X = MakeLight_Att.MakeLight_Att_9(Model, byLight, False)
        End If

    End Function

    Friend Function AdjustBaseModel(ByRef model As Model, ByRef byMdl() As Byte, ByRef byMdl_Adjusted() As Byte) As String

        Dim byTMPX(-1) As Byte, i As Integer, n As Integer
        Dim listSections As New List(Of String)
        Dim listSectionsAtt As New List(Of String)
        Dim listSectionLen As New List(Of Integer)
        Dim nHeaderEnd_Old As Integer, nHeaderEnd As Integer

        ' Must come first, because every step below reads or rewrites the chunk arrays this fills.
        GetSections(byMdl)

        ' Offset 4 is the INDE chunk's size field, so a light-only model is written with an INDE
        ' chunk of size 0.
        If (model.LightOnly = True) Then
            CopyBytes(System.BitConverter.GetBytes(CInt(0)), byINDE, 0, 4, 4)   'Cab lights only used on 2d panels which load this differently
        End If

        ' Cleared before GetSceneForAttachpt_FSX because that call is where attach point entries
        ' are collected for this model.
        listAttachpt_Colors.Clear()
        ' After this call, n is the TRAN entry GetOffsets_XYZ reads the attach point offsets from,
        ' and i is passed on to MakeATTO_BGL_LIGHT.
        Dim sScen As String = GetSceneForAttachpt_FSX(model, n, i, byAMAP, bySCEN, byREFL)

        ' Only an empty scene string triggers the rebuild; any other value leaves byMdl_Adjusted
        ' as it was and is returned to the caller.
        If sScen = "" Then
            GetOffsets_XYZ(byTRAN, n, nAttachPt_X, nAttachPt_Y, nAttachPt_Z)
            MakeLight_9.makeLightASM(model, listSectionsAtt, 1)

            ' Only these three model types get their vertex colours adjusted.
            If (model.Type = TYPE_FLAG_APPROACH) Or (model.Type = TYPE_FLAG_OMNI) Or (model.Type = TYPE_FLAG_SPLIT) Then
                AdjustColor(model, byVERB)
            End If

            ' The ATTO chunk read from the input is discarded, and a new one is built for the
            ' light.
            byATTO = {}
            MakeATTO_BGL_LIGHT(model, byREFL, byATTO, i)

            ' The returned offset is the first byte of the MDLD payload; the copy in
            ' nHeaderEnd_Old lets the MDLD size be computed once every chunk has been appended.
            nHeaderEnd = MakeFSXHeader(byMdl_Adjusted, GuidFromFS9Format(model.Guid_Call), model.ElementName, byBBOX, byRADI, byCRAS)
            nHeaderEnd_Old = nHeaderEnd

            ' Each CopySection appends at nHeaderEnd and moves it past the copied chunk, so the
            ' order of these calls is the chunk order in the output.
            CopySection(byTEXT, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byMATE, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byINDE, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byVERB, byMdl_Adjusted, 0, nHeaderEnd)
        End If
        ' Uses the same condition as the block above, so both blocks run together and nHeaderEnd
        ' continues from where the header and geometry chunks ended.
        If sScen = "" Then
            CopySection(byTRAN, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byAMAP, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(bySCEN, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byVISL, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(bySGAL, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(bySGVL, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(bySGJC, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(bySGBR, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byLODT, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byANIB, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byPLAL, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byREFL, byMdl_Adjusted, 0, nHeaderEnd)
            CopySection(byATTO, byMdl_Adjusted, 0, nHeaderEnd)
            ' Writes the MDLD size into the 4 bytes just before its payload. For example, a
            ' payload running from 120 to 5120 writes 5000 at offset 116.
            CopyBytes(System.BitConverter.GetBytes(CInt(nHeaderEnd - nHeaderEnd_Old)), byMdl_Adjusted, 0, nHeaderEnd_Old - 4, 4)
            ' SHAM is built and appended after the MDLD size has been fixed, so it sits outside
            ' MDLD but inside RIFF.
            MakeShadow(model, bySHAM, 1)
            CopySection(bySHAM, byMdl_Adjusted, 0, nHeaderEnd)
            ' The RIFF size at offset 4 covers everything after its own size field, which is the
            ' total length minus 8.
            CopyBytes(System.BitConverter.GetBytes(CInt(nHeaderEnd - 8)), byMdl_Adjusted, 0, 4, 4)
        End If

        AdjustBaseModel = sScen

    End Function

    ''' <summary>
    ''' Writes the RIFF/MDLX header into byMdl, including the MDLH, MDLG, MDLN, SMAP and PARA chunks
    ''' and the CRAS, BBOX and RADI chunks taken from the input. It then writes the MDLD tag and
    ''' returns the offset just past MDLD's still-empty size field. The RIFF and MDLD sizes are left
    ''' for the caller to fill.
    ''' </summary>
    Friend Function MakeFSXHeader(ByRef byMdl() As Byte, ByVal sGuid As String, ByVal sName As String, ByRef byBBOX() As Byte, ByRef byRADI() As Byte, ByRef byCRAS() As Byte) As Integer
        Dim nHeaderEnd_Old As Integer, s As String, nHeaderEnd As Integer
        ' The RIFF size at offset 4 is skipped here, and nHeaderEnd starts at 8 so later writes
        ' append after it.
        s = "RIFF" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, 0, 4) : nHeaderEnd = 8
        ' MDLX is the RIFF form type, so it carries no size of its own.
        s = "MDLX" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        s = "MDLH" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        ' MDLH has an 8-byte payload made of the two values that follow.
        CopyBytes(System.BitConverter.GetBytes(CInt(8)), byMdl, 0, nHeaderEnd, 4)
        CopyBytes(System.BitConverter.GetBytes(CInt(123456)), byMdl, 0, nHeaderEnd, 4)
        CopyBytes(System.BitConverter.GetBytes(CSng(10)), byMdl, 0, nHeaderEnd, 4)       'FILE_VERSION? "10.000000"
        s = "MDLG" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        ' MDLG's 16-byte payload is the GUID.
        CopyBytes(System.BitConverter.GetBytes(CInt(16)), byMdl, 0, nHeaderEnd, 4)
        CopyBytes(MakeGuidFromString(sGuid).ToByteArray, byMdl, 0, nHeaderEnd, 16)     'GUID
        s = "MDLN" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        ' Reserves MDLN's size field; it is patched once the name's length is known.
        nHeaderEnd = nHeaderEnd + 4

        nHeaderEnd_Old = nHeaderEnd
        CopyBytes(GetBytesFromString_ASCII(sName), byMdl, 0, nHeaderEnd, sName.Length + 1)
        CopyBytes(System.BitConverter.GetBytes(CInt(nHeaderEnd - nHeaderEnd_Old)), byMdl, 0, nHeaderEnd_Old - 4, 4)

        s = "SMAP" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        CopyBytes(System.BitConverter.GetBytes(CInt(2)), byMdl, 0, nHeaderEnd, 6)       'Sim plane: 32, Sim car and FSX: 2
        s = "PARA" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        ' PARA is written with size 0 and no payload.
        CopyBytes(System.BitConverter.GetBytes(CInt(0)), byMdl, 0, nHeaderEnd, 4)

        '2/8/2013
        CopySection(byCRAS, byMdl, 0, nHeaderEnd)
        '2/8/2013
        CopySection(byBBOX, byMdl, 0, nHeaderEnd)

        ' CRAS, BBOX and RADI are copied whole from the input, in that order.
        CopySection(byRADI, byMdl, 0, nHeaderEnd)

        ' Only the MDLD tag is written; the value returned skips the 4-byte size so that the
        ' caller's chunks start right after it.
        s = "MDLD" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, nHeaderEnd, 4)
        MakeFSXHeader = nHeaderEnd + 4
    End Function

    '*****************************************
    '*****************************************

    Private Sub GetSections(ByRef byMdl() As Byte)
        'Collect the sections into ByteArrays from the FS9 file
        Dim nStart As Integer

        ' The header chunks and SHAM are looked up with a single tag, while the TEXT through ATTO
        ' lookups below also pass "MDLD".
        nStart = 0

        'Scan the input file and organize the sections into their subarrays
        CopySection(byMdl, byMDLH, "MDLH", 0)
        CopySection(byMdl, bySMAP, "SMAP", 0)
        CopySection(byMdl, byPARA, "PARA", 0)
        CopySection(byMdl, byBBOX, "BBOX", 0)
        CopySection(byMdl, byRADI, "RADI", 0)
        CopySection(byMdl, byCRAS, "CRAS", 0)

        'Make a list of sections in the proper order for the FS9 file output
        CopySection(byMdl, byTEXT, "TEXT", "MDLD", 0)
        CopySection(byMdl, byMATE, "MATE", "MDLD", 0)
        CopySection(byMdl, byINDE, "INDE", "MDLD", 0)
        CopySection(byMdl, byVERB, "VERB", "MDLD", 0)
        CopySection(byMdl, byANIB, "ANIB", "MDLD", 0)
        CopySection(byMdl, byTRAN, "TRAN", "MDLD", 0)
        CopySection(byMdl, byVISL, "VISL", "MDLD", 0)
        CopySection(byMdl, byAMAP, "AMAP", "MDLD", 0)
        CopySection(byMdl, bySCEN, "SCEN", "MDLD", 0)
        CopySection(byMdl, bySGAL, "SGAL", "MDLD", 0)
        CopySection(byMdl, bySGVL, "SGVL", "MDLD", 0)
        CopySection(byMdl, byLODT, "LODT", "MDLD", 0)
        CopySection(byMdl, bySGJC, "SGJC", "MDLD", 0)
        CopySection(byMdl, bySGBR, "SGBR", "MDLD", 0)
        CopySection(byMdl, byPLAL, "PLAL", "MDLD", 0)
        CopySection(byMdl, byREFL, "REFL", "MDLD", 0)
        CopySection(byMdl, byATTO, "ATTO", "MDLD", 0)
        CopySection(byMdl, bySHAM, "SHAM", 0)
    End Sub

    ''' <summary>
    ''' Appends one scene per attach point in listAttachpt_Colors. Each new scene gets its own copy
    ''' of TRAN matrix nTRAN, moved to the light's position, plus matching SCEN, AMAP, SGVL, SGAL,
    ''' SGJC, SGBR, REFL and ATTO entries. The first attach point reuses scene nSCEN instead of
    ''' appending. Returns True only when both indices are non-negative and MakeVISL succeeds.
    ''' </summary>
    Private Function Animate_FSX(ByRef model As Model, ByVal nSCEN As Integer, ByVal nTRAN As Integer) As Boolean
        'in nSCEN and nTRAN: they are the index of the indices that are to be copied.
        'Note SCEN and SGAl are skipped
        'The rest of the information, a lis of offsets for each animation, with the first column
        'being the number of the offset to be copied, and the second being the new value, which is 0.
        'regardless of what was input in listAttachpt_Colors(nSCEN_Attachpt) = "Attachpoint | [values]"
        Dim byAMAP_TMP(-1) As Byte, byTRAN_TMP(-1) As Byte
        Dim nAMAP_Offset As Integer
        Dim nTRAN_Offset As Integer
        Dim nTRAN_Attachpt, nSCEN_NumOffsets As Integer
        Dim sA() As String = {}
        Dim nSCEN_NumAnim As Integer
        Dim nSCEN_Index As Integer
        Dim nSCEN_End As Integer
        Dim sScene As String
        Dim nOffsets_Max As Integer
        Dim fX As Single, fY As Single, fZ As Single
        Dim nChildren As Integer
        Dim nSCEN_Current As Integer
        Dim nREFL_Offset As Integer, nREFL_Offset_Start As Integer

        Animate_FSX = False

        ' A negative scene or TRAN index leaves every array untouched and returns False.
        If (nSCEN >= 0) And (nTRAN >= 0) Then

            'Max number of columns == offsets
            nOffsets_Max = 0
            ' AMAP entries are 8 bytes long and start after the 8-byte chunk header. Each holds a
            ' 32-bit type followed by a matrix index, and the scan reads the low 16 bits of that
            ' index.
            nSCEN_Current = 8

            nSCEN_End = SectionEnd(byAMAP, 0)
            nAMAP_Offset = nSCEN_Current
            While (nAMAP_Offset + 7 <= nSCEN_End)
                If System.BitConverter.ToInt16(byAMAP, nAMAP_Offset + 4) > nOffsets_Max Then
                    nOffsets_Max = System.BitConverter.ToInt16(byAMAP, nAMAP_Offset + 4)
                End If
                nAMAP_Offset = nAMAP_Offset + 8
            End While

            ' The number of TRAN matrices in use is the highest index plus one. For example,
            ' indices 0, 1 and 2 give 3, so the first new matrix goes in slot 3 at offset 3*64+8 =
            ' 200.
            nSCEN_NumAnim = nOffsets_Max + 1

            ' Sizes TRAN for the existing matrices plus one 64-byte matrix per attach point. With
            ' 3 existing matrices and 2 attach points, the size becomes 320.
            CopyBytes(System.BitConverter.GetBytes(CInt((nSCEN_NumAnim + listAttachpt_Colors.Count) * 64)), byTRAN, 0, 4, 4)
            If MakeVISL(model) = True Then
                sScene = GetAttachPointName_Scen(model, byREFL, nSCEN)
                nSCEN_NumOffsets = sScene.Length
                '3/25/2014
                For nTRAN_Attachpt = 0 To listAttachpt_Colors.Count - 1

                    'Make the animations that position each animated component
                    nTRAN_Offset = nSCEN_NumAnim * 64 + 8
                    ' Duplicates matrix nTRAN into the next free slot; its translation is then
                    ' offset below.
                    CopyBytes(byTRAN, byTRAN, nTRAN * 64 + 8, nTRAN_Offset + 0, 64)
                    ' For PAPI and VASI, two attach points share one light position, so indices 0
                    ' and 1 use position 0, indices 2 and 3 use position 1, and so on.
                    nChildren = nTRAN_Attachpt
                    '4/1/2014
                    If (model.Type = TYPE_FLAG_PAPI) Or (model.Type = TYPE_FLAG_VASI) Then nChildren = nTRAN_Attachpt \ 2
                    ' Bytes 48, 52 and 56 are the translation row of the 4x4 float matrix. The
                    ' light position is added there with Y and Z swapped and Z negated.
                    If ParseLightPosn(model, nChildren, fX, fY, fZ) = True Then
                        CopyBytes(System.BitConverter.GetBytes(CSng(System.BitConverter.ToSingle(byTRAN, nTRAN_Offset + 48) + fX)), byTRAN, 0, nTRAN_Offset + 48, 4)
                        CopyBytes(System.BitConverter.GetBytes(CSng(System.BitConverter.ToSingle(byTRAN, nTRAN_Offset + 52) + -fZ)), byTRAN, 0, nTRAN_Offset + 52, 4)
                        CopyBytes(System.BitConverter.GetBytes(CSng(System.BitConverter.ToSingle(byTRAN, nTRAN_Offset + 56) + fY)), byTRAN, 0, nTRAN_Offset + 56, 4)
                    End If

                    'Modify REFL

                    'Add a scene to SCEN, so the light actually comes on indeed, as the svg file shows.
                    'This is the scene that is executed, not the one in REFL.
                    nSCEN_Index = System.BitConverter.ToInt32(bySCEN, 4) \ 8

                    ' The first attach point only points REFL's entry at offset 16 to scene nSCEN;
                    ' every later one appends a REFP chunk.
                    If nTRAN_Attachpt = 0 Then
                        CopyBytes(System.BitConverter.GetBytes(CInt(nSCEN)), byREFL, 0, 16, 4)
                    Else
                        ' The REFP chunk starts at the current end of REFL, which is its size plus
                        ' 8. It holds the scene index, the name's length including its terminator,
                        ' and then the name.
                        nREFL_Offset = System.BitConverter.ToInt32(byREFL, 4) + 8
                        nREFL_Offset_Start = nREFL_Offset
                        CopyBytes(GetBytesFromString_ASCII("REFP"), byREFL, 0, nREFL_Offset, 4)
                        nREFL_Offset = nREFL_Offset + 4
                        CopyBytes(System.BitConverter.GetBytes(nSCEN_Index), byREFL, 0, nREFL_Offset, 4)

                        ' Later names become the base name plus "_" and the attach point index,
                        ' for example "base_2".
                        sScene = sScene.Substring(0, nSCEN_NumOffsets) & "_" & nTRAN_Attachpt.ToString
                        nChildren = sScene.Length + 1

                        CopyBytes(System.BitConverter.GetBytes(nChildren), byREFL, 0, nREFL_Offset, 4)
                        CopyBytes(GetBytesFromString_ASCII(sScene), byREFL, 0, nREFL_Offset, -1)
                        CopyBytes(System.BitConverter.GetBytes(CInt(0)), byREFL, 0, nREFL_Offset, 1)

                        ' The REFP size and then the REFL size are patched from where the write
                        ' ended.
                        CopyBytes(System.BitConverter.GetBytes(CInt(nREFL_Offset - nREFL_Offset_Start - 8)), byREFL, 0, nREFL_Offset_Start + 4, 4)
                        CopyBytes(System.BitConverter.GetBytes(CInt(nREFL_Offset - 8)), byREFL, 0, 4, 4)

                        nSCEN_Index = nSCEN_Index + 1
                    End If

                    ' Entries of listAttachpt_Colors are "|"-separated, and field 0 names the
                    ' attach point for its ATTO entry.
                    sA = Split(listAttachpt_Colors.Item(nTRAN_Attachpt), "|")
                    MakeATTO(model, byATTO, sA(0), sScene, "")

                    'Make the SCEN section here
                    nChildren = System.BitConverter.ToInt32(byAMAP, 4)
                    ' The first attach point rewrites scene nSCEN's existing 8-byte entry; every
                    ' later one appends an entry at the current end of SCEN.
                    If nTRAN_Attachpt = 0 Then
                        nSCEN_Current = nSCEN * 8 + 8
                        CopyBytes(System.BitConverter.GetBytes(CInt(nSCEN_Index)), bySCEN, 0, nSCEN_Current + 0, 2)
                        nChildren = nChildren - 8
                    Else : nSCEN_Current = System.BitConverter.ToInt32(bySCEN, 4) + 8
                    End If

                    'children
                    CopyBytes(System.BitConverter.GetBytes(CInt(nChildren)), bySCEN, 0, nSCEN_Current + 4, 2)
                    'Sdad
                    CopyBytes(System.BitConverter.GetBytes(CInt(-1)), bySCEN, 0, nSCEN_Current + 0, 2)
                    ' The field at +2 links each scene to nSCEN_Index, and the last attach point
                    ' ends the chain with -1.
                    If nTRAN_Attachpt < listAttachpt_Colors.Count - 1 Then nChildren = nSCEN_Index Else nChildren = -1
                    'ssa
                    CopyBytes(System.BitConverter.GetBytes(CInt(nChildren)), bySCEN, 0, nSCEN_Current + 2, 2)
                    'name
                    CopyBytes(System.BitConverter.GetBytes(CInt(0)), bySCEN, 0, nSCEN_Current + 6, 2)
                    'length
                    CopyBytes(System.BitConverter.GetBytes(CInt(nSCEN_Current + 8 - 8)), bySCEN, 0, 4, 4)

                    'Make the AMAP section here
                    nAMAP_Offset = ((nSCEN_Current - 8) \ 8) * 8 + 8
                    ' The AMAP entry at the same index as the scene gets type 1 and the TRAN slot
                    ' filled above. Because the writes advance nAMAP_Offset, the size becomes the
                    ' end of that entry minus 8.
                    CopyBytes(System.BitConverter.GetBytes(CInt(1)), byAMAP, 0, nAMAP_Offset, 4)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nSCEN_NumAnim)), byAMAP, 0, nAMAP_Offset, 4)     '#4: Offset
                    CopyBytes(System.BitConverter.GetBytes(CInt(nAMAP_Offset - 8)), byAMAP, 0, 4, 4)

                    'Make the SGVL section here
                    nAMAP_Offset = ((nSCEN_Current - 8) \ 8) * 2 + 8
                    ' SGVL stores the attach point index as the scene's 2-byte visibility entry,
                    ' which refers to one of the VISC conditions MakeVISL appends. SGAL, SGJC and
                    ' SGBR get -1 at the same index.
                    CopyBytes(System.BitConverter.GetBytes(CInt(nTRAN_Attachpt)), bySGVL, 0, nAMAP_Offset + 0, 2)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nAMAP_Offset + 2 - 8)), bySGVL, 0, 4, 4)

                    'Make the SGAL section here
                    CopyBytes(System.BitConverter.GetBytes(CInt(-1)), bySGAL, 0, nAMAP_Offset + 0, 2)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nAMAP_Offset + 2 - 8)), bySGAL, 0, 4, 4)
                    'Make the SGJC section here
                    CopyBytes(System.BitConverter.GetBytes(CInt(-1)), bySGJC, 0, nAMAP_Offset + 0, 2)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nAMAP_Offset + 2 - 8)), bySGJC, 0, 4, 4)
                    'Make the SGBR section here
                    CopyBytes(System.BitConverter.GetBytes(CInt(-1)), bySGBR, 0, nAMAP_Offset + 0, 2)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nAMAP_Offset + 2 - 8)), bySGBR, 0, 4, 4)

                    ' Moves to the next TRAN slot, so each attach point owns its own matrix.
                    nSCEN_NumAnim = nSCEN_NumAnim + 1
                Next
                Animate_FSX = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Appends one XANI animation per attach point inside the XANL chunk of the RIFF nested at
    ''' offset 8 of ANIB. Afterwards it patches the sizes of XANL, of the nested RIFF and of ANIB
    ''' itself. Returns True only when an XANL chunk was found.
    ''' </summary>
    Private Function AddAnimations_FSX() As Boolean
        Dim nXANS_4 As Integer
        Dim nDOOR_OPEN As Integer
        Dim nStart As Integer
        Dim sA() As String
        Dim sSurface As String = ""
        Dim nXAPC As Integer, nXANK As Integer
        Dim nXANI As Integer
        Dim s As String
        Dim i As Integer
        Dim nXANL As Integer
        Dim nXANE As Integer

        nXANL = 0

        nStart = 8
        ' Nothing is changed unless ANIB's payload starts with a nested "RIFF" chunk.
        If GetStringFromBytes(byANIB, nStart, 4).Equals("RIFF") = True Then
            nXANE = nStart
            nDOOR_OPEN = SectionEnd(byANIB, nStart)
            nStart = nStart + 8

            ' XANH chunks are skipped; the first XANL ends the scan after the new animations are
            ' added, and any other tag stops the scan without changes.
            While nStart < nDOOR_OPEN
                If GetStringFromBytes(byANIB, nStart, 4).Equals("XANH") = True Then
                    nStart = nStart + SectionLength(byANIB, nStart)
                ElseIf GetStringFromBytes(byANIB, nStart, 4).Equals("XANL") = True Then
                    'Start is pointing at the right position
                    nXANL = nStart
                    ' Jumps to the end of the existing XANL content so that the new XANI chunks
                    ' are appended after it.
                    nStart = nStart + CInt(System.BitConverter.ToInt32(byANIB, nStart + 4) + 8)

                    ' Each XANI chunk holds 16 zero bytes, "Sim" and the name "Autoplay", followed
                    ' by an XAPC chunk, an XANS chunk and two XANK keys. Each size is written once
                    ' its end is known.
                    For i = 0 To listAttachpt_Colors.Count - 1
                        'Add an animation here for each visibility component
                        nXANI = nStart
                        CopyBytes(GetBytesFromString_ASCII("XANI"), byANIB, 0, nStart, 4)
                        nStart = nStart + 4
                        CopyBytes(System.BitConverter.GetBytes(CInt(0)), byANIB, 0, nStart + 0, 16)
                        CopyBytes(GetBytesFromString_ASCII("Sim"), byANIB, 0, nStart + 20, 4)
                        s = "Autoplay"
                        ' Moves past the 36-byte block that starts after XANI's size field, so the
                        ' name follows it.
                        nStart = nStart + 36
                        CopyBytes(GetBytesFromString_ASCII(s), byANIB, 0, nStart, s.Length + 1)
                        'BUG: XANI_len, which is trailing the UTF+8 -terminated name, screws up if the name is not the same as when copied .
                        CopyBytes(System.BitConverter.GetBytes(CSng(nStart - nXANI - 8)), byANIB, 0, nXANI + 8 + 16, 4)

                        'enclosure
                        nXAPC = nStart
                        ' XAPC carries the null-terminated expression string whose value drives
                        ' the animation.
                        CopyBytes(GetBytesFromString_ASCII("XAPC"), byANIB, 0, nStart, 4)
                        nStart = nStart + 4
                        sSurface = "(L:OnOff, number)"
                        CopyBytes(GetBytesFromString_ASCII(sSurface), byANIB, 0, nStart, sSurface.Length + 1)
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXAPC - 8)), byANIB, 0, nXAPC + 4, 4)

                        'array
                        nXANS_4 = nStart
                        ' XANS holds the value 2, the table index i and a float. Its size is
                        ' filled only after both keys have been written.
                        CopyBytes(GetBytesFromString_ASCII("XANS"), byANIB, 0, nStart, 4)
                        nStart = nStart + 4
                        CopyBytes(System.BitConverter.GetBytes(CInt(2)), byANIB, 0, nStart + 0, 4)
                        CopyBytes(System.BitConverter.GetBytes(CInt(i)), byANIB, 0, nStart + 4, 4)   'Table index
                        CopyBytes(System.BitConverter.GetBytes(CSng(1)), byANIB, 0, nStart + 8, 4)    'don't know.
                        nStart = nStart + 12

                        'Do the open position here
                        sA = Split(listAttachpt_Colors.Item(i), "|")
                        ' Fields 1 to 3 of the attach point entry are parsed as X, Y and Z. A
                        ' non-numeric field makes Single.Parse throw, and fewer than four fields
                        ' make sA(3) throw.
                        nXANK = nStart

                        CopyBytes(GetBytesFromString_ASCII("XANK"), byANIB, 0, nStart, 4)
                        nStart = nStart + 4
                        ' Each key is a 1-byte mode, 4 bytes of flags and three floats, so its
                        ' size works out to 1+4+12 = 17.
                        CopyBytes(System.BitConverter.GetBytes(CInt(3)), byANIB, 0, nStart + 0, 1)      'Array_Mode_Translational
                        CopyBytes(System.BitConverter.GetBytes(CInt(0)), byANIB, 0, nStart + 1, 4)      ' interp_flags=0 by default
                        nStart = nStart + 5
                        ' Stores the position in the same X, -Z, Y order that Animate_FSX uses for
                        ' matrix translations.
                        CopyBytes(System.BitConverter.GetBytes(Single.Parse(sA(1))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(-Single.Parse(sA(3))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(Single.Parse(sA(2))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANK - 8)), byANIB, 0, nXANK + 4, 4)
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANK - 8)), byANIB, 0, nXANS_4 + 8 + 8, 4)

                        'Do the closed position here
                        nXANK = nStart
                        ' The second key repeats the same position, with 1.0 written in place of
                        ' the first key's zero flags.
                        CopyBytes(GetBytesFromString_ASCII("XANK"), byANIB, 0, nStart, 4)
                        nStart = nStart + 4
                        CopyBytes(System.BitConverter.GetBytes(CInt(3)), byANIB, 0, nStart + 0, 1)  'array_mode = 3
                        CopyBytes(System.BitConverter.GetBytes(CSng(1)), byANIB, 0, nStart + 1, 4)  'interp_flags?
                        nStart = nStart + 5
                        '17.092 -0.025 12.494
                        'This just elongates the animation in the array
                        CopyBytes(System.BitConverter.GetBytes(Single.Parse(sA(1))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(-Single.Parse(sA(3))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(Single.Parse(sA(2))), byANIB, 0, nStart, 4)
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANK - 8)), byANIB, 0, nXANK + 4, 4)

                        'nXANS_4
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANS_4 - 8)), byANIB, 0, nXANS_4 + 4, 4)

                        'nXANI
                        CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANI - 8)), byANIB, 0, nXANI + 4, 4)
                    Next

                    ' The sizes are patched from the inside out: XANL, then the nested RIFF at
                    ' offset 12, then ANIB at offset 4.
                    CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANL - 8)), byANIB, 0, nXANL + 4, 4)
                    CopyBytes(System.BitConverter.GetBytes(CInt(nStart - nXANE - 8)), byANIB, 0, nXANE + 4, 4)        'XANH
                    CopyBytes(System.BitConverter.GetBytes(CInt(nStart - 8)), byANIB, 0, 4, 4)  'RIFF

                    ' Only the first XANL is extended.
                    Exit While
                Else : Exit While
                End If
            End While
        End If

        ' nXANL stays 0 when ANIB has no nested RIFF or when no XANL precedes the first unexpected
        ' tag.
        Return nXANL > 0
    End Function

    ''' <summary>
    ''' Appends eight VISC condition chunks to VISL, creating VISL first if it is empty. Existing
    ''' children are walked to check that they are VISC, VISS, VINC or VINS. Any other tag shows a
    ''' message and returns False without appending anything. Every successful call appends eight
    ''' more.
    ''' </summary>
    Private Function MakeVISL(ByRef model As Model) As Boolean

        'new 3/27/2014
        Dim nVISL_Last As Integer

        Dim listA As New List(Of String)
        Dim nLast As Integer, nVISL_Current As Integer, sVISL As String, i As Integer, n As Integer

        ' An empty VISL gets a bare header with size 0 before its first children are appended.
        If byVISL.Length = 0 Then
            sVISL = "VISL" : CopyBytes(GetBytesFromString_ASCII(sVISL), byVISL, 0, nVISL_Current, 4)
            CopyBytes(System.BitConverter.GetBytes(CInt(0)), byVISL, 0, 4, 4)
            nVISL_Current = 8
        Else
            ' The walk steps over each child by its size plus 8, counting children in i; that
            ' count is reset before the append.
            nLast = SectionEnd(byVISL, 0)
            nVISL_Current = 8
            While (nVISL_Current < nLast)
                If GetStringFromBytes(byVISL, nVISL_Current, 4).Equals("VISC") Or GetStringFromBytes(byVISL, nVISL_Current, 4).Equals("VISS") _
                    Or GetStringFromBytes(byVISL, nVISL_Current, 4).Equals("VINC") Or GetStringFromBytes(byVISL, nVISL_Current, 4).Equals("VINS") Then
                    i = i + 1
                    nVISL_Current = nVISL_Current + CInt(System.BitConverter.ToInt32(byVISL, nVISL_Current + 4) + 8)
                Else
                    ' An unknown child tag sets i to -1, which both skips the append and makes the
                    ' function return False.
                    MsgBox("Internal error making VISL")
                    i = -1
                    Exit While
                End If
            End While
        End If

        nVISL_Last = nVISL_Current
        If i >= 0 Then
            'Bogus adjustment for 2nd and third nVisl_Current
            '3/25/2014
            'hmmm... for them to develop from mesh/mdlg/hold#0 they must animate in the appropriate order... hmmm.
            '10/29/2014 - add bug test for compact MDL's
            i = 1
            ' i doubles on each pass, so the eight conditions test bit values 0x01, 0x02, 0x04 and
            ' so on up to 0x80.
            For n = 0 To 7      'VISL_Children
                nVISL_Last = nVISL_Current
                sVISL = "VISC" : CopyBytes(GetBytesFromString_ASCII(sVISL), byVISL, 0, nVISL_Current, 4)
                nVISL_Current = nVISL_Current + 4
                sVISL = "(A:VELOCITY BODY Z, number) near 0x" & i.ToString("x2") & " & "
                CopyBytes(GetBytesFromString_ASCII(sVISL), byVISL, 0, nVISL_Current, -1)
                i = i + i
                CopyBytes(System.BitConverter.GetBytes(CInt(nVISL_Current - nVISL_Last - 8)), byVISL, 0, nVISL_Last + 4, 4)
                nVISL_Last = nVISL_Current
            Next
            ' The VISL size is rewritten to cover both the existing children and the new ones.
            CopyBytes(System.BitConverter.GetBytes(CInt(nVISL_Current - 8)), byVISL, 0, 4, 4)
        End If

        ' After a successful append i is 256, so only the unknown-tag path yields False.
        MakeVISL = i >= 0

    End Function

End Module
