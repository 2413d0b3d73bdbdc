' Assembles light models as byte arrays made of tagged sections. Each section is a four-character
' tag, a four-byte data length and the data. The Make_ builders write each section into its
' module-level buffer, and the entry points then append the buffers to byLight in a fixed order.
' MakeLight_Att_9 and MakeLight_Att_X build a whole model in two layouts, while AddAttached_X
' splits an existing _X model into its sections, extends them with the lights and writes it back.
' All three store the shared model field first and take the lights from
' Common.listAttachpt_Colors, which makeLightASM refills. Every length slot is reserved before its
' data and filled after it, and errors come back as a message string, empty on success.
Option Strict On
Option Explicit On

Module MakeLight_Att
    Private Const INCREMENTS As Integer = 25
    Private Const COUNT_LOD As Integer = 50

    Private iTEXT_Base, iTEXT_DayGlo As Integer
    Private iMATL_Lens As Integer
    Private iTEXT_Wigwag, iTEXT_Wigwag_On, iMATL_Wigwag As Integer
    ''' <summary>
    ''' fFSVer selects the GetRadius branch and is what MakeLight_Att_9 passes to Make_VERT;
    ''' fFSVer_Mdl equal to 4 switches Make_MATE_X to the MAT3 tag and Make_INDE to four-byte IND3
    ''' indices.
    ''' </summary>
    Private fFSVer, fFSVer_Mdl As Integer
    ''' <summary>
    ''' Set only by GetRadius in its range branch, to the rounded radius.
    ''' </summary>
    Private nInc_LOD As Integer
    ''' <summary>
    ''' Model being built, shared by every builder; each public entry point stores its argument here
    ''' before calling any Make_ routine, since those read this field rather than taking the model
    ''' as a parameter.
    ''' </summary>
    Dim model As Common.Model

    Private byGetTexture(-1), byBBOX(-1) As Byte

    Private byRADI(-1) As Byte
    Private byCRAS(-1) As Byte
    Private byTEXT(-1) As Byte
    ''' <summary>
    ''' Section buffers: each Make_ or InitSG call writes its section from offset 0 and the entry
    ''' points append them to byLight; AddAttached_X instead fills most of them from an existing
    ''' model through GetSections and then extends them in place.
    ''' </summary>
    Private byMATE(-1), byVERT(-1), byBGL(-1), byVISL(-1), byTRAN(-1) As Byte
    Private bySCEN(-1), byINDE(-1), byVERB(-1), byLODT(-1), byAMAP(-1) As Byte
    Private byANIB(-1), byANIP(-1), byANIC(-1), byREFL(-1), byATTA(-1), byATTO(-1) As Byte
    Private bySGAL(-1), bySGVL(-1), bySGJC(-1), bySGBR(-1), bySHAD(-1), bySHAM(-1) As Byte
    Private aINDE() As Integer = {0, 1, 2, 1, 0, 3,
                                  4, 5, 6, 5, 4, 7,
                                  8, 9, 10, 9, 8, 11}
    ''' <summary>
    ''' LOD values in the order Make_VERT emits vertex blocks, from the start value down to 1;
    ''' Make_INDE repeats the index pattern once per entry and Make_LODT walks the list backwards,
    ''' so its count has to match the vertex blocks.
    ''' </summary>
    Private listLOD As New List(Of Integer)
    ''' <summary>
    ''' Size reached after each LOD step of Make_VERT.
    ''' </summary>
    Private listSize As New List(Of Single)
    ''' <summary>
    ''' Scene count for the _X layout, set by MakeLight_Att_X to 2 plus the number of lights; InitSG
    ''' and Make_AMAP read it, so it must be set before they run.
    ''' </summary>
    Private nScenes As Integer = 0

    ''' <summary>
    ''' Builds the _9 layout: a header with bounding box and radius, then TEXT, MATE, VERT and BGL,
    ''' and after them the animation sections and the shadow. bBasic skips Adjust_BGL; otherwise the
    ''' parameter count that Adjust_BGL returns must be positive to continue. Returns an error
    ''' message, or an empty string when the model was assembled.
    ''' </summary>
    Friend Function MakeLight_Att_9(ByRef model_ As Common.Model, ByRef byLight As Byte(), _
     bBasic As Boolean) As String
        Dim iListColor, iBase, iOffset, iSCEN As Integer
        Dim listLOD_Colors_Base As New List(Of String)
        Dim listLOD_Colors As New List(Of String)
        Dim iSectionIndex As Integer
        Dim errors As String = ""

        ' Every helper reads the module field, so it is set before any section is built.
        model = model_

        ' BBOX must exist before GetRadius runs, because the radius can be derived from its six
        ' values.
        Make_BBOX(0)
        ' iBase is where section data starts after the header; its length slot at iBase - 4 is
        ' filled once all the sections below have been appended.
        iBase = MakeModel_9.MakeFS9Header(byLight, GetRadius(), model, True, byBBOX)
        iOffset = iBase

        Make_TEXT_9()
        Files_Binary.CopySection(byTEXT, byLight, 0, iOffset)

        Make_MATE_9()
        Files_Binary.CopySection(byMATE, byLight, 0, iOffset)

        ' Only a missing color stops the build here; byLight then keeps the header, TEXT and MATE,
        ' and nothing further is appended.
        errors = Make_VERT(fFSVer) 'VERT
        If errors = "" Then
            Files_Binary.CopySection(byVERT, byLight, 0, iOffset)

            ' Refills the light list that Make_SCEN_9 and Make_TRAN_9 read below; Adjust_BGL
            ' clears it and refills it again with its own mode.
            Common.listAttachpt_Colors.Clear()
            MakeLight_9.makeLightASM(model, listLOD_Colors_Base, 0)
            Make_BGL() 'BGL
            ' With bBasic the BGL block stays as Make_BGL left it, and iListColor is -1; bBasic
            ' alone satisfies the test below.
            If bBasic Then
                iListColor = -1
            Else
                iListColor = Adjust_BGL()
            End If

            If bBasic Or iListColor > 0 Then
                ' Turns the parameter count into a position by adding the offset where BGL is
                ' about to start; in the basic case this gives iOffset - 1. The result is only
                ' passed on to Animate_FS9.
                iListColor += iOffset
                Files_Binary.CopySection(byBGL, byLight, 0, iOffset)


                ' Make_SCEN_9 returns the total scene count through iSCEN, which then sizes ANIC;
                ' Make_TRAN_9 receives it but writes one light transform regardless.
                Make_SCEN_9(iSCEN)
                Make_ANIC(iSCEN)
                Make_TRAN_9(iSCEN)
                ' ATTO starts empty and is appended below only when it holds bytes after
                ' Animate_FS9.
                byATTO = {}
                Make_ATTA()

                ' An ANIP section with a zero length, handed to Animate_FS9 together with the
                ' other animation buffers.
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ANIP"), _
                 byANIP, 0, 0, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(0), byANIP, 0, 4, 4)

                ' When effects are overridden, Animate_FS9 gets the section buffers and the
                ' adjusted BGL position, and a False result becomes 0, which aborts with an error;
                ' otherwise the sections go out as built.
                If Common.bOverride_Effects Then
                    iSectionIndex = _
                     If(MakeModel_9.Animate_FS9(model, 2, 2, _
                      iListColor, iOffset, _
                      byTRAN, byANIC, bySCEN, byANIP, byATTA, byATTO), 1, 0)
                Else
                    iSectionIndex = 1
                End If

                ' Order of appending after BGL: TRAN, ANIP, ANIC, SCEN, ATTA, then ATTO only when
                ' it is not empty.
                If iSectionIndex <> 0 Then
                    Files_Binary.CopySection(byTRAN, byLight, 0, iOffset)
                    Files_Binary.CopySection(byANIP, byLight, 0, iOffset)
                    Files_Binary.CopySection(byANIC, byLight, 0, iOffset)
                    Files_Binary.CopySection(bySCEN, byLight, 0, iOffset)
                    Files_Binary.CopySection(byATTA, byLight, 0, iOffset)

                    If byATTO.Length > 0 Then
                        Files_Binary.CopySection(byATTO, byLight, 0, iOffset)
                    End If

                    ' Length of all section data after the header, written into the slot just
                    ' before iBase.
                    Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iBase), byLight, 0, iBase - 4, 4)

                    ' The shadow follows the counted data, so it lies outside the length at iBase
                    ' - 4 but inside the whole-file length at offset 4, which leaves out only the
                    ' first eight bytes.
                    MakeModels.MakeShadow(model, bySHAD, 0)
                    Files_Binary.CopySection(bySHAD, byLight, 0, iOffset)
                    Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byLight, 0, 4, 4)
                Else
                    errors = "Unable to add animations to .mdl file"
                End If
            ElseIf iListColor < 0 Then
                errors = "Unable to assemble the light code for .mdl file"
            End If
        End If
        Return errors
    End Function

