' Rebuilds an FS9 .mdl model so that it draws lights or effects at its single attach point.
' GetSections first splits the input RIFF file into the module-level chunk buffers. AddDayGlo may
' then append a day-glo texture entry, ScanBGLSection walks and patches the BGL drawing code, and
' the generated ASM is compiled through temp.asm into temp.mdl. AdjustBaseModel_9 then writes a
' new header and the chunks into byMdl_Adjusted; for effect models, Animate_FS9 first extends the
' TRAN, ANIP, ANIC, SCEN and ATTA chunks. The buffers and the iTEXT_/iMATL_ indexes persist
' between calls, so the order of calls in AdjustBaseModel_9 matters.
Imports System.IO

Module MakeModel_9

    ''' <summary>
    ''' Chunk buffers filled by GetSections and written back with CopySection; each starts with its
    ''' four-character tag and holds its 32-bit length at offset 4, as the empty TEXT chunk built in
    ''' AdjustBaseModel_9 shows.
    ''' </summary>
    Private byHeader(-1) As Byte
    Private byBBOX(-1) As Byte
    Private byTEXT(-1) As Byte
    Private byMATE(-1) As Byte
    Private byTRAN(-1) As Byte
    Private bySCEN(-1) As Byte
    ''' <summary>
    ''' Attach-point object records appended by MakeATTO; cleared at the start of each adjustment so
    ''' records from an earlier model are not reused.
    ''' </summary>
    Private byATTO(-1) As Byte
    ''' <summary>
    ''' BGL bytes from GetTexture or WigwagLens that AddBGLSection splices into the BGL chunk just
    ''' after the last 189 instruction.
    ''' </summary>
    Private byGetTexture(-1) As Byte
    Private byVERT(-1) As Byte
    Private byBGL(-1) As Byte
    Private byANIC(-1) As Byte
    Private byANIP(-1) As Byte
    Private byATTA(-1) As Byte
    Private bySHAD(-1) As Byte

    ''' <summary>
    ''' Index of the TEXT entry whose instructions are redirected; set by AddDayGlo.
    ''' </summary>
    Private iTEXT_Base As Integer
    ''' <summary>
    ''' Index of the appended day-glo TEXT entry, or -1 when none was added; ScanBGLSection patches
    ''' instructions only when this is 0 or more.
    ''' </summary>
    Private iTEXT_DayGlo As Integer
    ''' <summary>
    ''' Material operand taken from the matching 184 instruction and reused in the generated texture
    ''' code.
    ''' </summary>
    Private iMATL_Lens As Integer
    Private iTEXT_Wigwag As Integer
    Private iTEXT_Wigwag_On As Integer
    Private iMATL_Wigwag As Integer
    ''' <summary>
    ''' Set from model_ at the start of AdjustBaseModel_9 so the helpers work on the model being
    ''' adjusted.
    ''' </summary>
    Private Model As Model

    ''' <summary>
    ''' Returns an empty string on success or an error message; on success byMdl_Adjusted holds the
    ''' complete rebuilt RIFF file.
    ''' </summary>
    Friend Function AdjustBaseModel_9(ByRef model_ As Model, ByRef byMdl() As Byte, ByRef byMdl_Adjusted() As Byte, ByRef byLight() As Byte) As String

        Dim byASM(-1) As Byte
        Dim i_Effect As Integer, i As Integer, i_BGL_Total As Integer, iTRAN As Integer
        Dim iBGL_End As Integer, iBGL_FlagONOFF As Integer
        Dim listADJUST As New List(Of Integer)
        Dim listASM As New List(Of String)
        Dim listASM_Adjusted As New List(Of String)
        Dim msg As String = ""
        Dim nSCEN As Integer
        Dim i_Adjust As Integer
        Dim bCompileFailed As Boolean

        Model = model_

        ' An empty byMdl means there is no converted model, so the attach offsets start at the
        ' origin and MakeLight_Att_9 builds the light; the later steps run only if it returns no
        ' message.
        If byMdl.Length = 0 Then
            '  Model has not been converted.  Look only in the .mdl file for position and create ASM file with BGL light calls.
            nAttachPt_X = 0
            nAttachPt_Y = 0
            nAttachPt_Z = 0
            msg = MakeLight_Att_9(Model, byMdl, True)
        End If
        If msg = "" Then
            '  Model has been converted.  Add texture and ASM code to .mdl file from converted model.
            GetSections(byMdl)
            ' The chunk buffers are module-level, so per-model additions must be reset before this
            ' model is processed.
            ReDim byATTO(-1) ' Remove all added ATTO elements.
            ReDim byGetTexture(-1) ' and the texture code made for an earlier model.
            listAttachpt_Colors.Clear()

            ' Reset so that, when AddDayGlo is skipped, ScanBGLSection leaves 184/185 instructions
            ' unchanged.
            iTEXT_DayGlo = -1
            ' Sets both iTRAN and nSCEN to the scene index stored in ATTA, or returns a message
            ' when there is not exactly one attach point.
            msg = GetSceneForAttachpt_FS9(Model, iTRAN, nSCEN)
            If msg = "" Then
                ' Reads the attach offsets from the TRAN entry of the attach scene.
                GetOffsets_XYZ(byTRAN, iTRAN, nAttachPt_X, nAttachPt_Y, nAttachPt_Z)
                ' OrElse keeps AddDayGlo from running on an empty model; AddDayGlo returns False
                ' only when no day-glo texture was found and the user declined to continue.
                If byMdl.Length = 0 OrElse AddDayGlo(Model) Then
                    '  Scan and adjust BGL section adjusting for any new materials.
                    i_BGL_Total = ScanBGLSection(Model, byBGL, listADJUST)
                    If i_BGL_Total > 0 Then


                        '  Make sure there is a valid texture.  byGetTexture has the correct light texture calls.
                        If Model.Effect = "" Then
                            If byGetTexture.Length > 0 Then i_Effect = 1 Else i_Effect = 0
                        Else
                            i_Effect = -1
                        End If
                        makeLightASM(Model, listASM_Adjusted, i_Effect)
                        listASM.AddRange(LocalVars(Model, i_Effect))
                        ' The flag words are spaced 4 bytes apart: with three attach colours the
                        ' effect branch clears offsets 2, 6 and 10. Animate_FS9 writes the
                        ' matching iATTACHPT*4 into each ANIC record.
                        If iTEXT_DayGlo >= 0 Or Not Model.Effect = "" Then
                            listASM.Add("    LOCAL_BASE_32 flagOnOff" & vbCrLf & "    SETWRD 2, 0")
                            If Not Model.Effect = "" Then
                                For i_Adjust = 1 To listAttachpt_Colors.Count - 1
                                    listASM.Add("    SETWRD " & (i_Adjust * 4 + 2).ToString & ", 0")
                                Next
                            End If
                        End If
                        listASM.Add("    VAR_BASE_32 0")
                        If Model.PCL Then listASM.AddRange(MakePCL_9(Model))


                        '  Compile ASM code 
                        listASM.Add(vbCrLf & "drawBGLLight label word")
                        ' The light code compiled from makeLightASM follows the drawBGLLight
                        ' label.
                        listASM.AddRange(listASM_Adjusted)


                        ' Merge into model.
                        bCompileFailed = True
                        If WriteTextFile_List("temp.asm", listASM) Then
                            If CompileASM("temp.asm", msg) Then
                                If ReadDataFile("temp.mdl", byASM, 0L, -1, True) > 0 Then
                                    bCompileFailed = False
                                End If
                            End If
                        End If
                        If bCompileFailed Then
                            ' msg holds the compiler output at this point; it is shown and then
                            ' replaced with a short error.
                            If Not msg = "" Then MsgBox_List.MultiLineMsg(msg, "", "Errors/Compiler Output")
                            msg = "Unable to add ""day-glo"" or other ASM code"
                        End If


                    Else
                        msg = "Unable to interpret .mdl file"
                    End If
                Else
                    msg = "Unable to add ""day-glo"" texture"
                End If
                ' A failed step clears the scene index.
                If Not msg = "" Then
                    nSCEN = -1
                End If
            End If
            If msg = "" Then
                ' Vertex colours are adjusted only for types 1, 2 and 3.
                If Model.Type = 3 Or Model.Type = 1 Or Model.Type = 2 Then AdjustColor(Model, byVERT)
                '  Scan existing model and write output model header.
                i = MakeFS9Header(byMdl_Adjusted, GetMdlRadius(byMdl), Model, False, byBBOX)

                ' MakeFS9Header returns the offset just past the reserved EXTE length slot, so
                ' iBGL_End marks the start of EXTE content.
                iBGL_End = i
                If byTEXT.Length = 0 Then
                    '  If model does not contain a TEXT section, add an empty one,
                    Dim s As String = "TEXT"
                    ' A missing TEXT chunk becomes an 8-byte chunk: the tag plus a zero length.
                    CopyBytes(GetBytesFromString_ASCII(s), byTEXT, 0, 0, 4)
                    CopyBytes(BitConverter.GetBytes(0), byTEXT, 0, 4, 4)
                End If

                ' Chunks are written in a fixed order: TEXT, MATE, VERT, then BGL through
                ' AddBGLSection, which also returns the new write offset and the flag location
                ' used by Animate_FS9.
                CopySection(byTEXT, byMdl_Adjusted, 0, i)
                CopySection(byMATE, byMdl_Adjusted, 0, i)
                CopySection(byVERT, byMdl_Adjusted, 0, i)

                'Copy .ASM code to model.
                i = AddBGLSection(Model, byBGL, byMdl_Adjusted, listASM, i, i_BGL_Total, byASM, listADJUST, iBGL_FlagONOFF)


                ' For BGL-light models the condition is False and the chunks are copied unchanged;
                ' effect models first get extra TRAN, ANIP, ANIC, SCEN and ATTA data.
                If Not Model.Effect = "" AndAlso Not Animate_FS9(Model, nSCEN, iTRAN, iBGL_FlagONOFF, i, byTRAN, byANIC, bySCEN, byANIP, byATTA, byATTO) Then
                    msg = "Unable to add animations" : nSCEN = -1
                Else
                    ' After ATTO the slot 4 bytes before iBGL_End receives the byte count written
                    ' since iBGL_End, which closes the EXTE chunk before SHAD is appended.
                    CopySection(byTRAN, byMdl_Adjusted, 0, i)
                    CopySection(byANIP, byMdl_Adjusted, 0, i)
                    CopySection(byANIC, byMdl_Adjusted, 0, i)
                    CopySection(bySCEN, byMdl_Adjusted, 0, i)
                    CopySection(byATTA, byMdl_Adjusted, 0, i)
                    CopySection(byATTO, byMdl_Adjusted, 0, i)

                    ' Header
                    CopyBytes(BitConverter.GetBytes(i - iBGL_End), byMdl_Adjusted, 0, iBGL_End - 4, 4)   ' MDLH Size
                    If Not Model.LightOnly Then
                        MakeShadow(Model, bySHAD, 0)
                        CopySection(bySHAD, byMdl_Adjusted, 0, i)
                    End If
                    ' The RIFF length excludes the 8-byte RIFF tag and length; a 1000-byte file
                    ' stores 992.
                    CopyBytes(BitConverter.GetBytes(i - 8), byMdl_Adjusted, 0, 4, 4)
                End If
            End If
        End If

        ' Empty when byMdl_Adjusted is complete.
        Return msg

    End Function
    ''' <summary>
    ''' Writes the RIFF, MDL9, MDLH, ISFT, BBOX and EXTE tags into byMdl. CopyBytes advances i past
    ''' each write. Leaves the RIFF length at offset 4 for the caller and returns the offset after a
    ''' 4-byte EXTE length slot.
    ''' </summary>
    Friend Function MakeFS9Header(ByRef byMdl() As Byte, ByVal nRadius As Integer, ByVal model As Model, ByVal bAddLightToName As Boolean, ByRef byBBOX() As Byte) As Integer

        Dim i As Integer, iMDLH_Start As Integer
        Dim s As String
        s = "RIFF"
        CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, 0, 4)
        ' Offsets 4 to 7 are skipped; AdjustBaseModel_9 writes the RIFF length there last.
        i = 8
        s = "MDL9" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, 4)
        s = "MDLH" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(36), byMdl, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(32), byMdl, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(0), byMdl, 0, i, 8)
        CopyBytes(BitConverter.GetBytes(nRadius), byMdl, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(0), byMdl, 0, i, 8)
        CopyBytes(BitConverter.GetBytes(152), byMdl, 0, i, 4)
        s = "FS80" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(2304), byMdl, 0, i, 4)
        s = "ISFT" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, 4)
        ' The ISFT length slot is filled in once the name string has been written.
        i += 4 ' Reserve space to later write ISFT section length

        iMDLH_Start = i
        s = model.ElementName
        If bAddLightToName Then s &= "_Light"
        ' With MakeForFS 0, an empty Effect and bAddLightToName True, an element named Beacon
        ' becomes "Beacon_Light for FS9 (BGL Lights)"; any other MakeForFS gives "FSX".
        s = s & " for FS" & IIf(model.MakeForFS = 0, "9", "X").ToString & " (" & IIf(Not model.Effect = "", "Effects", "BGL Lights").ToString & ")"
        ' The string and a zero terminator follow the slot, and their byte count is written back
        ' into it.
        CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, s.Length + 1)
        CopyBytes(BitConverter.GetBytes(0), byMdl, 0, i, 1)
        CopyBytes(BitConverter.GetBytes(i - iMDLH_Start), byMdl, 0, iMDLH_Start - 4, 4)

        ' Write BBOX
        CopySection(byBBOX, byMdl, 0, i)

        ' Write EXTE
        s = "EXTE" : CopyBytes(GetBytesFromString_ASCII(s), byMdl, 0, i, 4)
        Return i + 4

    End Function
    ''' <summary>
    ''' Fills the module buffers from byMdl. BBOX and SHAD are read as top-level chunks; the others
    ''' are given "EXTE" as the enclosing chunk.
    ''' </summary>
    Private Sub GetSections(ByRef byMdl() As Byte)

        CopySection(byMdl, byBBOX, "BBOX", 0)
        CopySection(byMdl, byTEXT, "TEXT", "EXTE", 0)
        CopySection(byMdl, byMATE, "MATE", "EXTE", 0)
        CopySection(byMdl, byVERT, "VERT", "EXTE", 0)

        CopySection(byMdl, byBGL, "BGL ", "EXTE", 0)

        CopySection(byMdl, byTRAN, "TRAN", "EXTE", 0)
        CopySection(byMdl, byANIP, "ANIP", "EXTE", 0)
        CopySection(byMdl, byANIC, "ANIC", "EXTE", 0)
        CopySection(byMdl, bySCEN, "SCEN", "EXTE", 0)
        CopySection(byMdl, byATTA, "ATTA", "EXTE", 0)

        CopySection(byMdl, bySHAD, "SHAD", 0)

    End Sub
    ''' <summary>
    ''' Follows BGL control flow from offset 8, just past the tag and length. listNext queues path
    ''' starts, listBranch stacks return addresses, and bFlag marks visited offsets. When a day-glo
    ''' entry exists it patches 184/185 instructions and records each call-operand offset in
    ''' listAdjust for AddBGLSection.
    ''' </summary>
    Friend Function ScanBGLSection(ByRef model As Model, ByRef byBGL() As Byte, ByRef listAdjust As List(Of Integer)) As Integer

        Dim bCurrentCondition As Boolean
        Dim bFlag() As Boolean
        Dim nOpCode As UInt16
        Dim nOpCodeSize As Integer
        Dim iCurrent As Integer, iNext As Integer, i As Integer, iBGL_End As Integer
        Dim iTexture As Integer
        Dim listBranch As New List(Of Integer)
        Dim listNext As New List(Of Integer)
        Dim sPrev As String = ""
        Dim iDRAW_TRI_LIGHT As Integer

        ' Stays -1 when no 189 instruction is reached.
        iDRAW_TRI_LIGHT = -1
        iTexture = -1
        iBGL_End = SectionEnd(byBGL, 0)
        ' One flag per byte offset; reaching a visited offset ends the current path, so loops and
        ' shared code are walked once.
        ReDim bFlag(iBGL_End)

        listNext.Add(8)

        Do While listNext.Count > 0
            iNext = listNext(0)
            listNext.RemoveAt(0)
            ' Each inner pass follows one path until it leaves the chunk or meets visited code.
            Do While iNext < iBGL_End
                If bFlag(iNext) Then Exit Do
                bFlag(iNext) = True
                iCurrent = iNext
                nOpCode = BitConverter.ToUInt16(byBGL, iCurrent)
                ' A size of at least 2 guarantees progress even when OpCodeSize reports 0 or less.
                nOpCodeSize = Math.Max(2, OpCodeSize(nOpCode, byBGL, iCurrent))
                iNext = iCurrent + nOpCodeSize

                Select Case nOpCode
                    ' Only the last 189 instruction visited is kept.
                    Case 189
                        iDRAW_TRI_LIGHT = iCurrent

                    ' Stores the fall-through address and follows a 16-bit offset measured from
                    ' the instruction start: at offset 100 with operand 40 the walk continues at
                    ' 140 and later resumes after the instruction.
                    Case 70
                        listBranch.Add(iNext)
                        iNext = iCurrent + BitConverter.ToInt16(byBGL, iCurrent + 2)

                    ' Same as 70, but with a 32-bit offset.
                    Case 138
                        listBranch.Add(iNext)
                        iNext = iCurrent + BitConverter.ToInt32(byBGL, iCurrent + 2) ' Call

                    ' The branch target is queued for a later pass while the walk falls through.
                    Case 36, 28, 57, 95
                        listNext.Add(iCurrent + BitConverter.ToInt16(byBGL, iCurrent + 2)) ' Conditional jumps

                    ' Queues a 32-bit relative target, like the 16-bit conditional cases.
                    Case 179
                        listNext.Add(iCurrent + BitConverter.ToInt32(byBGL, iCurrent + 2))

                    ' Jumps without return: 13 and 59 take 16-bit offsets, 136 a 32-bit one.
                    Case 13, 59
                        iNext = iCurrent + BitConverter.ToInt16(byBGL, iCurrent + 2)

                    Case 136
                        iNext = iCurrent + BitConverter.ToInt32(byBGL, iCurrent + 2)

                    ' Resumes at the most recent stored return address; with none left, the path
                    ' ends.
                    Case 34
                        If listBranch.Count > 0 Then
                            iNext = listBranch(listBranch.Count - 1)
                            listBranch.RemoveAt(listBranch.Count - 1)
                        Else
                            iNext = iBGL_End
                        End If

                    ' Only instructions whose texture operand at +4 is iTEXT_Base are changed, and
                    ' only when AddDayGlo added an entry. Each such instruction sets
                    ' bCurrentCondition for the 185 instruction that follows.
                    Case 184
                        If iTEXT_DayGlo >= 0 And BitConverter.ToInt16(byBGL, iCurrent + 4) = iTEXT_Base Then
                            ' The lens material is read before the instruction is overwritten.
                            iMATL_Lens = BitConverter.ToInt16(byBGL, iCurrent + 2)
                            ' For type 8 the instruction is filled with the 16-bit value 2
                            ' throughout, and the following 185 instruction is rewritten by
                            ' WigwagLens.
                            bCurrentCondition = model.Type = 8
                            If bCurrentCondition Then
                                iTexture = BitConverter.ToInt16(byBGL, iCurrent + 2)
                                ' CopyBytes advances iCurrent, so each pass writes the next word.
                                For i = 0 To OpCodeSize(nOpCode, byBGL, iCurrent) \ 2 - 1
                                    CopyBytes(BitConverter.GetBytes(CShort(2)), byBGL, 0, iCurrent, 2)
                                Next
                            Else
                                ' Other types get a 138 call here; its operand first holds its own
                                ' offset, and AddBGLSection later replaces it with the distance to
                                ' the inserted texture code.
                                CopyBytes(BitConverter.GetBytes(CShort(138)), byBGL, 0, iCurrent, 2)
                                ' iCurrent has advanced past the opcode, so the recorded offset is
                                ' that of the 4-byte operand.
                                listAdjust.Add(iCurrent)
                                CopyBytes(BitConverter.GetBytes(iCurrent), byBGL, 0, iCurrent, 4)
                                If iTEXT_DayGlo >= 0 Then
                                    iTexture = BitConverter.ToInt16(byBGL, iCurrent + 2)
                                    GetTexture(byGetTexture)
                                End If
                            End If
                        Else
                            bCurrentCondition = False
                        End If

                    ' 185 is rewritten only directly after a matching 184 instruction in a type 8
                    ' model.
                    Case 185
                        If bCurrentCondition Then
                            nOpCodeSize = OpCodeSize(nOpCode, byBGL, iCurrent)
                            ' Builds the two-lens code for these triangles into byGetTexture
                            ' before the instruction is overwritten.
                            WigwagLens(iCurrent, byGetTexture)
                            ' The first 6 bytes become a call and the next 4 a jump to the
                            ' instruction's original end. For a 40-byte instruction the jump at
                            ' offset 6 carries 34 and lands at 40; the remaining 30 bytes become
                            ' 15 words of 2.
                            CopyBytes(BitConverter.GetBytes(CShort(138)), byBGL, 0, iCurrent, 2)
                            listAdjust.Add(iCurrent)
                            ' Skips the call operand; its value is set by AddBGLSection.
                            iCurrent += 4
                            CopyBytes(BitConverter.GetBytes(CShort(13)), byBGL, 0, iCurrent, 2)
                            CopyBytes(BitConverter.GetBytes(nOpCodeSize - 6), byBGL, 0, iCurrent, 2)
                            For i = 0 To (nOpCodeSize - 10) \ 2 - 1
                                CopyBytes(BitConverter.GetBytes(CShort(2)), byBGL, 0, iCurrent, 2)
                            Next
                        Else
                            ' Without a day-glo rewrite, LightOnly models have their 185
                            ' instructions blanked the same way.
                            If model.LightOnly Then
                                ' Only for lightonly.
                                For i = 0 To OpCodeSize(nOpCode, byBGL, iCurrent) \ 2 - 1
                                    CopyBytes(BitConverter.GetBytes(CShort(2)), byBGL, 0, iCurrent, 2)
                                Next
                            End If
                        End If

                End Select
                iCurrent = iNext
            Loop
        Loop

        ' AdjustBaseModel_9 treats a value of 0 or less as failure.
        Return iDRAW_TRI_LIGHT

    End Function
    ''' <summary>
    ''' Copies byBGL into byMdl at iBGL up to 4 bytes past the last 189 instruction, inserts
    ''' byGetTexture and byASM there, and appends the rest of the chunk unless LightOnly. Returns
    ''' the write offset after the chunk and reports the flag location in iBGL_FlagONOFF.
    ''' </summary>
    Friend Function AddBGLSection(ByRef model As Model, ByVal byBGL() As Byte, ByRef byMdl() As Byte, ByVal listASM As List(Of String), ByVal iBGL As Integer, ByVal iBGL_End As Integer, ByRef byASM() As Byte, ByRef listAdjust As List(Of Integer), ByRef iBGL_FlagONOFF As Integer) As Integer

        Dim sPrev As String = ""
        Dim iMDLH As Integer
        Dim iBGL_Size As Integer
        Dim i As Integer
        Dim iAdjust As Integer
        Dim iBGL_New As Integer

        iMDLH = iBGL
        CopyBytes(byBGL, byMdl, 0, iMDLH, iBGL_End + 4)
        ' i keeps the insertion point; patched calls and the 159 operand are measured against it.
        i = iMDLH
        If byGetTexture.Length > 0 Then
            ' The 32-bit value 4 bytes before the copied 189 instruction is set to the inserted
            ' code length plus 10.
            CopyBytes(BitConverter.GetBytes(byGetTexture.Length + 10), byMdl, 0, iMDLH - 8, 4)   ' BGL Size
            CopyBytes(byGetTexture, byMdl, 0, iMDLH, -1)
        End If
        ' Points 4 bytes past the texture code; the first flag word set by the generated ASM is
        ' expected here.
        iBGL_FlagONOFF = iMDLH + 4
        ' Fills the 4-byte placeholder that GetTexture leaves after 159 with the distance from the
        ' insertion point to the flag location; for 34 bytes of texture code the value is 38.
        If byGetTexture.Length > 0 AndAlso BitConverter.ToInt16(byGetTexture, 0) = 159 Then
            ' WigwagLens uses these lines to calc if flag is on/off.
            CopyBytes(BitConverter.GetBytes(CInt(iBGL_FlagONOFF - i)), byMdl, 0, i + 2, 4)
        End If
        ' The compiled light code follows the texture code.
        CopyBytes(byASM, byMdl, 0, iMDLH, -1)
        If model.LightOnly Then
            ' LightOnly models end the code here with 34, the value ScanBGLSection treats as a
            ' return, so the rest of the original code is dropped.
            CopyBytes(BitConverter.GetBytes(CShort(34)), byMdl, iMDLH, 2)
        Else

            iBGL_New = iBGL_End + 4
            ' Byte count inserted so far; code copied from byBGL after this point sits this much
            ' further on in byMdl.
            iBGL_Size = iMDLH - i

            ' Copies from the end of the first part to the end of the chunk given by its stored
            ' length.
            CopyBytes(byBGL, byMdl, iBGL_New, iMDLH, BitConverter.ToInt32(byBGL, 4) + 8 - iBGL_New)
            For Each iAdjust In listAdjust
                ' The value is the distance from the patched call's start to the insertion point:
                ' with i 500, iBGL 100, iAdjust 420 and iBGL_Size 60, the operand at 580 belongs
                ' to a call at 578 and gets -78.
                CopyBytes(BitConverter.GetBytes(i - (iBGL + iAdjust - 2 + iBGL_Size)), byMdl, 0, iBGL + iAdjust + iBGL_Size, 4)
            Next
        End If
        ' Pads the chunk to an even length.
        If (iMDLH And 1) > 0 Then CopyBytes(BitConverter.GetBytes(0), byMdl, 0, iMDLH, 1)
        ' The BGL chunk length excludes its own tag and length.
        CopyBytes(BitConverter.GetBytes(iMDLH - iBGL - 8), byMdl, 0, iBGL + 4, 4)
        Return iMDLH

    End Function
    ''' <summary>
    ''' Builds 34 bytes: 159 with a zero 4-byte placeholder, a 36 conditional at offset 6 whose
    ''' offset 20 reaches the day-glo 184 at 26, a 184 with the base texture at 16, a 13 jump at 22
    ''' whose offset 10 reaches the closing 34 at 32.
    ''' </summary>
    Private Sub GetTexture(ByRef by() As Byte)

        Dim i As Integer
        i = 0
        CopyBytes(BitConverter.GetBytes(CShort(159)), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(0), by, 0, i, 4)
        CopyBytes(BitConverter.GetBytes(CShort(36)), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(20), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(2), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(0), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(0), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(CShort(184)), by, 0, i, 2)
        ' Both texture instructions reuse the lens material read by ScanBGLSection.
        CopyBytes(BitConverter.GetBytes(iMATL_Lens), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(iTEXT_Base), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(CShort(13)), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(10), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(CShort(184)), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(iMATL_Lens), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(iTEXT_DayGlo), by, 0, i, 2)
        CopyBytes(BitConverter.GetBytes(CShort(34)), by, 0, i, 2)
        ' Trims the buffer to the bytes written.
        ReDim Preserve by(i - 1)

    End Sub
    ''' <summary>
    ''' Reads the 185 instruction at iDrawTri: the word at +2 gives the vertex count and the word at
    ''' +6 the number of index words, which start at +8 in groups of three. The generated ASM is
    ''' compiled into by, which is byGetTexture.
    ''' </summary>
    Private Sub WigwagLens(ByVal iDrawTri As Integer, ByRef by() As Byte)

        Dim v1 As Integer, v2 As Integer, v3 As Integer
        Dim vx As Single
        Dim t3 As String
        Dim i As Integer

        Dim listLens As New List(Of String)
        Dim listLens_Degrees As New List(Of String)
        Dim listLens_on As New List(Of String)      ' Wigwag only
        Dim maxVert As Integer = 0, nVert As UInt16, DRAW_TRI_BEGIN As String

        nVert = BitConverter.ToUInt16(byBGL, iDrawTri + 2)

        ' Split the triangles into the left and right lens
        For i = iDrawTri + 8 To iDrawTri + 8 + BitConverter.ToUInt16(byBGL, iDrawTri + 6) * 2 - 1 Step 6
            ' Twelve index words cover bytes 8 to 31 and give four triangles.
            v1 = BitConverter.ToInt16(byBGL, i)
            v2 = BitConverter.ToInt16(byBGL, i + 2)
            v3 = BitConverter.ToInt16(byBGL, i + 4)
            t3 = "    DRAW_TRI " & v1.ToString & ", " & v2.ToString & ", " & v3.ToString
            ' Tracks the highest index; one more than it is the upper bound in DRAW_TRI_BEGIN.
            maxVert = Math.Max(v1, Math.Max(v2, Math.Max(v3, maxVert)))
            ' Each triangle is assigned by the float at v1*32+16 in byVERT: negative values go to
            ' the left lens, others to the right.
            vx = BitConverter.ToSingle(byVERT, v1 * 32 + 16)
            If vx < 0 Then
                listLens_Degrees.Add(t3)
            Else
                listLens_on.Add(t3)
            End If
        Next

        maxVert += 1

        ' Draws with the base texture, then uses IFMSK to choose whether the left or the right
        ' lens is drawn first; the other lens is drawn after the switch to the day-glo texture.
        listLens.Add("    MATERIAL  " & iMATL_Lens.ToString & ", " & iTEXT_Base.ToString & vbCrLf & "    IFMSK leftLensOn, 05fch, 8h" & vbCrLf & "rightLensOn label BGLCODE " & vbCrLf & "    BGL_CALL rightLens" & vbCrLf & "    MATERIAL  0, " & iTEXT_DayGlo.ToString & vbCrLf & "    BGL_CALL leftLens" & vbCrLf & "    JUMP endWigwag" & _
               vbCrLf & "leftLensOn label BGLCODE " & vbCrLf & "    BGL_CALL leftLens" & vbCrLf & "    MATERIAL  0, " & iTEXT_DayGlo.ToString & vbCrLf & "    BGL_CALL rightLens" & vbCrLf & "    JUMP endWigwag" & vbCrLf & "leftLens label BGLCODE " & vbCrLf & "    DRAW_TRI_BEGIN " & nVert.ToString & ", " & maxVert.ToString)
        listLens.AddRange(listLens_Degrees)
        listLens.Add("    DRAW_TRI_END" & vbCrLf & "    BGL_RETURN" & vbCrLf & "rightLens label BGLCODE " & vbCrLf & "    DRAW_TRI_BEGIN " & nVert.ToString & ", " & maxVert.ToString)
        listLens.AddRange(listLens_on)
        listLens.Add("    DRAW_TRI_END" & vbCrLf & "endWigwag label BGLCODE " & vbCrLf & "    BGL_RETURN")

        DRAW_TRI_BEGIN = ""
        ' temp.asm and temp.mdl are also used by AdjustBaseModel_9, but this output is read into
        ' byGetTexture before that compile overwrites them.
        If WriteTextFile_List("temp.asm", listLens) AndAlso CompileASM("temp.asm", DRAW_TRI_BEGIN) Then
            ' Get .bgl.
            ReadDataFile("temp.mdl", by, 0L, -1, True)
        Else
            ' Compiler output is shown only when there is some.
            If Not DRAW_TRI_BEGIN = "" Then
                MsgBox_List.MultiLineMsg(DRAW_TRI_BEGIN, "", "Errors/Compiler Output")
                DRAW_TRI_BEGIN = "*"
            End If
        End If

    End Sub
    ''' <summary>
    ''' Appends a day-glo copy of a base TEXT entry. Entries are 80 bytes from offset 16, with the
    ''' name at +16 and the 16-bit count at offset 10. Returns False only when nothing usable was
    ''' found and the user chose not to continue.
    ''' </summary>
    Private Function AddDayGlo(ByRef model As Model) As Boolean

        Dim sExt As String
        Dim sDayGlo As String = ""
        Dim sTEXT As String
        Dim iMaterial_Count As Integer
        Dim i_Copy_From As Integer, i_Copy_To As Integer, i_Copy_End As Integer
        Dim sFilename As String, sFilename_Test As String

        If byTEXT.Count > 0 Then

            ' Reset here so a failed search leaves no day-glo entry.
            iTEXT_Base = -1
            iTEXT_DayGlo = -1
            iMaterial_Count = BitConverter.ToInt16(byTEXT, 10)

            ' Type 8 looks for a wigwag lens texture; the ElseIf branch handles types 1, 2 and 3.
            If model.Type = 8 Then
                sTEXT = ""

                For i_Copy_From = 16 To SectionEnd(byTEXT, 0) Step 80
                    sTEXT = GetStringFromBytes(byTEXT, i_Copy_From + 16, -1)
                    ' Compare with texture name, and file system.
                    If sTEXT.EndsWith("_WigwagLens.bmp", StringComparison.OrdinalIgnoreCase) AndAlso My.Computer.FileSystem.GetFiles(sPath_BaseModels_Textures, FileIO.SearchOption.SearchTopLevelOnly, sTEXT.Substring(0, sTEXT.Length - 3) & "*").Count > 0 Then
                        ' The search pattern is the name minus "bmp" plus "*", so a file with any
                        ' extension matches.
                        iTEXT_Base = (i_Copy_From - 16) \ 80
                        ' "Bar_WigwagLens.bmp" becomes "Bar_WigwagLens_ON", and a matching file
                        ' must also exist.
                        sTEXT = sTEXT.Substring(0, sTEXT.Length - 4) & "_ON"
                        Exit For
                    End If
                Next
                If iTEXT_Base >= 0 AndAlso My.Computer.FileSystem.GetFiles(sPath_BaseModels_Textures, FileIO.SearchOption.SearchTopLevelOnly, sTEXT & "*").Count > 0 Then
                    ' Found base texture.  Add the "_ON" texture.
                    sDayGlo = sTEXT & ".BMP"
                    ' The new entry takes the next free index, equal to the old count.
                    iTEXT_DayGlo = iMaterial_Count
                    i_Copy_From = 16 + iTEXT_Base * 80
                    i_Copy_To = 16 + iTEXT_DayGlo * 80
                    i_Copy_End = i_Copy_To
                    ' CopyBytes advances i_Copy_To past the new entry, which is why its start is
                    ' kept in i_Copy_End.
                    CopyBytes(byTEXT, byTEXT, i_Copy_From, i_Copy_To, 80)
                    CopyBytes(GetBytesFromString_ASCII(sDayGlo), byTEXT, 0, i_Copy_End + 16, 64)
                    ' Writes 34 after the last entry, then sets the chunk length up to that point.
                    CopyBytes(BitConverter.GetBytes(CShort(34)), byTEXT, 0, i_Copy_To, 2)
                    CopyBytes(BitConverter.GetBytes(i_Copy_To - 8), byTEXT, 0, 4, 4)
                    CopyBytes(BitConverter.GetBytes(iMaterial_Count + 1), byTEXT, 0, 10, 2)
                End If

            ElseIf (model.Type = 3 Or model.Type = 1 Or model.Type = 2 Or model.Type = 8) And Not model.Color_Front = "" And iMaterial_Count > 0 Then
                ' The first base-model texture file ending in _DayGlo with a .bmp or .dds
                ' extension whose base name is in TEXT is used.
                For Each sFilename_Test In My.Computer.FileSystem.GetFiles(sPath_BaseModels_Textures, FileIO.SearchOption.SearchTopLevelOnly, "*_DayGlo.*")
                    sExt = Path.GetExtension(sFilename_Test).ToLower
                    If sExt.Equals(".bmp") Or sExt.Equals(".dds") Then
                        sDayGlo = Path.GetFileNameWithoutExtension(sFilename_Test).ToLower
                        iTEXT_Base = 0
                        ' "Cab_DayGlo.dds" gives sDayGlo "cab_dayglo" and base name "cab.bmp".
                        sTEXT = sDayGlo.Substring(0, sDayGlo.Length - 7) & ".bmp"

                        For i_Copy_From = 16 To SectionEnd(byTEXT, 0) Step 80
                            ' iTEXT_Base counts entries until the name matches; without a match it
                            ' ends past the entries.
                            If GetStringFromBytes(byTEXT, i_Copy_From + 16, -1).Equals(sTEXT, StringComparison.OrdinalIgnoreCase) Then Exit For
                            iTEXT_Base += 1
                        Next
                        ' A match inside the entry count ends the file search; otherwise the next
                        ' file is tried.
                        If iTEXT_Base <= iMaterial_Count Then Exit For
                        iTEXT_Base = -1
                    End If
                Next
                If iTEXT_Base >= 0 Then

                    iTEXT_DayGlo = iMaterial_Count
                    i_Copy_From = 16 + iTEXT_Base * 80
                    i_Copy_To = 16 + iTEXT_DayGlo * 80
                    i_Copy_End = i_Copy_To
                    CopyBytes(byTEXT, byTEXT, i_Copy_From, i_Copy_To, 80)
                    CopyBytes(GetBytesFromString_ASCII(sDayGlo & ".bmp"), byTEXT, 0, i_Copy_End + 16, 64)

                    ' Add the _LM texture if there is one
                    iMaterial_Count += 1
                    sFilename = sPath_BaseModels_Textures & "\" & sDayGlo
                    ' A second copy named with _LM is added only when the base entry's first
                    ' 32-bit value is 256 and a matching _LM file exists.
                    If BitConverter.ToInt32(byTEXT, i_Copy_From + 0) = 256 AndAlso (FileExists(sFilename & "_LM.bmp", False) OrElse FileExists(sFilename & "_LM.dds", False)) Then
                        i_Copy_End = i_Copy_To
                        CopyBytes(byTEXT, byTEXT, i_Copy_From, i_Copy_To, 80)
                        CopyBytes(GetBytesFromString_ASCII(sDayGlo & "_LM.bmp"), byTEXT, 0, i_Copy_End + 16, 64)
                        iMaterial_Count += 1
                    End If


                    ' Ends the list with 34 and updates the length and the count, which includes
                    ' the _LM entry when one was added.
                    CopyBytes(BitConverter.GetBytes(CShort(34)), byTEXT, 0, i_Copy_To, 2)
                    CopyBytes(BitConverter.GetBytes(i_Copy_To - 8), byTEXT, 0, 4, 4)
                    CopyBytes(BitConverter.GetBytes(iMaterial_Count), byTEXT, 0, 10, 2)

                End If
            Else
                ' Other models, or those without a front colour, continue without a day-glo
                ' texture.
                sDayGlo = "*"
            End If
            ' Choosing Yes proceeds without day-glo; choosing No makes AdjustBaseModel_9 fail.
            If sDayGlo = "" AndAlso MsgBox("No DayGo/On texture found for base model """ & model.BaseModel & """.  Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then sDayGlo = "*"
        Else
            ' A model with no TEXT chunk continues unchanged.
            sDayGlo = "*"
        End If
        ' Return success code (not failure code)
        Return Not sDayGlo = ""

    End Function
    ''' <summary>
    ''' Reads ATTA: its length at 4 must be positive, the count at 8 must be 1, and the 16-bit scene
    ''' index is at 12. Both outputs get that index, so the TRAN entry is chosen by the same number.
    ''' </summary>
    Private Function GetSceneForAttachpt_FS9(ByRef model As Model, ByRef nTRAN As Integer, ByRef nSCEN As Integer) As String

        Dim msg As String = ""
        nSCEN = -1
        If byATTA.Length > 0 AndAlso BitConverter.ToInt32(byATTA, 4) > 0 Then
            If BitConverter.ToInt32(byATTA, 8) = 1 Then
                nSCEN = BitConverter.ToInt16(byATTA, 12)
            Else
                msg = "Only a single attachpoint supported.  Multiple attachpoints"
            End If
        End If
        If nSCEN < 0 Then
            If msg = "" Then msg = "Attachpoint not found"
            ' For example, "Attachpoint not found in FS9 base model".
            msg &= " in FS9 base model"
        End If
        nTRAN = nSCEN

        Return msg

    End Function
    ''' <summary>
    ''' Adds one scene per attach colour. Each gets a copy of the attach TRAN entry, an ANIP record,
    ''' an ANIC record and an ATTO object. Offsets are computed for the output file, where TRAN,
    ''' ANIP, ANIC and SCEN follow in that order from iTRAN. i_Local is the BGL flag location from
    ''' AddBGLSection.
    ''' </summary>
    Friend Function Animate_FS9(ByRef model As Model, ByVal nSCEN As Integer, ByVal nTRAN As Integer, ByVal i_Local As Integer, ByVal iTRAN As Integer, _
                                ByRef byTRAN() As Byte, ByRef byANIC() As Byte, ByRef bySCEN() As Byte, ByRef byANIP() As Byte, ByRef byATTA() As Byte, ByRef byATTO() As Byte) As Boolean

        Dim byTemp(-1) As Byte
        Dim by(-1) As Byte
        Dim i As Integer, iSCEN_End As Integer, iANIC_End As Integer, iTRAN_Add As Integer, iSECTION_END As Integer, nTOP As Integer
        Dim iANIP_Start As Integer, iANIP_End As Integer, iANIP_Add As Integer, i_Adjust As Integer
        Dim nANIP As Integer
        Dim nSCEN_NEW As Integer
        Dim iSECTION_LENGTH As Integer
        Dim SCEN_NEXT As Integer, SCEN_NEXT_NEXT As Integer, SCENE_OLD As Integer
        Dim nCHILD_Adjust As Integer
        Dim iSCENE_Start As Integer, iSCENE_Last As Integer, nSCENE_Start As Integer
        Dim sAttachPtName As String
        Dim s() As String
        Dim iATTACHPT As Integer

        If nSCEN >= 0 And nTRAN >= 0 Then

            nTOP = 0
            ' Scans the leading 6-byte ANIC records that start with 198 for the highest TRAN index
            ' they use; with 3 and 5, the new entries start at index 6.
            For i = 8 To SectionEnd(byANIC, 0) Step 6
                If byANIC(i) = 198 Then
                    If BitConverter.ToInt16(byANIC, i + 2) > nTOP Then nTOP = BitConverter.ToInt16(byANIC, i + 2)
                    If BitConverter.ToInt16(byANIC, i + 4) > nTOP Then nTOP = BitConverter.ToInt16(byANIC, i + 4)
                Else
                    Exit For
                End If
            Next
            nCHILD_Adjust = nTOP + 1

            ' Add a null entry to the top of each TRAN
            For i = 0 To 16
                CopyBytes(BitConverter.GetBytes(CInt(0)), byTRAN, 0, nCHILD_Adjust * 64 + 8 + i, 4)
            Next

            ' Update TRAN header
            CopyBytes(BitConverter.GetBytes((nCHILD_Adjust + CInt(listAttachpt_Colors.Count)) * 64), byTRAN, 0, 4, 4)

            ' iTRAN is where TRAN will be written in the output, so this is the output offset of
            ' ANIP.
            iTRAN_Add = iTRAN + BitConverter.ToInt32(byTRAN, 4) + 8 'Length of TRAN
            iANIP_Start = BitConverter.ToInt32(byANIP, 4) + 8   'Length of ANIP
            iANIP_End = iANIP_Start
            ' AddAnimations_FS9 returns the grown ANIP size, so iANIP_Add is the output offset of
            ' ANIC.
            iANIP_Add = iTRAN_Add + AddAnimations_FS9(model, byANIP, nANIP)
            ' Now the output offset of the first added ANIP record.
            iTRAN_Add += iANIP_End


            sAttachPtName = GetAttachPointName_Scen(model, byATTA, nSCEN)
            nSCEN_NEW = sAttachPtName.Length

            ' Each pass uses the next TRAN slot, starting at nCHILD_Adjust.
            For iATTACHPT = 0 To listAttachpt_Colors.Count - 1

                ' Each new TRAN entry starts as a copy of the 64-byte attach entry.
                CopyBytes(byTRAN, byTRAN, nTRAN * 64 + 8, nCHILD_Adjust * 64 + 8, 64)
                nSCENE_Start = BitConverter.ToInt16(bySCEN, 8)

                If iATTACHPT = 0 Then
                    ' First variant modifies existing ATTACHPT scene.  
                    CopyBytes(BitConverter.GetBytes(nCHILD_Adjust), byATTA, 0, 12, 2)
                Else
                    ' If there are more than 1 variant, keep the original SCEN but add additional variants as new "child" scene(s).
                    For iSCENE_Start = 12 To (BitConverter.ToInt32(byATTA, 8) * 4) + 11 Step 4
                        ' The index table grows by 4 bytes, so each entry's 16-bit name offset at
                        ' +2 grows by 4.
                        CopyBytes(BitConverter.GetBytes(BitConverter.ToInt32(byATTA, iSCENE_Start + 2) + 4), byATTA, 0, iSCENE_Start + 2, 2)
                    Next
                    ' After the For loop, iSCENE_Start points just past the table, where the new
                    ' entry goes.
                    CopyBytes(BitConverter.GetBytes(nCHILD_Adjust), byATTA, 0, iSCENE_Start, 2)
                    CopyBytes(BitConverter.GetBytes(iSECTION_LENGTH + 4), byATTA, 0, iSCENE_Start, 2)
                    ' Variants are named by appending "_" and their index to the original name,
                    ' e.g. "<name>_2".
                    sAttachPtName = sAttachPtName.Substring(0, nSCEN_NEW) & "_" & iATTACHPT.ToString
                    CopyBytes(GetBytesFromString_ASCII(sAttachPtName), byTemp, 0, iSECTION_LENGTH, -1)
                    CopyBytes(BitConverter.GetBytes(CInt(0)), byTemp, 0, iSECTION_LENGTH, 1)

                    ' Restores the name data saved on the first pass after the enlarged table.
                    CopyBytes(byTemp, byATTA, 0, iSCENE_Start, iSECTION_LENGTH)
                    nTOP = BitConverter.ToInt32(byATTA, 8)
                    CopyBytes(BitConverter.GetBytes(nTOP + 1), byATTA, 0, 8, 4)
                    CopyBytes(BitConverter.GetBytes(iSCENE_Start - 8), byATTA, 0, 4, 4)
                End If

                ' Save ATTO
                s = Split(listAttachpt_Colors(iATTACHPT), "|")
                ' The first "|"-separated field of the colour entry selects the ATTO colour.
                MakeATTO(model, byATTO, s(0), sAttachPtName, "")

                If iATTACHPT = 0 Then
                    ' Saves the ATTA bytes after the index table so later variants can rebuild it.
                    iSCENE_Start = 12 + BitConverter.ToInt32(byATTA, 8) * 4
                    iSECTION_LENGTH = SectionLength(byATTA, 0) - iSCENE_Start
                    CopyBytes(byATTA, byTemp, iSCENE_Start, 0, iSECTION_LENGTH)
                    SCENE_OLD = nSCEN * 12 + 10
                    ' Stores the index the new scene is about to receive into the attach scene
                    ' entry's word at +2.
                    CopyBytes(BitConverter.GetBytes(BitConverter.ToInt16(bySCEN, 8)), bySCEN, 0, SCENE_OLD + 2, 2)
                End If

                ' Scenes
                CopyBytes(BitConverter.GetBytes(CInt(BitConverter.ToInt32(bySCEN, 4) + 12)), bySCEN, 0, 4, 4)
                ' Scene entries are 12 bytes from offset 10; the count is the 16-bit value at 8.
                iSCENE_Start = nSCENE_Start * 12 + 10

                CopyBytes(BitConverter.GetBytes(CInt(nSCENE_Start + 1)), bySCEN, 0, 8, 2)
                CopyBytes(BitConverter.GetBytes(nSCENE_Start), bySCEN, 0, iSCENE_Start + 0, 2)
                CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iSCENE_Start + 2, 2)
                ' Each new scene links to the next through its word at +4; the last one gets -1.
                If iATTACHPT < listAttachpt_Colors.Count - 1 Then
                    CopyBytes(BitConverter.GetBytes(CInt(nSCENE_Start + 1)), bySCEN, 0, iSCENE_Start + 4, 2)
                Else
                    CopyBytes(BitConverter.GetBytes(-1), bySCEN, 0, iSCENE_Start + 4, 2)
                End If

                ' ANIC
                iSCENE_Last = iSCENE_Start
                ' The new ANIC record is appended here and its offsets are measured from its own
                ' output position.
                i = SectionEnd(byANIC, 0) + 1
                iANIC_End = i

                CopyBytes(BitConverter.GetBytes(CShort(&HC3)), byANIC, 0, i, 2)
                ' The distance back to the flag words in BGL; the following value iATTACHPT*4
                ' selects this attach point's word.
                CopyBytes(BitConverter.GetBytes(i_Local - (iANIP_Add + i - 2)), byANIC, 0, i, 4)
                CopyBytes(BitConverter.GetBytes(iATTACHPT * 4), byANIC, 0, i, 4)
                ' The distance to the first added ANIP record; nANIP*iATTACHPT then selects this
                ' record.
                CopyBytes(BitConverter.GetBytes(iTRAN_Add - (iANIP_Add + i - 10)), byANIC, 0, i, 4)
                CopyBytes(BitConverter.GetBytes(nANIP * iATTACHPT), byANIC, 0, i, 4)
                CopyBytes(BitConverter.GetBytes(CInt(0)), byANIC, 0, i, 4 + 8)
                CopyBytes(BitConverter.GetBytes(nCHILD_Adjust), byANIC, 0, i, 2)
                CopyBytes(BitConverter.GetBytes(i - 8), byANIC, 0, 4, 4)        ' Section length

                ' Size of the added record; SCEN follows ANIC, so every backward offset from SCEN
                ' grows by this amount.
                i_Adjust = i - iANIC_End
                SCEN_NEXT = 10
                iSCEN_End = SectionEnd(bySCEN, 0)
                Do While SCEN_NEXT < iSCEN_End
                    ' The new scene gets the record size at +6 and a negative offset at +8 back to
                    ' the record just appended.
                    If BitConverter.ToInt16(bySCEN, SCEN_NEXT + 0) = nSCENE_Start Then
                        CopyBytes(BitConverter.GetBytes(i_Adjust), bySCEN, 0, SCEN_NEXT + 6, 2)
                        iSECTION_END = -SCEN_NEXT - i_Adjust
                        SCEN_NEXT_NEXT = BitConverter.ToInt16(bySCEN, SCEN_NEXT + 4)
                        iSCENE_Last = SCEN_NEXT
                    Else
                        iSECTION_END = BitConverter.ToInt32(bySCEN, SCEN_NEXT + 8)
                        ' Existing backward offsets become more negative by the record size.
                        If iSECTION_END < 0 Then
                            iSECTION_END -= i_Adjust
                        Else
                            iSECTION_END -= (iSCEN_End + 1 - SCEN_NEXT)
                            iSECTION_END -= (SCEN_NEXT + iANIP_Add)
                        End If
                    End If
                    CopyBytes(BitConverter.GetBytes(iSECTION_END), bySCEN, 0, SCEN_NEXT + 8, 4)
                    SCEN_NEXT += 12
                Loop
                ' The next variant uses the next TRAN slot.
                nCHILD_Adjust += 1
            Next

            ' Pads ATTA to an even length after its names grew.
            AlignToWord(byATTA, 0)

        End If
        Return True

    End Function

    ''' <summary>
    ''' Appends one ANIP record per attach colour, using -1.0 (looping), -100.0 and 1.0 as fixed
    ''' values. nANIP receives the first record's size, and the function returns the new end offset,
    ''' which is also the chunk's total size.
    ''' </summary>
    Private Function AddAnimations_FS9(ByRef model As Model, ByRef byANIP() As Byte, ByRef nANIP As Integer) As Integer

        Dim lx As Single, ly As Single, lz As Single

        Dim iANIP_End As Integer, i_Animate As Integer, i_Posn As Integer
        Dim iANIP_Start As Integer
        iANIP_Start = BitConverter.ToInt32(byANIP, 4) + 8
        iANIP_End = iANIP_Start
        For i_Animate = 0 To listAttachpt_Colors.Count - 1
            CopyBytes(BitConverter.GetBytes(1), byANIP, 0, iANIP_Start, 2)
            CopyBytes(BitConverter.GetBytes(-1.0!), byANIP, 0, iANIP_Start, 4)         ' Looping
            CopyBytes(BitConverter.GetBytes(CInt(0)), byANIP, 0, iANIP_Start, 16 * 4)
            CopyBytes(BitConverter.GetBytes(2), byANIP, 0, iANIP_Start, 2)
            CopyBytes(BitConverter.GetBytes(CInt(0)), byANIP, 0, iANIP_Start, 4)
            CopyBytes(BitConverter.GetBytes(CInt(0)), byANIP, 0, iANIP_Start, 4)
            CopyBytes(BitConverter.GetBytes(-100.0!), byANIP, 0, iANIP_Start, 4)
            CopyBytes(BitConverter.GetBytes(CInt(0)), byANIP, 0, iANIP_Start, 4)
            CopyBytes(BitConverter.GetBytes(1.0!), byANIP, 0, iANIP_Start, 4)
            i_Posn = i_Animate
            ' Types 4 and 5 share one light position between two colours: colours 0 and 1 use
            ' position 0, colours 2 and 3 position 1.
            If model.Type = 4 Or model.Type = 5 Then i_Posn = i_Animate \ 2
            If ParseLightPosn(model, i_Posn, lx, ly, lz) Then
                ' The position is stored as lx, -lz, ly, swapping Y and Z and negating the new Y.
                CopyBytes(BitConverter.GetBytes(lx), byANIP, 0, iANIP_Start, 4)
                CopyBytes(BitConverter.GetBytes(-lz), byANIP, 0, iANIP_Start, 4)
                CopyBytes(BitConverter.GetBytes(ly), byANIP, 0, iANIP_Start, 4)
            End If
            If i_Animate = 0 Then nANIP = iANIP_Start - iANIP_End

        Next
        ' The chunk length excludes its 8-byte tag and length.
        CopyBytes(BitConverter.GetBytes(iANIP_Start - 8), byANIP, 0, 4, 4)
        Return iANIP_Start


    End Function


End Module