#Region "Subs Used By Both FS9 And FSX"
    ''' <summary>
    ''' Returns the header radius in one of two ways. With fFSVer 4 or more it is six times
    ''' Range_NM, or 60 when the range is 0, and the same value is stored in nInc_LOD. Otherwise it
    ''' reads the six floats of byBBOX at offsets 8 to 28, takes the largest magnitude m and returns
    ''' m times the square root of 2, rounded. For the default box the values are -100, 0, -100,
    ''' 100, 200, 100, so m is 200 and the radius is 283.
    ''' </summary>
    Private Function GetRadius() As Integer
        Dim iOffset As Integer
        Dim fRadius As Single = 0

        If fFSVer >= 4 Then
            If model.Range_NM = 0 Then
                fRadius = 60
            Else
                ' CInt rounds before the value is stored as Single, so a range of 2.26 gives 14
                ' rather than 13.56.
                fRadius = CInt(model.Range_NM * 6)
            End If
            nInc_LOD = CInt(fRadius)
        Else
            For iOffset = 8 To 28 Step 4
                fRadius = Math.Max(fRadius, Math.Abs(BitConverter.ToSingle(byBBOX, iOffset)))
            Next
            fRadius = CSng(Math.Sqrt(2 * fRadius * fRadius))
        End If

        Return CInt(fRadius)
    End Function

    ''' <summary>
    ''' Builds TEXT for the _9 layout: a two-byte opening code, a two-byte texture count patched at
    ''' the end, and a zero dword. Then come 80-byte entries, each four 4-byte values and a 64-byte
    ''' file name, and finally a two-byte closing code. With the LOD override there are two entries,
    ''' the second with the _LM name and a different first value, giving a data length of 170;
    ''' without it only the frame is written and the length is 10.
    ''' </summary>
    Private Sub Make_TEXT_9()
        Dim iOffset_Count, iOffset, iTextures As Integer
        Dim sTexture As String
        Dim iColor As Integer

        iTextures = 0

        'Record TEXT
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("TEXT"), byTEXT, 0, 0, 4)
        iOffset = 8
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HB7S)), byTEXT, iOffset, 2) 'TEXT
        ' Each CopyBytes call given a variable offset advances it past the bytes written, so the
        ' count slot is remembered here and skipped with the += 2 below.
        iOffset_Count = iOffset
        iOffset += 2

        'header ends with a null dword
        Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byTEXT, iOffset, 4)

        If Common.bOverride_LOD Then
            For iColor = 0 To 1
                sTexture = "Lights_Calnonex" 'Lights_colors.bmp
                If iColor = 1 Then
                    sTexture += "_LM" 'texture for LOD
                    Files_Binary.CopyBytes(BitConverter.GetBytes(&H100I), byTEXT, iOffset, 4)
                Else
                    Files_Binary.CopyBytes(BitConverter.GetBytes(6I), byTEXT, iOffset, 4)
                End If
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1I), byTEXT, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byTEXT, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(10.0F), byTEXT, iOffset, 4)

                '64 name
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sTexture & ".bmp"), byTEXT, iOffset, 64)

                iTextures += 1
            Next
        End If

        'CLoseout TEXT
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byTEXT, iOffset, 2)
        ' The count goes into the reserved slot now that the loop has run.
        Files_Binary.CopyBytes(BitConverter.GetBytes(iTextures), byTEXT, iOffset_Count, 2)

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byTEXT, 4, 4)
    End Sub

    ''' <summary>
    ''' Same frame as Make_TEXT_9 with a different opening code. With the LOD override it adds one
    ''' material of 17 floats, four groups of four values each ending in 1, plus a final 0, giving a
    ''' data length of 78; without it the length is 10.
    ''' </summary>
    Private Sub Make_MATE_9()
        Dim iOffset_Count, iOffset, nMats As Integer

        'Record MATE
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MATE"), byMATE, 0, 0, 4)
        iOffset = 8
        nMats = 0

        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HB6S)), byMATE, iOffset, 2) 'MATE
        iOffset_Count = iOffset
        iOffset += 2

        'header ends with a null dword
        Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)

        If Common.bOverride_LOD Then
            For iFace As Integer = 0 To 2 'only 3 = 1 per side
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.5)), byMATE, iOffset, 4)
            Next
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            For iFace As Integer = 0 To 2 'only 3 = 1 per side
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.5)), byMATE, iOffset, 4)
            Next
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            For iFace As Integer = 0 To 2 'only 3 = 1 per side
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0)), byMATE, iOffset, 4)
            Next
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            For iFace As Integer = 0 To 2 'only 3 = 1 per side
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0)), byMATE, iOffset, 4)
            Next
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0)), byMATE, iOffset, 4)
            nMats += 1
        End If

        'This was determined by experiment
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byMATE, iOffset, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(nMats), byMATE, iOffset_Count, 2)

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byMATE, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes a fixed BGL block: an opening code with a four-byte size after it, two more codes,
    ''' then a three-code group. The size slot at offset 10 is filled once iOffset reaches 18 and
    ''' receives 10, the distance from the slot to the end of the codes plus 2. The final data
    ''' length is 16.
    ''' </summary>
    Private Sub Make_BGL()
        Dim iOffset_Start, iOffset As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("BGL "), byBGL, 0, 0, 4)
        iOffset = 8

        'write everything out later - can't write till you know the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H8AS)), byBGL, iOffset, 2) '0x9999
        iOffset_Start = iOffset
        iOffset += 4

        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HBDS)), byBGL, iOffset, 2) '0x99bd end of header?
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byBGL, iOffset, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(CInt(iOffset - iOffset_Start + 2)), byBGL, iOffset_Start, 4)

        'group 0 - AllowablePasses/BreakLabel thing?
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HC4S)), byBGL, iOffset, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(0), byBGL, iOffset, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byBGL, iOffset, 2)

        'Record BGL
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byBGL, 4, 4)
    End Sub

    ''' <summary>
    ''' Generates assembler source for the light, compiles it through a temporary file and splices
    ''' the compiled bytes into byBGL with MakeModel_9.AddBGLSection. It then appends the same
    ''' three-code group that Make_BGL ends with. It returns the iParams value that AddBGLSection
    ''' reports, or -1 when writing, compiling or reading back fails; any compiler message is shown
    ''' to the user.
    ''' </summary>
    Private Function Adjust_BGL() As Integer
        Dim iBGL, iSection, iParams, iListColor, iOffset As Integer

        Dim bglAllowablePasses_Orig As New List(Of String)
        Dim listLOD_Colors_Base As New List(Of String)       'Have Colors for the number of bulbs
        Dim aBGL As Byte()
        Dim errors As String = ""
        Dim listParams_Section As New List(Of Integer)

        aBGL = {}

        ' Scanned before the splice; the result and the parameter list are both passed to
        ' AddBGLSection.
        iBGL = MakeModel_9.ScanBGLSection(model, byBGL, listParams_Section)

        ' Reset before makeLightASM runs; Make_TRAN_9 later writes whatever values these hold as
        ' the translation of its second matrix.
        Common.nAttachPt_X = 0
        Common.nAttachPt_Y = 0
        Common.nAttachPt_Z = 0

        'Get light colors & AllowablePasses
        If Not Common.bOverride_Effects And Not Common.bOverride_LOD Then
            iListColor = 1
        Else
            iListColor = -1
        End If
        Common.listAttachpt_Colors.Clear()
        MakeLight_9.makeLightASM(model, listLOD_Colors_Base, iListColor)

        'start with params needed for all passes
        bglAllowablePasses_Orig.AddRange(MakeLight_9.LocalVars(model, -1))
        bglAllowablePasses_Orig.Add("    LOCAL_BASE_32 flagOnOff" & vbCrLf & _
                "    SETWRD 2, 0") '0

        If model.Effect <> "" Then
            ' One extra SETWRD per additional light, at byte offsets 4 apart after 2: with three
            ' lights the added lines are SETWRD 6, 0 and SETWRD 10, 0.
            For iSection = 1 To Common.listAttachpt_Colors.Count - 1
                bglAllowablePasses_Orig.Add("    SETWRD " & (iSection * 4 + 2).ToString & ", 0") '0
            Next
        End If

        bglAllowablePasses_Orig.Add("    VAR_BASE_32 0") '32 bits set to 0
        If model.PCL Then
            bglAllowablePasses_Orig.AddRange(MakeLight_9.MakePCL_9(model))
        End If

        bglAllowablePasses_Orig.Add(vbCrLf & "drawBGLLight label word")
        bglAllowablePasses_Orig.AddRange(listLOD_Colors_Base)

        'run through assembler
        If Files_Text.WriteTextFile_List("temp.asm", bglAllowablePasses_Orig) AndAlso _
         Files_Binary.CompileASM("temp.asm", errors) AndAlso _
         Files_Binary.ReadDataFile("temp.mdl", aBGL, 0L, -1, True) > 0 Then
            ' AddBGLSection receives byBGL, the source lines and the compiled bytes, reports
            ' iParams by reference, and returns the offset where the closing group is written.
            iOffset = MakeModel_9.AddBGLSection(model, byBGL, byBGL, _
             bglAllowablePasses_Orig, 0, iBGL, _
                aBGL, listParams_Section, iParams)

            ' Closes the spliced block with the same three codes Make_BGL writes, then rewrites
            ' the BGL data length.
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HC4S)), byBGL, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byBGL, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byBGL, iOffset, 2)

            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byBGL, 4, 4)
        Else
            If errors <> "" Then
                My.Forms.MsgBox_List.MultiLineMsg(errors, "", "Errors/Compiler Output")
            End If
            ' A negative result makes MakeLight_Att_9 report that the light code could not be
            ' assembled.
            iParams = -1
        End If
        Return iParams
    End Function

    ''' <summary>
    ''' Writes 4x4 float matrices of 64 bytes each. The first, at offset 8, is an identity. The
    ''' second, at offset 72, exchanges the second and third axes and takes its translation from the
    ''' Common attach point. After them comes a single matrix for light entry 0, whatever the number
    ''' of lights.
    ''' </summary>
    Private Sub Make_TRAN_9(nScenes As Integer)
        Dim iOffset, nColors As Integer
        Dim sColors() As String
        Dim iColor As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("TRAN"), byTRAN, 0, 0, 4)

        Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byTRAN, 0, 8, 128)

        iOffset = 8
        ' Byte offsets 0, 0x14, 0x28 and 0x3C are elements 0, 5, 10 and 15, the diagonal, so this
        ' first matrix is the identity.
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H14, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H28, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)
        iOffset += &H40

        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H0, 4)
        ' Element 6 (0x18) is -1 and element 9 (0x24) is 1, so the second and third axes trade
        ' places with one sign flipped.
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1.0F), byTRAN, 0, iOffset + &H18, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H24, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)

        ' Elements 12 to 14 hold the translation; Z is stored before Y, in step with the axis
        ' exchange above.
        Files_Binary.CopyBytes(BitConverter.GetBytes(Common.nAttachPt_X), byTRAN, 0, iOffset + &H30, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(Common.nAttachPt_Z), byTRAN, 0, iOffset + &H34, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(Common.nAttachPt_Y), byTRAN, 0, iOffset + &H38, 4)
        iOffset += &H40

        nColors = 1
        For iColor = 0 To nColors - 1
            ' Starts from a copy of the second matrix, bytes 72 onward, then rewrites the same
            ' four elements and replaces the translation.
            Files_Binary.CopyBytes(byTRAN, byTRAN, 72, iOffset + 0, 64)

            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + 0, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-1.0F), byTRAN, 0, iOffset + &H18, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H24, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)

            ' Each light entry is pipe-separated, with fields 1 to 3 as offsets; this layout
            ' negates the middle one, whereas Make_TRAN_X negates the third.
            sColors = Split(Common.listAttachpt_Colors(iColor), "|")
            Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(1))), byTRAN, 0, iOffset + &H30, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-Single.Parse(sColors(2))), byTRAN, 0, iOffset + &H34, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(3))), byTRAN, 0, iOffset + &H38, 4)

            iOffset += &H40
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byTRAN, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Builds SCEN for the _9 layout: a two-byte count, then 12-byte records of scene index, two
    ''' link fields, the value 6 and a four-byte computed value. The count is the number of lights
    ''' under the LOD override, otherwise one, plus two, and it is returned through nScenes. Scenes
    ''' 0 and 1 link forward through the first field and later scenes through the second, and the
    ''' last record's links become -1. With three scenes the records are (0,1,-1,6,-28),
    ''' (1,2,-1,6,-34) and (2,-1,-1,6,-40).
    ''' </summary>
    Private Sub Make_SCEN_9(ByRef nScenes As Integer)
        Dim iOffset, iScene As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("SCEN"), bySCEN, 0, 0, 4)
        iOffset = 8

        If Common.bOverride_LOD Then
            nScenes = Common.listAttachpt_Colors.Count
        Else
            nScenes = 1
        End If

        nScenes += 2

        ' Two-byte fields take the low two bytes of what GetBytes returns, here and below, so -1
        ' is stored as two bytes of all ones.
        Files_Binary.CopyBytes(BitConverter.GetBytes(nScenes), bySCEN, 0, iOffset, 2)
        For iScene = 0 To nScenes - 1
            'iScene | iX | iY | iFlags(0=separate;1=child)
            '0,   -1,  2,  6,
            '1,   2,  3,  6,
            '2,  3,  -1,  6,
            Files_Binary.CopyBytes(BitConverter.GetBytes(iScene), bySCEN, 0, iOffset, 2)
            If iScene < 2 Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(iScene + 1), bySCEN, 0, iOffset, 2)
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset, 2)
            Else
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset, 2)
                Files_Binary.CopyBytes(BitConverter.GetBytes(iScene + 1), bySCEN, 0, iOffset, 2)
            End If
            Files_Binary.CopyBytes(BitConverter.GetBytes(6), bySCEN, 0, iOffset, 2)
            ' Minus the bytes from the data start to this field, less six per remaining scene; the
            ' value falls by 6 from one record to the next.
            Files_Binary.CopyBytes(BitConverter.GetBytes(0 - (iOffset - 8) - (nScenes - iScene) * 6), bySCEN, 0, iOffset, 4)
        Next

        ' iOffset - 12 is the start of the last record, so +2 and +4 are its two link fields.
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 12 + 2, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 12 + 4, 2)

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), bySCEN, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' One 6-byte entry per scene, a fixed code followed by the scene index twice; nScenes is the
    ''' total that Make_SCEN_9 reported.
    ''' </summary>
    Private Sub Make_ANIC(nScenes As Integer)
        Dim iOffset As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ANIC"), byANIC, 0, 0, 4)
        iOffset = 8
        For iScene = 0 To nScenes - 1
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HC6S)), byANIC, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(iScene), byANIC, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(iScene), byANIC, 0, iOffset, 2)
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byANIC, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes one attach point: a four-byte count, then a two-byte value of 2 plus the point's
    ''' index, a two-byte 4, the name, and an explicit zero byte after it.
    ''' </summary>
    Private Sub Make_ATTA()
        Dim iOffset As Integer
        Dim sAttPt As String
        Dim nAttPts As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ATTA"), byATTA, 0, 0, 4)
        iOffset = 8
        sAttPt = "attachpt_Light"

        nAttPts = 1
        Files_Binary.CopyBytes(BitConverter.GetBytes(nAttPts), byATTA, 0, iOffset, 4)
        For iAttPt As Integer = 0 To nAttPts - 1
            Files_Binary.CopyBytes(BitConverter.GetBytes(2 + iAttPt), byATTA, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(4), byATTA, 0, iOffset, 2)
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sAttPt), byATTA, 0, iOffset, -1)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byATTA, 0, iOffset, 1)
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byATTA, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes BBOX as six floats: -s, 0, -s, s, 2s, s, where s is Size_Max under the LOD override
    ''' and 100 otherwise. The second and fifth values therefore run from 0 to 2s, while the others
    ''' are symmetric about zero.
    ''' </summary>
    Private Sub Make_BBOX(fFSVer As Integer)
        Dim fSize As Single

        If Common.bOverride_LOD Then
            fSize = model.Size_Max
        Else
            fSize = 100
        End If

        'Record BBOX
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("BBOX"), byBBOX, 0, 0, 4)
        ' The length is fixed at 24: six four-byte values.
        Files_Binary.CopyBytes(BitConverter.GetBytes(24), byBBOX, 0, 4, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-fSize), byBBOX, 8, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(0), byBBOX, 12, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-fSize), byBBOX, 16, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(fSize), byBBOX, 20, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(fSize * 2), byBBOX, 24, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(fSize), byBBOX, 28, 4)
    End Sub

    ''' <summary>
    ''' Builds the vertices for every LOD and light under the LOD override, starting from Size_Min
    ''' with an nLOD of 600 when fFSVer is 0 and 100 otherwise. Each pass writes 12 vertices per
    ''' light at the current size and records nLOD in listLOD. It then lowers nLOD until the size
    ''' target grows by at least a tenth. A light whose color is not in Common.listColor ends the
    ''' build and its message is returned. Without the override no vertices are written; with fFSVer
    ''' 0 the data gets the same code, count and zero-dword frame as TEXT.
    ''' </summary>
    Private Function Make_VERT(fFSVer As Integer) As String
        Dim iOffset_Count As Integer
        Dim nLOD, iOffset, iColor, iListColor As Integer
        Dim fInc, fSize As Single
        Dim nVerts As Integer
        Dim sColors() As String
        Dim sErr As String = ""

        nVerts = 0
        listLOD.Clear()

        'Record VERT
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("VERT"), byVERT, 0, 0, 12)
        iOffset = 8

        If fFSVer = 0 Then
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&HB5S)), byVERT, iOffset, 2)
            iOffset_Count = iOffset
            iOffset += 2
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byVERT, iOffset, 4)
        End If

        If Common.bOverride_LOD Then
            fSize = model.Size_Min
            listSize.Clear()
            If fFSVer = 0 Then
                nLOD = 600
            Else
                nLOD = 100
            End If

            Do While nLOD > 0
                For iColor = 0 To Common.listAttachpt_Colors.Count - 1
                    sColors = Split(Common.listAttachpt_Colors(iColor), "|")
                    ' BinarySearch finds names only when Common.listColor is sorted in the
                    ' Compare_Color order; a negative result means the color was not found.
                    iListColor = Common.listColor.BinarySearch(New Common.Color(sColors(0)), New Common.Compare_Color())
                    If iListColor >= 0 Then
                        AddVertices(fSize, iOffset, iListColor)
                        ' Grows by one per AddVertices call, and that call writes 12 vertices;
                        ' with fFSVer 0 this is the value placed in the count slot.
                        nVerts += 1
                    Else
                        sErr = "Color """ & sColors(0) & """ called for in " & model.ElementName & " not available."
                        ' Exit For leaves only the color loop; the check below then leaves the LOD
                        ' loop, and the partly written VERT is closed and returned with the
                        ' message.
                        Exit For
                    End If
                Next

                If sErr <> "" Then
                    Exit Do
                End If

                ' Recorded after the vertices, so listLOD has one entry per LOD block written.
                listLOD.Add(nLOD)
                fInc = 0
                ' The size grows by at least a tenth, and always grows, so a Size_Min of zero still
                ' lowers nLOD.
                Do While fInc < fSize * 0.1F Or fInc = 0
                    nLOD -= 1
                    ' When nLOD reaches 1 the size jumps to Size_Max. The outer loop then runs one
                    ' more pass at Size_Max, records 1, and stops once nLOD drops to 0, so the
                    ' last listLOD entry is always 1 when no color is missing.
                    If nLOD <= 1 Then
                        fInc = model.Size_Max - fSize
                        Exit Do
                    End If
                    ' The target for the current nLOD is Size_Min plus (100 - nLOD) percent of the
                    ' range, and fInc is how far it lies above the current size. With Size_Min 1
                    ' and Size_Max 21 each step adds 0.2, so nLOD falls by one per LOD until the
                    ' size passes 2, then by two. From a start of 600, (100 - nLOD) is negative
                    ' and the target lies below the size, so nLOD keeps falling until it is under
                    ' 100.
                    fInc = (model.Size_Max - model.Size_Min) * (100 - nLOD) / 100 + model.Size_Min - fSize
                Loop
                fSize += fInc
                listSize.Add(fSize)
            Loop
        End If

        If fFSVer = 0 Then
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(&H22S)), byVERT, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(nVerts), byVERT, iOffset_Count, 2)
        End If

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byVERT, 4, 4)
        Return sErr
    End Function

    ''' <summary>
    ''' Writes three squares of side 2 × nSize crossing at the origin, one in each axis plane, as 12
    ''' vertices of 32 bytes each: position, normal and texture coordinates, all floats. The texture
    ''' corners come from the color's U and V limits in Common.listColor, with corner 0 at the
    ''' maximum pair and corner 1 at the minimum pair.
    ''' </summary>
    Private Sub AddVertices(ByVal nSize As Single, ByRef iOffset As Integer, ByVal iListColor As Integer)
        Dim iVertex, iCorner As Integer
        Dim fNX, fNY, fNZ, fU As Single
        Dim fUmin As Single = Common.listColor(iListColor).Umin
        Dim fUmax As Single = Common.listColor(iListColor).Umax
        Dim fV As Single
        Dim fVmin As Single = Common.listColor(iListColor).Vmin
        Dim fVmax As Single = Common.listColor(iListColor).Vmax
        Dim fX, fY, fZ As Single

        '3 faces, 4 vertices each
        For iVertex = 0 To 11
            ' Corner 0 of each face sets the start position and normal; each later corner changes
            ' the previous corner's values in place, so the order of corners matters.
            iCorner = iVertex Mod 4
            If iCorner = 0 Then
                Select Case iVertex \ 4
                    Case 0
                        fX = 0
                        fY = nSize
                        fZ = -nSize
                        fNX = -1
                        fNY = 0
                        fNZ = 0
                    Case 1
                        fX = -nSize
                        fY = nSize
                        fZ = 0
                        fNX = 0
                        fNY = 0
                        fNZ = 1
                    Case 2
                        fX = -nSize
                        fY = 0
                        fZ = -nSize
                        fNX = 0
                        fNY = 1
                        fNZ = 0
                End Select
            End If

            ' For face 0 with size s the corners come out as (0, s, -s), (0, -s, s), (0, s, s) and
            ' (0, -s, -s). Corners 0 and 1 are opposite, which matches the shared edge 0-1 in the
            ' index pattern 0, 1, 2, 1, 0, 3.
            Select Case iVertex Mod 4
                Case 0
                    fU = fUmax
                    fV = fVmax
                Case 1
                    fX = -fX
                    fY = -fY
                    fZ = -fZ
                    fU = fUmin
                    fV = fVmin
                Case 2
                    ' Face 2 lies in the Y = 0 plane, where flipping Y alone would repeat corner
                    ' 1, so Z is flipped as well.
                    If iVertex \ 4 = 2 Then fZ = -fZ
                    fY = -fY
                    fU = fUmin
                    fV = fVmax
                Case 3
                    fX = -fX
                    fY = -fY
                    fZ = -fZ
                    fU = fUmax
                    fV = fVmin
            End Select

            Files_Binary.CopyBytes(BitConverter.GetBytes(fX), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fY), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fZ), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fNX), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fNY), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fNZ), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fU), byVERT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(fV), byVERT, iOffset, 4)
        Next
    End Sub
#End Region

#Region "FSX Code"
    ''' <summary>
    ''' Builds the _X layout in byLight: a header with BBOX, RADI and a GUID, then TEXT, MATE, VERB
    ''' with VERT, and INDE. After them come the transform, scene, visibility, group, LOD and
    ''' animation sections, REFL and ATTO for effects without the LOD override, and the shadow.
    ''' bAttPt picks the time-of-day scripts in VISL and ANIB instead of the bit-mask ones.
    ''' </summary>
    Friend Function MakeLight_Att_X(ByRef model_ As Common.Model, ByRef byLight As Byte(), _
     bLOD_Override_ As Boolean, bAttPt As Boolean) As String
        Dim iBase, iOffset As Integer
        Dim listBaseColors As New List(Of String)
        Dim sGuid, sErr As String


        model = model_

        ' iOffset is still 0 here, so the tag lands at the start; the zero written after it is the
        ' whole-file length slot that is filled at the end.
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("CRAS"), byLight, 0, iOffset, 4)

        'Eventually write the length out
        Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byLight, 0, iOffset, 4)

        Make_BBOX(1)
        Make_RADI(model)

        ' The LOD override with a Surface base model or a light-only model takes the call GUID;
        ' every other case takes the attach GUID.
        If Common.bOverride_LOD And (model.BaseModel.Equals("Surface") Or model.LightOnly) Then
            sGuid = model.Guid_Call
        Else
            sGuid = model.Guid_Attach
        End If

        iBase = MakeModel_X.MakeFSXHeader(byLight, Files_Binary.GuidFromFS9Format(sGuid), _
                                          model.ElementName & "_Lights", byBBOX, byRADI, byCRAS)

        iOffset = iBase
        sErr = ""

        'Get list of colors
        Common.listAttachpt_Colors.Clear()
        ' Unlike the _9 path, the light list is refilled before Make_VERT, so VERT, INDE, LODT,
        ' SCEN and the groups all see the same entries.
        MakeLight_9.makeLightASM(model, listBaseColors, 1)

        Make_TEXT_X()
        Files_Binary.CopySection(byTEXT, byLight, 0, iOffset)
        Make_MATE_X(1)
        Files_Binary.CopySection(byMATE, byLight, 0, iOffset)

        ' VERB is written by hand; its length is what SectionLength reports for the VERT buffer,
        ' which is appended right behind it.
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("VERB"), byLight, 0, iOffset, 4)

        sErr = Make_VERT(1)
        If sErr = "" Then
            Files_Binary.CopyBytes(BitConverter.GetBytes(Files_Binary.SectionLength(byVERT, 0)), byLight, iOffset, 4)
            Files_Binary.CopySection(byVERT, byLight, 0, iOffset)
            ' LODT is built here, while listLOD still matches the vertices, but it is appended
            ' later, after the scene groups.
            Make_INDE(1)
            Make_LODT()
            Files_Binary.CopySection(byINDE, byLight, 0, iOffset)

            'SCEN,i,-1,i+1,32,3,   BODY
            '    scene, 1,           OFF & LOD
            '    scene, 2,           ON & LOD
            '    scene, attach_Index,LOD lower
            nScenes = 2 + Common.listAttachpt_Colors.Count
            ' The module field nScenes, two fixed scenes plus one per light, sizes SCEN, AMAP and
            ' the four group sections; Make_TRAN_X receives it but sizes its own loop from the
            ' override flags.
            Make_SCEN_X(nScenes)
            Make_TRAN_X(nScenes)
            Make_AMAP()

            ' SGAL entries are enabled without the LOD override and SGVL entries with it; SGJC and
            ' SGBR get -1 for every scene.
            InitSG("SGAL", bySGAL, Not Common.bOverride_LOD)
            InitSG("SGVL", bySGVL, Common.bOverride_LOD)
            InitSG("SGJC", bySGJC, False)
            InitSG("SGBR", bySGBR, False)
            ControlVisibility(bAttPt)
            Make_ANIB(bAttPt)

            Files_Binary.CopySection(byTRAN, byLight, 0, iOffset)
            'empty ANIP
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ANIP"), byLight, 0, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byLight, 0, iOffset, 4)
            Files_Binary.CopySection(byAMAP, byLight, 0, iOffset)
            Files_Binary.CopySection(bySCEN, byLight, 0, iOffset)
            Files_Binary.CopySection(byVISL, byLight, 0, iOffset)
            Files_Binary.CopySection(bySGAL, byLight, 0, iOffset)
            Files_Binary.CopySection(bySGVL, byLight, 0, iOffset)
            Files_Binary.CopySection(bySGJC, byLight, 0, iOffset)
            Files_Binary.CopySection(bySGBR, byLight, 0, iOffset)
            Files_Binary.CopySection(byLODT, byLight, 0, iOffset)
            Files_Binary.CopySection(byANIB, byLight, 0, iOffset)

            ' Make_REFL(2) ties effect i to scene 2 + i, the first scene after the two fixed ones,
            ' and also fills ATTO, which is appended right after.
            If model.Effect <> "" And Not Common.bOverride_LOD Then
                Make_REFL(2)
                Files_Binary.CopySection(byREFL, byLight, 0, iOffset)
                Files_Binary.CopySection(byATTO, byLight, 0, iOffset)
            End If

            'get the length
            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iBase), byLight, 0, iBase - 4, 4)

            'Shadow for FSX
            MakeModels.MakeShadow(model, bySHAM, 1)
            ' The shadow comes after the counted data and enters only the whole-file length
            ' written next.
            Files_Binary.CopySection(bySHAM, byLight, 0, iOffset)

            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byLight, 0, 4, 4)
        End If

        Return sErr
    End Function

    ''' <summary>
    ''' Writes RADI with one float: 60 under the LOD override, otherwise Range_NM × 1670 capped at
    ''' 10000. A range of 3 gives 5010, and a range of 7 gives 10000.
    ''' </summary>
    Private Sub Make_RADI(ByVal model As Common.Model)
        Dim fRange As Single

        If Common.bOverride_LOD Then
            fRange = 60
        Else
            fRange = Math.Min(CSng(model.Range_NM * 1670), 10000)
        End If

        'Record RADI
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("RADI"), byRADI, 0, 0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(4), byRADI, 0, 4, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(fRange)), byRADI, 8, 4)
    End Sub

    ''' <summary>
    ''' Unlike the _9 TEXT, this one has no codes or counts: under the LOD override it holds two
    ''' 64-byte file names with a length of 128, and otherwise its length is 0.
    ''' </summary>
    Private Sub Make_TEXT_X()
        Dim iOffset As Integer

        'Record TEXT
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("TEXT"), byTEXT, 0, 0, 4)

        iOffset = 8
        If Common.bOverride_LOD Then
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("Lights_Calnonex.bmp"), byTEXT, iOffset, 64)
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("Lights_Calnonex_LM.bmp"), byTEXT, iOffset, 64)
        End If

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byTEXT, 4, 4)
    End Sub

    ''' <summary>
    ''' Under the LOD override writes one material record of fixed layout: Flags and Flags2, seven
    ''' integers, eight floats, eight scale and power values from mtl, and five blend and alpha
    ''' values. That is a data length of 120. When fFSVer_Mdl is 4 the ZBias value brings it to 124
    ''' and the tag becomes MAT3. Without the override the length is 0.
    ''' </summary>
    Private Sub Make_MATE_X(fFSVer As Integer)
        Dim mtl As New Common.Material
        Dim iOffset As Integer

        'Record MATE
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MATE"), byMATE, 0, 0, 4)

        iOffset = 8
        If Common.bOverride_LOD Then
            mtl.Flags = &H18608082
            mtl.Flags2 = &H108
            mtl.Scale_Detail = 0
            mtl.Scale_Bump = 0
            mtl.Scale_Reflection = 0
            mtl.Scale_AmbientLight = 1
            mtl.Scale_SpecularMapPower = 0
            mtl.Source_Blend = 5
            mtl.Destination_Blend = 6
            mtl.AlphaTest_Mode = 5
            mtl.AlphaTest_Threshold = 1
            mtl.RGBA_Diffuse = "128/128/128/255"
            mtl.RGBA_Specular = "255/255/255/255"
            mtl.ZBias_Offset = 0
            mtl.Specular_Bloom_Floor = 0.9F
            mtl.SpecularPower = 50
            mtl.FinalAlphaMultiply = 1

            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Flags), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Flags2), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byMATE, iOffset, 4)

            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.5)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.5)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.5)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(1)), byMATE, iOffset, 4)

            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.SpecularPower), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Scale_Detail), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Scale_Bump), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Scale_Reflection), byMATE, iOffset, 4)
            ' PrecipitationOffset is not set above, so it goes out as the new Material holds it.
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.PrecipitationOffset), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Scale_SpecularMapPower), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Specular_Bloom_Floor), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Scale_AmbientLight), byMATE, iOffset, 4)

            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Source_Blend), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.Destination_Blend), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.AlphaTest_Mode), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.AlphaTest_Threshold), byMATE, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.FinalAlphaMultiply), byMATE, iOffset, 4)

            If fFSVer_Mdl = 4 Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(mtl.ZBias_Offset), byMATE, iOffset, 4)
                ' Renaming the tag at offset 0 does not move iOffset, so the length written next
                ' is unaffected.
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("MAT3"), byMATE, 0, 0, 4)
            End If
        End If

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byMATE, 4, 4)
    End Sub

    ''' <summary>
    ''' Same matrix layout as Make_TRAN_9 with the axis exchange signs reversed (element 6 is 1,
    ''' element 9 is -1) and no attach-point translation in the second matrix. The incoming nScenes
    ''' is replaced: there is one matrix per light when either override is set, otherwise a single
    ''' copy of the second matrix with zero translation. With three lights the data is five
    ''' matrices, a length of 320.
    ''' </summary>
    Private Sub Make_TRAN_X(nScenes As Integer)
        Dim iOffset As Integer
        Dim sColors() As String
        Dim iColor As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("TRAN"), byTRAN, 0, 0, 4)

        Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byTRAN, 0, 8, 128)

        iOffset = 8
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H14, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H28, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)
        iOffset += &H40
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H18, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1.0F), byTRAN, 0, iOffset + &H24, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)
        iOffset += &H40

        If Common.bOverride_LOD Or Common.bOverride_Effects Then
            nScenes = Common.listAttachpt_Colors.Count
        Else
            nScenes = 1
        End If
        For iColor = 0 To nScenes - 1
            Files_Binary.CopyBytes(byTRAN, byTRAN, 72, iOffset + 0, 64)

            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + 0, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-1.0F), byTRAN, 0, iOffset + &H18, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H24, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)

            'Have all colors' Z offsets, so build strings now
            If Common.bOverride_LOD Or Common.bOverride_Effects Then
                sColors = Split(Common.listAttachpt_Colors(iColor), "|")
                Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(1))), byTRAN, 0, iOffset + &H30, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(2))), byTRAN, 0, iOffset + &H34, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(-Single.Parse(sColors(3))), byTRAN, 0, iOffset + &H38, 4)
            End If

            iOffset += &H40
        Next

        'get the length
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byTRAN, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes one 8-byte record per scene, with no count field: two link fields, the scene index
    ''' times 8, and 0. Scenes 0 and 1 link through the first field and the rest through the second,
    ''' and the last record's links become -1. With four scenes the records are (1,-1,0,0),
    ''' (2,-1,8,0), (-1,3,16,0) and (-1,-1,24,0). The third value equals the offset of that scene's
    ''' 8-byte entry in AMAP data.
    ''' </summary>
    Private Sub Make_SCEN_X(ByRef nScenes As Integer)
        Dim iOffset As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("SCEN"), bySCEN, 0, 0, 4)
        iOffset = 8
        For iScene = 0 To nScenes - 1
            'iScene | iX | iY | iFlags(0=separate;1=child)
            If iScene < 2 Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(iScene + 1), bySCEN, 0, iOffset, 2)
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset, 2)
            Else
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset, 2)
                Files_Binary.CopyBytes(BitConverter.GetBytes(iScene + 1), bySCEN, 0, iOffset, 2)
            End If
            Files_Binary.CopyBytes(BitConverter.GetBytes(iScene * 8), bySCEN, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), bySCEN, 0, iOffset, 2)
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 8 + 0, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 8 + 2, 2)

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), bySCEN, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' One 8-byte entry per scene: a four-byte value, then the scene index. Scenes from 2 on get 2
    ''' when the model has an effect and the LOD override is off; every other entry gets 1.
    ''' </summary>
    Private Sub Make_AMAP()
        Dim iOffset, nOffset, nScene As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("AMAP"), byAMAP, 0, 0, 4)
        iOffset = 8
        For nScene = 0 To nScenes - 1
            If nScene >= 2 And model.Effect <> "" And Not Common.bOverride_LOD Then
                nOffset = 2
            Else
                nOffset = 1
            End If
            Files_Binary.CopyBytes(BitConverter.GetBytes(nOffset), byAMAP, 0, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(nScene), byAMAP, 0, iOffset, 4)
        Next
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byAMAP, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' For each light writes a REFP record: a four-byte size filled afterwards, the scene index
    ''' nSCEN + i, the name length including its terminator, the name Light_i and a zero byte. The
    ''' same name and the entry's field 0 go to MakeModels.MakeATTO along with the ATTO buffer
    ''' emptied at the start. For Light_0 the size is 16: 4 for the scene, 4 for the length 8, 7
    ''' characters and the terminator.
    ''' </summary>
    Private Sub Make_REFL(nSCEN As Integer)
        Dim sName, sEffects() As String
        Dim iEffect, iOffset, iTemp As Integer

        sName = "Light"
        byATTO = {}

        '"REFL",nREFP,"REFP",nSCEN,nLen,"Effect_00",0
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("REFL"), byREFL, 0, 0, 4)
        iOffset = 8
        For iEffect = 0 To Common.listAttachpt_Colors.Count - 1
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("REFP"), byREFL, 0, iOffset, 4)

            'sName must be different from the file name - otherwise, FS attempts to convert from 32-bit to DXT5
            iOffset += 4
            iTemp = iOffset
            Files_Binary.CopyBytes(BitConverter.GetBytes(nSCEN + iEffect), byREFL, 0, iOffset, 4)
            sName = "Light" & "_" & iEffect.ToString
            Files_Binary.CopyBytes(BitConverter.GetBytes(sName.Length + 1), byREFL, 0, iOffset, 4)
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sName), byREFL, 0, iOffset, -1)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byREFL, 0, iOffset, 1)
            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iTemp), byREFL, 0, iTemp - 4, 4)

            sEffects = Split(Common.listAttachpt_Colors(iEffect), "|")
            MakeModels.MakeATTO(model, byATTO, sEffects(0), sName, "")
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byREFL, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes the triangle indices: for each light and each LOD the same 18 indices, two triangles
    ''' per square, with no vertex base added to them. fFSVer_Mdl 4 gives IND3 with four-byte
    ''' indices, and any other value gives INDE with two-byte ones. With three lights and 20 LODs
    ''' that is 1080 indices, a length of 2160 for INDE.
    ''' </summary>
    Private Sub Make_INDE(fFSVer As Integer)
        Dim iOffset, nInc_Lights As Integer
        Dim sSection As String

        Dim byIND() As Integer = {0, 1, 2, 1, 0, 3,
                                  4, 5, 6, 5, 4, 7,
                                  8, 9, 10, 9, 8, 11}

        If fFSVer_Mdl = 4 Then
            sSection = "IND3"
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sSection), byINDE, 0, 0, 4)
            nInc_Lights = 4
        Else
            sSection = "INDE"
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sSection), byINDE, 0, 0, 4)
            nInc_Lights = 2
        End If

        iOffset = 8

        If Common.bOverride_LOD Then
            ' The loops run light outer and LOD inner, while Make_VERT runs LOD outer; since every
            ' block is identical, the order does not change the bytes.
            For nScene2 As Integer = 1 To Common.listAttachpt_Colors.Count
                For nLOD As Integer = 0 To listLOD.Count - 1
                    For iVertex As Integer = 0 To byIND.Count - 1
                        Files_Binary.CopyBytes(BitConverter.GetBytes(byIND(iVertex)), byINDE, iOffset, nInc_Lights)
                    Next
                Next
            Next
        End If

        Files_Binary.CopyBytes(BitConverter.GetBytes(CUInt(iOffset - 8)), byINDE, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes one LODE per listLOD entry, walking the list from its end so the smallest value comes
    ''' first; for a list ending in 1 the first LODE holds 1. Each LODE has a size filled
    ''' afterwards, the value and one PART per light. Do...Loop While runs once even for an empty
    ''' list, writing a single LODE with a size of 0.
    ''' </summary>
    Private Sub Make_LODT()
        Dim nLOD, iBase, iOffset As Integer

        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("LODT"), byLODT, 0, 0, 4)
        iOffset = 8

        nLOD = listLOD.Count - 1
        Do
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("LODE"), byLODT, 0, iOffset, 4)

            'Skip count until later
            iOffset += 4
            iBase = iOffset
            If nLOD >= 0 Then
                Dim iDist As Integer = listLOD.Item(nLOD)
                Files_Binary.CopyBytes(BitConverter.GetBytes(iDist), byLODT, iOffset, 4)
                ' Passes the list position rather than the value, because AddPART turns the
                ' position into a vertex index.
                AddPART(nLOD, 2, iOffset)
            End If
            Files_Binary.CopyBytes(BitConverter.GetBytes(CInt(iOffset - iBase)), byLODT, iBase - 4, 4)
            nLOD -= 1
        Loop While nLOD >= 0
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byLODT, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes one PART per light: after its tag and size come nine four-byte values, 1, scene iSCEN
    ''' + color, 0, 0, a vertex index, 12, 0, 18 and -1. Make_VERT writes 12 vertices per light per
    ''' LOD, LOD first, so (iLOD × lights + color) × 12 is the first vertex it wrote for that pair;
    ''' with three lights, position 2 and color 1 give 84. The 12 and 18 match those vertices and
    ''' the 18-index pattern, and each PART's size is 36.
    ''' </summary>
    Private Sub AddPART(ByVal iLOD As Integer, ByVal iSCEN As Integer, _
                        ByRef iOffset As Integer)
        Dim iBase As Integer

        For iColor1 As Integer = 0 To Common.listAttachpt_Colors.Count - 1
            iBase = iOffset
            'Skip count until later
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("PART"), byLODT, 0, iOffset, 4)

            iOffset += 4
            Files_Binary.CopyBytes(BitConverter.GetBytes(1), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(iSCEN + iColor1), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes((iLOD * Common.listAttachpt_Colors.Count + iColor1) * 12), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(12), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(18), byLODT, iOffset, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-1), byLODT, iOffset, 4)
            'Record the count for LODX
            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iBase - 8), byLODT, iBase + 4, 4)
        Next
    End Sub

    ''' <summary>
    ''' Builds VISL: under the LOD override, one VISC per light holding a script string whose size
    ''' is filled after it is written. With bAttPt every light gets the same time-of-day test;
    ''' otherwise each gets the velocity test with its own mask, doubling from 0x01, so the third
    ''' light uses 0x04. Without the override VISL is empty.
    ''' </summary>
    Private Sub ControlVisibility(ByVal bAttPt As Boolean)
        Dim iOffset, iSection, iBase As Integer
        Dim bytes(-1), bytes2(-1) As Byte

        ' iOffset is 0 until the next line, so the tag lands at the start.
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("VISL"), byVISL, 0, iOffset, 4)
        iOffset = 8

        'Calculate and record LOD offsets
        If Common.bOverride_LOD Then
            iBase = iOffset
            iSection = 1

            For iScene As Integer = 0 To Common.listAttachpt_Colors.Count - 1
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("VISC"), byVISL, 0, iOffset, 4)
                iOffset += 4
                iBase = iOffset

                If bAttPt Then
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("(E:TIME OF DAY, enum) 1 == if{ 0 } els{ 1 }"), byVISL, 0, iOffset, -1)
                Else
                    Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("(A:VELOCITY BODY Z, number) near 0x" & iSection.ToString("x2") & " & "), byVISL, 0, iOffset, -1)
                    iSection += iSection
                End If

                Files_Binary.CopyBytes(BitConverter.GetBytes(CInt(iOffset - iBase)), byVISL, 0, iBase - 4, 4)
            Next

        End If

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byVISL, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes a scene-group section: the tag, a length of nScenes × 2, then one two-byte entry per
    ''' scene. With bEnable, scenes from 2 on get their index minus 2 and the first two get -1;
    ''' without it every entry is -1. For five scenes, enabled, the entries are -1, -1, 0, 1, 2.
    ''' </summary>
    Private Sub InitSG(sName As String, ByRef data As Byte(), bEnable As Boolean)
        Dim iScene, iOffset As Integer

        iOffset = 0
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sName), data, 0, iOffset, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(nScenes * 2), data, 0, iOffset, 4)
        For iScene = 0 To nScenes - 1
            If iScene >= 2 And bEnable Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(iScene - 2)), data, 0, iOffset, 2)
            Else
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1I), data, 0, iOffset, 2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wraps a RIFF container in ANIB: an XANH header chunk, then an XANL list that holds one XANI
    ''' per light only when effects are overridden. Each XANI carries a new GUID, a name, the value
    ''' 50, an XAPC script and an XANS. The XANS holds two XANK chunks, one with 0 followed by 0, 0,
    ''' 100, the other with 50 followed by 0, 0, 0. The script picks 0 or 50 with the same tests
    ''' VISL uses, and sizes are patched innermost first.
    ''' </summary>
    Private Sub Make_ANIB(bAttPt As Boolean)
        Dim iOffset_Animations As Integer
        Dim iSection As Integer
        Dim sTime As String

        Dim iOffset, iOff_RIFF, iChunk_ANIS, iChunk_ANIK, iChunk_XANS, iChunk_XAPC As Integer
        Dim sVar As String

        iOffset = 8

        'ANIB
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ANIB"), byANIB, 0, 0, 4)

        'RIFF, iOffset, "XANH", dwVersion
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("RIFF"), byANIB, 0, iOffset, 4)
        iOffset += 4
        iOff_RIFF = iOffset
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANH"), byANIB, 0, iOffset, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(4I), byANIB, 0, iOffset, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(9.2!), byANIB, 0, iOffset, 4)

        'XANL
        Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANL"), byANIB, 0, iOffset, 4)
        iOffset += 4
        iOffset_Animations = iOffset

        'Animations
        If Common.bOverride_Effects Then
            iSection = 1

            For iScene As Integer = 0 To Common.listAttachpt_Colors.Count - 1
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANI"), byANIB, 0, iOffset, 4)
                iOffset += 4
                iChunk_ANIS = iOffset

                Dim myGuid As Guid = Guid.NewGuid()

                Files_Binary.CopyBytes(myGuid.ToByteArray, byANIB, 0, iChunk_ANIS + 0, 16)
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("Sim"), byANIB, 0, iChunk_ANIS + 20, 16)

                'Events in this file
                sVar = "AutoPlay"
                ' Steps over the 16-byte GUID, the float at +16 and the 16-byte name at +20, 36
                ' bytes in all, before the event name.
                iOffset += 36
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sVar), byANIB, 0, iOffset, sVar.Length + 1)

                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(50)), byANIB, 0, iChunk_ANIS + 16, 4)

                'XAPC
                iChunk_XAPC = iOffset
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XAPC"), byANIB, 0, iOffset, 4)
                iOffset += 4

                sTime = vbCrLf & "".PadRight(12)
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sTime), byANIB, 0, iOffset, -1)

                'Has two if's - on and off with independent offsets
                If bAttPt Then
                    sVar = "(E:TIME OF DAY, enum) 1 == if{ 0 } els{ 50 }"
                Else
                    sVar = "(A:VELOCITY BODY Z, number) near 0x" & iSection.ToString("x2") & " & if{ 50 } els{ 0 }"
                    ' Doubles the mask per light, in step with ControlVisibility, so light i tests
                    ' bit i.
                    iSection += iSection
                End If


                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sVar), byANIB, 0, iOffset, sVar.Length)

                'header 10 bytes
                sTime = vbCrLf & vbTab & vbTab & vbTab & "".PadRight(4)
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII(sTime), byANIB, 0, iOffset, 10)

                'XAPC chunk size
                Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iChunk_XAPC - 8), byANIB, 0, iChunk_XAPC + 4, 4)

                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANS"), byANIB, 0, iOffset, 4)
                iOffset += 4
                iChunk_XANS = iOffset

                Files_Binary.CopyBytes(BitConverter.GetBytes(2I), byANIB, 0, iOffset + 0, 4)
                ' The light's index, so each XANI names its own light.
                Files_Binary.CopyBytes(BitConverter.GetBytes(iScene), byANIB, 0, iOffset + 4, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(50)), byANIB, 0, iOffset + 8, 4)
                iOffset += 12

                'XANK for X,Y,Z
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANK"), byANIB, 0, iOffset, 4)
                iOffset += 4
                iChunk_ANIK = iOffset

                Files_Binary.CopyBytes(BitConverter.GetBytes(3), byANIB, 0, iOffset + 0, 1)
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0)), byANIB, 0, iOffset + 1, 4)
                iOffset += 5

                Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byANIB, 0, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byANIB, 0, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(100.0!), byANIB, 0, iOffset, 4)

                'XANK data size
                Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iChunk_ANIK), byANIB, 0, iChunk_ANIK - 4, 4)

                '2nd XANK for diffuse & specular
                Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("XANK"), byANIB, 0, iOffset, 4)
                iOffset += 4
                iChunk_ANIK = iOffset
                Files_Binary.CopyBytes(BitConverter.GetBytes(3), byANIB, 0, iOffset + 0, 1)
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(50)), byANIB, 0, iOffset + 1, 4)
                iOffset += 5
                Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byANIB, 0, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byANIB, 0, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(CSng(0.0)), byANIB, 0, iOffset, 4)
                Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iChunk_ANIK), byANIB, 0, iChunk_ANIK - 4, 4)

                'XANS data size
                Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iChunk_XANS), byANIB, 0, iChunk_XANS - 4, 4)

                'XANI data size
                Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iChunk_ANIS), byANIB, 0, iChunk_ANIS - 4, 4)
            Next
        End If

        'XANL data size
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iOffset_Animations), byANIB, 0, iOffset_Animations - 4, 4)

        'Entire RIFF chunk size
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - iOff_RIFF), byANIB, 0, iOff_RIFF - 4, 4)

        'ANIB size
        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byANIB, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Adds the lights to an existing _X model held in byLight. TEXT, MATE, INDE and VERB are
    ''' appended unchanged, and TRAN, SCEN, AMAP and the four groups are extended with one entry per
    ''' light. VISL, ANIB and, for effects without the LOD override, REFL and ATTO are built afresh.
    ''' LODT is kept as read, and the base model's shadow is reused or made when it has none.
    ''' </summary>
    Friend Function AddAttached_X(ByRef model_ As Common.Model, ByRef byLight As Byte(), bAttPt As Boolean) As String

        Dim iBase, iOffset_New As Integer
        Dim listBaseColors As New List(Of String)
        Dim iScene_New, iTran_New As Integer
        Dim sErr As String

        model = model_

        ' Must run before MakeFSXHeader, which writes into byLight; the appends below then
        ' overwrite the model from the header on.
        GetSections(byLight)

        iBase = MakeModel_X.MakeFSXHeader(byLight, Files_Binary.GetMdlGuid( _
            byLight), Files_Binary.GetMdlName(byLight), byBBOX, byRADI, byCRAS)
        iOffset_New = iBase

        Files_Binary.CopySection(byTEXT, byLight, 0, iOffset_New)
        Files_Binary.CopySection(byMATE, byLight, 0, iOffset_New)
        Files_Binary.CopySection(byINDE, byLight, 0, iOffset_New)
        Files_Binary.CopySection(byVERB, byLight, 0, iOffset_New)

        Dim iAttach, iSCEN As Integer
        ' Finds the attach point's scene in the existing AMAP, SCEN and REFL; any message stops
        ' the rest, leaving byLight with the header and the four unchanged sections.
        sErr = MakeModels.GetSceneForAttachpt_FSX(model, iAttach, iSCEN, byAMAP, bySCEN, byREFL)

        If sErr = "" Then
            Common.listAttachpt_Colors.Clear()
            MakeLight_9.makeLightASM(model, listBaseColors, 1)

            ' TRAN is extended first because its starting index, one past the highest in AMAP, is
            ' what the new AMAP entries point at.
            iTran_New = AddTo_TRAN()

            ' iScene_New, the index of the first appended scene, later becomes the base scene for
            ' REFL.
            iScene_New = AddTo_SCEN(iSCEN)
            AddTo_AMAP(iTran_New)

            AddTo_SG(bySGAL, iScene_New, Not Common.bOverride_LOD)
            AddTo_SG(bySGVL, iScene_New, Common.bOverride_LOD)
            AddTo_SG(bySGJC, iScene_New, False)
            AddTo_SG(bySGBR, iScene_New, False)

            ' VISL and ANIB are rebuilt from the current lights only and replace what the base
            ' model had.
            ControlVisibility(bAttPt)

            Make_ANIB(bAttPt)

            Files_Binary.CopySection(byTRAN, byLight, 0, iOffset_New)
            'empty ANIP, as for a new model
            Files_Binary.CopyBytes(Files_Binary.GetBytesFromString_ASCII("ANIP"), byLight, 0, iOffset_New, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0I), byLight, 0, iOffset_New, 4)
            Files_Binary.CopySection(byAMAP, byLight, 0, iOffset_New)
            Files_Binary.CopySection(bySCEN, byLight, 0, iOffset_New)

            Files_Binary.CopySection(byVISL, byLight, 0, iOffset_New)
            Files_Binary.CopySection(bySGAL, byLight, 0, iOffset_New)
            Files_Binary.CopySection(bySGVL, byLight, 0, iOffset_New)
            Files_Binary.CopySection(bySGJC, byLight, 0, iOffset_New)
            Files_Binary.CopySection(bySGBR, byLight, 0, iOffset_New)
            Files_Binary.CopySection(byLODT, byLight, 0, iOffset_New)
            Files_Binary.CopySection(byANIB, byLight, 0, iOffset_New)

            If model.Effect <> "" And Not Common.bOverride_LOD Then
                Make_REFL(iScene_New)
                Files_Binary.CopySection(byREFL, byLight, 0, iOffset_New)
                Files_Binary.CopySection(byATTO, byLight, 0, iOffset_New)
            End If

            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset_New - iBase), byLight, 0, iBase - 4, 4)

            ' Reuses the shadow GetSections read from the base model and builds one only when
            ' there was none.
            If bySHAM.Count = 0 Then
                MakeModels.MakeShadow(model, bySHAM, 1)
            End If

            Files_Binary.CopySection(bySHAM, byLight, 0, iOffset_New)

            Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset_New - 8), byLight, 0, 4, 4)

        End If
        Return sErr
    End Function

    ''' <summary>
    ''' Copies each named section of the existing model into its module buffer; the second group of
    ''' calls also passes "MDLD". Every buffer that AddAttached_X appends or extends is filled here,
    ''' so this must run first.
    ''' </summary>
    Private Sub GetSections(ByRef byMdl As Byte())
        'Get information from the base model
        Files_Binary.CopySection(byMdl, byBBOX, "BBOX", 0)

        Files_Binary.CopySection(byMdl, byRADI, "RADI", 0)
        Files_Binary.CopySection(byMdl, byCRAS, "CRAS", 0)

        Files_Binary.CopySection(byMdl, byTEXT, "TEXT", "MDLD", 0)

        Files_Binary.CopySection(byMdl, byMATE, "MATE", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byINDE, "INDE", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byVERB, "VERB", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byANIB, "ANIB", "MDLD", 0)

        Files_Binary.CopySection(byMdl, byTRAN, "TRAN", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byVISL, "VISL", "MDLD", 0)

        Files_Binary.CopySection(byMdl, byAMAP, "AMAP", "MDLD", 0)
        Files_Binary.CopySection(byMdl, bySCEN, "SCEN", "MDLD", 0)

        Files_Binary.CopySection(byMdl, bySGAL, "SGAL", "MDLD", 0)
        Files_Binary.CopySection(byMdl, bySGVL, "SGVL", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byLODT, "LODT", "MDLD", 0)
        Files_Binary.CopySection(byMdl, bySGJC, "SGJC", "MDLD", 0)
        Files_Binary.CopySection(byMdl, bySGBR, "SGBR", "MDLD", 0)

        Files_Binary.CopySection(byMdl, byREFL, "REFL", "MDLD", 0)
        Files_Binary.CopySection(byMdl, byATTO, "ATTO", "MDLD", 0)

        Files_Binary.CopySection(byMdl, bySHAM, "SHAM", 0)

    End Sub

    ''' <summary>
    ''' Reads each 8-byte AMAP entry's value at +4 as a two-byte number and takes the largest. It
    ''' writes one matrix per light, starting at the next slot, so a highest index of 5 puts the
    ''' first new matrix at 6 × 64 + 8 = 392. Each matrix is a copy of the one at 72 with the axis
    ''' exchange and the light's translation, as in Make_TRAN_X. The length is reset to end after
    ''' the new matrices, and the first new index is returned.
    ''' </summary>
    Private Function AddTo_TRAN() As Integer
        Dim iOffset, nScene As Integer
        Dim sColors() As String
        Dim iColor As Integer

        nScene = 0

        'First Pass find Max scene for current animations so we add our new one after it
        For iOffset = 8 To Files_Binary.SectionEnd(byAMAP, 0) Step 8 '0x9999, length, 4 bytes each for scene#
            If BitConverter.ToInt16(byAMAP, iOffset + 4) > nScene Then
                nScene = BitConverter.ToInt16(byAMAP, iOffset + 4)
            End If
        Next

        nScene += 1 'Increment for new scenes

        iOffset = nScene * &H40 + 8 'offset of first scene

        For iColor = 0 To Common.listAttachpt_Colors.Count - 1
            'Copy first scene
            Files_Binary.CopyBytes(byTRAN, byTRAN, 72, iOffset + 0, 64)

            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + 0, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-1.0F), byTRAN, 0, iOffset + &H18, 4)   'Negative nAxis flips animation
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H24, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(1.0F), byTRAN, 0, iOffset + &H3C, 4)

            sColors = Split(Common.listAttachpt_Colors(iColor), "|")
            Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(1))), byTRAN, 0, iOffset + &H30, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(Single.Parse(sColors(2))), byTRAN, 0, iOffset + &H34, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(-Single.Parse(sColors(3))), byTRAN, 0, iOffset + &H38, 4)

            iOffset = iOffset + &H40
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), byTRAN, 0, 4, 4)

        Return nScene
    End Function

    ''' <summary>
    ''' Sets the first link field of attach scene nSCEN to the current scene count, the index of the
    ''' first new scene, and replaces what it held. It then appends one 8-byte record per light,
    ''' chained through the second field, with the scene index × 8 third. With ten scenes, attach
    ''' scene 4 and three lights, record 4's first field becomes 10 and the new records are
    ''' (-1,11,80,0), (-1,12,88,0) and (-1,-1,96,0). Returns the first new index.
    ''' </summary>
    Private Function AddTo_SCEN(ByVal nSCEN As Integer) As Integer
        Dim iOffset, iScene, nScene As Integer

        'Copy first scene for same scene as an attachments do LODs
        iOffset = nSCEN * 8 + 8
        Files_Binary.CopyBytes(BitConverter.GetBytes(Files_Binary.SectionDataSize(bySCEN, 0) \ 8), bySCEN, 0, iOffset + 0, 2)
        ' Taken from the length before anything is appended, so it equals the count just written
        ' into the attach scene's record.
        nScene = BitConverter.ToInt32(bySCEN, 4) \ 8
        iOffset = BitConverter.ToInt32(bySCEN, 4) + 8

        For iScene = 0 To Common.listAttachpt_Colors.Count - 1
            Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(nScene + iScene + 1), bySCEN, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes((nScene + iScene) * 8), bySCEN, 0, iOffset, 2)
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), bySCEN, 0, iOffset, 2)
        Next

        ' Closes the chain at the last new record.
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 8 + 0, 2)
        Files_Binary.CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iOffset - 8 + 2, 2)

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), bySCEN, 0, 4, 4)

        Return nScene
    End Function

    ''' <summary>
    ''' Appends one entry per light after the existing ones, pointing at consecutive matrices from
    ''' nTran_New, the order in which AddTo_TRAN placed them.
    ''' </summary>
    Private Sub AddTo_AMAP(ByVal nTran_New As Integer)
        Dim iOffset, iTran, nEffects As Integer

        'add new TRANS to Core animation Group
        If model.Effect <> "" And Not Common.bOverride_LOD Then
            nEffects = 2
        Else
            nEffects = 1
        End If

        ' New entries start at the current end of the data, read from the length field.
        iOffset = BitConverter.ToInt32(byAMAP, 4) + 8
        For iTran = 0 To Common.listAttachpt_Colors.Count - 1
            Files_Binary.CopyBytes(BitConverter.GetBytes(nEffects), byAMAP, 0, iOffset, 4) '1 for boresight, 2 for lights/flames
            Files_Binary.CopyBytes(BitConverter.GetBytes(nTran_New), byAMAP, 0, iOffset, 4)
            nTran_New += 1
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(CInt(iOffset - 8)), byAMAP, 0, 4, 4)
    End Sub

    ''' <summary>
    ''' Appends one two-byte entry per light and extends the length: the light's index counted from
    ''' 0 when bEnable, else -1. Three enabled lights add 0, 1, 2, whatever entries the section
    ''' already holds.
    ''' </summary>
    Private Sub AddTo_SG(ByRef data As Byte(), ByVal nSCEN_New As Integer, bEnable As Boolean)
        Dim iOffset, iScene As Integer

        iOffset = BitConverter.ToInt32(data, 4) + 8
        For iScene = 0 To Common.listAttachpt_Colors.Count - 1
            If bEnable Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(iScene)), data, 0, iOffset, 2)
            Else
                Files_Binary.CopyBytes(BitConverter.GetBytes(-1I), data, 0, iOffset, 2)
            End If
        Next

        Files_Binary.CopyBytes(BitConverter.GetBytes(iOffset - 8), data, 0, 4, 4)
    End Sub
#End Region

End Module
