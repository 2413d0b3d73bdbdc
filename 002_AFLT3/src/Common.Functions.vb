' Holds the module-wide helpers that read and patch FS9 BGL byte data, load and save light model
' .ini text, read and write the library XML index, and build P3D XML fragments. Initialize_OpCodes
' must run first: it fills aOpCodes, which OpCodeSize reads to get each instruction's length, and
' FindOpCode relies on those lengths to walk a BGL section's control flow. INI2Model parses a
' model file into a Common.Model and then calls AddLightChars to complete it from listLights.
' MakeModelIni writes the same keys back out. MakeListLibrary and SaveListLibrary read and write
' the same ModelData layout.
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Xml

Partial Module Common
#Region "Lookups"
    ''' <summary>
    ''' Holds 256 slots indexed by opcode value 0 to 255. Until Initialize_OpCodes runs, every slot
    ''' has Size 0, so OpCodeSize reports every opcode as zero-length and FindOpCode treats all of
    ''' them as unknown.
    ''' </summary>
    Friend aOpCodes(255) As SOPCODE
#End Region

#Region "BGL Opcode Functions"
    ''' <summary>
    ''' Fills aOpCodes with the name and byte length of each FS9 BGL opcode. A negative length
    ''' marks the variable-length ones that OpCodeSize works out; unknown opcodes keep length 0.
    ''' </summary>
    Friend Sub Initialize_OpCodes()
        ' Each entry is a hex code, a name and a byte length separated by single spaces. A name
        ' containing a space would shift the Split fields.
        Dim aTable() As String = {"00 EOF 2", "02 NOOP 2", "05 SURFACE 2", "06 SPNT 8", "07 CPNT 8", "08 CLOSURE 2",
            "0D JUMP 4", "0E DEFRES 8", "0F STRRES 4", "10 CNTRES 4", "14 SCOLOR 4", "17 BRIGHTNESS 4",
            "1C IFIN2 16", "1E HAZE 4", "21 IFIN3 22", "22 RETURN 2", "23 CALL 4", "24 IFIN1 10",
            "25 SEPARATION_PLANE 14", "2D BGL_LIGHT 44", "2E LOAD 4", "2F SCALE 32", "32 PERSPECTIVE 2",
            "33 SETWRD 6", "34 SUPER_SCALE 10", "38 CONCAVE 2", "39 IFMSK 8", "3B VINSTANCE 6",
            "46 POINT_VICALL 22", "50 GCOLOR 4", "51 LCOLOR 4", "52 SCOLOR24 6", "5F IFSIZEV 8",
            "88 JUMP_32 6", "89 VAR_BASE_32 6", "8A CALL_32 6", "96 CRASH_START -1", "9D VAR_BASE_OVERRIDE 6", "9E BGL_INTERPOLATE 14",
            "9F LOCAL_BASE_32 6", "A0 ZBIAS 4", "AE TRANSFORM_END 2", "AF TRANSFORM_MATRIX 50",
            "B3 IFIN_32 12", "B5 VERTEX_LIST -1", "B6 MATERIAL_LIST -1", "B7 TEXTURE_LIST -1",
            "B8 SET_MATERIAL 6", "B9 DRAW_TRILIST -1", "BA DRAW_LINELIST -1", "BB DRAW_POINTLIST -1",
            "BC BEGIN 6", "BD END 2", "BF CRASH_LIST -1", "C4 SET_MATRIX_INDIRECT 4", "C6 TAG 4"}
        ' Every slot gets a placeholder first, so an opcode missing from the table still has a
        ' name such as OPCODE_03 and a length of 0.
        For i As Integer = 0 To aOpCodes.GetUpperBound(0)
            aOpCodes(i) = New SOPCODE("OPCODE_" & i.ToString("X2"), 0)
        Next
        For Each sEntry As String In aTable
            Dim aField() As String = sEntry.Split(" "c)
            ' Example: "2D BGL_LIGHT 44" stores name BGL_LIGHT and size 44 at index &H2D = 45,
            ' replacing the placeholder. A code repeated in the table simply overwrites the
            ' earlier entry.
            aOpCodes(Convert.ToInt32(aField(0), 16)) = New SOPCODE(aField(1), CShort(aField(2)))
        Next
    End Sub

    ''' <summary>
    ''' Returns the byte length of the instruction at iOffset. This is the table size when positive,
    ''' a size computed from counts stored in data when negative, 0 for opcodes the table doesn't
    ''' list, and -1 when nOpCode is outside 0 to 255. data must hold the count fields read at
    ''' iOffset.
    ''' </summary>
    Friend Function OpCodeSize(ByVal nOpCode As Integer, ByRef data() As Byte, ByVal iOffset As Integer) As Integer
        Dim nAdd As Integer
        Dim nSize As Integer

        If nOpCode >= 0 And nOpCode <= aOpCodes.GetUpperBound(0) Then
            nSize = aOpCodes(nOpCode).Size
            If nSize < 0 Then
                ' The three draw opcodes take a UInt16 count at offset 6 and use two bytes per
                ' item plus 8: a count of 30 gives 2 * 30 + 8 = 68.
                If nOpCode = &HBB Or nOpCode = &HBA Or nOpCode = &HB9 Then
                    nSize = 2 * BitConverter.ToUInt16(data, iOffset + 6) + 8
                Else
                    ' The other variable-length opcodes read a UInt16 count at offset 2, multiply
                    ' it by a per-opcode size and add nAdd, which is 8 unless a case changes it.
                    nAdd = 8
                    Select Case nOpCode
                        Case &HB6
                            nSize = 68
                        Case &HB7
                            nSize = 80
                        Case &HB5
                            nSize = 32
                        Case &HBF
                            nSize = 44
                            nAdd = 4
                        Case &H96
                            nSize = 1
                            nAdd = 0
                        Case Else
                            ' Reached only if a negative size is added to the table without a
                            ' matching case here. The user is warned, and the length falls back to
                            ' 2 * count.
                            MsgBox("Need OpCodeSize calculation For &H" & Format(nOpCode, "x2"), MsgBoxStyle.Critical)
                            nSize = 2
                            nAdd = 0
                    End Select
                    ' Example: MATERIAL_LIST (&HB6) with a count of 3 gives 68 * 3 + 8 = 212.
                    ' CRASH_START (&H96) with a count of 40 gives 1 * 40 + 0 = 40.
                    nSize = nSize * BitConverter.ToUInt16(data, iOffset + 2) + nAdd
                End If
            End If
        Else
            ' FindOpCode passes a 16-bit value, so any opcode word whose high byte is nonzero
            ' lands here.
            nSize = -1
        End If

        Return nSize

    End Function

    ''' <summary>
    ''' Walks the instructions of the first BGL section in data, following jumps, calls and returns.
    ''' It returns the offset of the nOccurrence-th instruction (counting from 1) whose 16-bit value
    ''' equals opcode, or -1 when the section isn't found or fewer matches are reached. Matches are
    ''' counted in the order the walk visits them, and bytes the walk never reaches are not
    ''' examined.
    ''' </summary>
    Friend Function FindOpCode(ByVal opcode As UShort, ByRef data() As Byte, ByVal nOccurrence As Integer) As Integer

        Dim bVisited() As Boolean
        Dim bErrorShown As Boolean = False
        Dim iPos, iEnd, iNext, iFound As Integer
        Dim listErrors As New List(Of Integer)
        Dim listBranches As List(Of Integer)
        Dim listReturns As New List(Of Integer)
        listBranches = New List(Of Integer)
        Dim nCount As Integer = 0
        iFound = -1
        ' When iPos is not positive, no BGL section was located and the function returns -1
        ' without scanning.
        iPos = FindSectionInRIFF(data, 0, "BGL ", "", 1)
        Dim nOp As UShort

        If iPos > 0 Then
            iEnd = SectionEnd(data, iPos)
            ' Keeps one flag per byte offset up to iEnd so that no instruction is processed twice;
            ' this ends loops and paths that merge.
            ReDim bVisited(iEnd)
            ' The first instruction is taken 8 bytes past the section's position.
            listBranches.Add(iPos + 8)

            ' listBranches is a queue of pending start offsets. Each pass takes the oldest one and
            ' follows it until the section end, a visited offset, a RETURN with nothing to pop, or
            ' the wanted match.
            Do While listBranches.Count > 0
                iPos = listBranches(0)
                listBranches.RemoveAt(0)

                Do While iPos < iEnd
                    If bVisited(iPos) Then Exit Do
                    nOp = BitConverter.ToUInt16(data, iPos)
                    If nOp = opcode Then
                        nCount += 1
                        ' After a match the outer loop still drains the remaining branches. Later
                        ' matches only push nCount past nOccurrence, so iFound is not replaced.
                        If nCount = nOccurrence Then
                            iFound = iPos
                            Exit Do
                        End If
                    End If

                    bVisited(iPos) = True

                    ' A size of zero or less (an unknown or out-of-range opcode) fails the next
                    ' test and goes to the skip branch below.
                    iNext = iPos + OpCodeSize(nOp, data, iPos)
                    If iNext > iPos Then
                        bErrorShown = False
                        Select Case nOp
                            ' RETURN resumes at the most recently pushed return address.
                            ' listReturns is shared by every queued branch, so an address pushed
                            ' on one path may be popped on another. With nothing to pop, the path
                            ' ends by moving to iEnd.
                            Case &H22
                                If listReturns.Count > 0 Then
                                    iNext = listReturns(listReturns.Count - 1)
                                    listReturns.RemoveAt(listReturns.Count - 1)
                                Else
                                    iNext = iEnd
                                End If
                            ' Conditional opcodes fall through to the next instruction and queue
                            ' their other target. The target is a signed 16-bit offset at +2,
                            ' relative to the opcode's own position: an IFIN1 at 0x100 holding
                            ' 0x40 queues 0x140.
                            Case &H39, &H5F, &H24, &H1C
                                listBranches.Add(iPos + BitConverter.ToInt16(data, iPos + 2))
                            Case &HB3
                                ' Works the same way as the 16-bit conditionals but uses a signed
                                ' Int32 offset.
                                listBranches.Add(iPos + BitConverter.ToInt32(data, iPos + 2))
                            Case &HD
                                ' Unconditional jumps replace the fall-through with the relative
                                ' target instead of queueing it.
                                iNext = iPos + BitConverter.ToInt16(data, iPos + 2)
                            Case &H88
                                iNext = iPos + BitConverter.ToInt32(data, iPos + 2)
                            ' Call-type opcodes push the address of the following instruction for
                            ' a later RETURN, then continue at the relative target.
                            Case &H23, &H46, &H3B
                                listReturns.Add(iPos + OpCodeSize(nOp, data, iPos))
                                iNext = iPos + BitConverter.ToInt16(data, iPos + 2)
                            Case &H8A
                                listReturns.Add(iPos + OpCodeSize(nOp, data, iPos))
                                iNext = iPos + BitConverter.ToInt32(data, iPos + 2)
                        End Select
                    Else
                        ' Unknown opcodes are stepped over 2 bytes at a time. The prompt appears
                        ' once per run of consecutive unknown opcodes, because any known opcode
                        ' resets bErrorShown. Choosing Cancel ends the whole program.
                        If Not listErrors.Contains(iPos) Then
                            listErrors.Add(iPos)
                            iNext = iPos + 2
                            If Not bErrorShown AndAlso MsgBox("Unknown opcode (""" & nOp.ToString("x2") & """) at address 0h" & iPos.ToString("x8") & ".", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                                End
                            Else
                                bErrorShown = True
                            End If
                        Else
                            iNext = iPos + 2
                        End If
                    End If
                    iPos = iNext
                Loop
            Loop
        End If

        Return iFound

    End Function

    ''' <summary>
    ''' Splits entry iLightPosn of the light type's Posn list, written as "x/y/z", into three
    ''' Singles returned through nX, nY and nZ. Values parse with the current culture and are
    ''' multiplied by 0.304801 when Dims_M is False: "10/0/-2" becomes 3.04801, 0 and -0.609602. A
    ''' missing or non-numeric part shows a message and returns False, and any outputs already
    ''' assigned keep their new values.
    ''' </summary>
    Friend Function ParseLightPosn(ByRef model As Common.Model, ByVal iLightPosn As Integer, ByRef nX As Single, ByRef nY As Single, ByRef nZ As Single) As Boolean

        Dim bOK As Boolean = True
        Dim iSlash, i As Integer
        Dim nFactor As Single
        Dim oLight As Common.Light = listLights(model.LightTypeIndex)
        Dim nValue As Single
        Dim sPosn As String

        If listLights(model.LightTypeIndex).Dims_M Then
            nFactor = 1.0F
        Else
            nFactor = 0.304801F
        End If

        ' The added slash terminates the third value, so each of the three fields ends at a slash.
        ' With fewer fields, IndexOf returns -1, Substring throws and the Catch reports the error.
        sPosn = oLight.Posn(iLightPosn) & "/"
        Try
            For i = 0 To 2
                iSlash = sPosn.IndexOf("/")
                nValue = Single.Parse(sPosn.Substring(0, iSlash).Trim()) * nFactor
                If i = 0 Then
                    nX = nValue
                ElseIf i = 1 Then
                    nY = nValue
                Else
                    nZ = nValue
                End If
                ' Appending a space keeps Substring(iSlash + 1) in range when the slash is the
                ' last character.
                sPosn = (sPosn & " ").Substring(iSlash + 1)
            Next
        Catch ex As Exception
            MsgBox("""Types.txt"" contains invalid positional data For light type " & oLight.Name & """.")
            bOK = False
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Reads the Int32 length stored 4 bytes into the chunk at iStart and returns the chunk end,
    ''' iStart + length + 8, or 0 when data is empty. Example: iStart 12 with length 21 gives 41.
    ''' Because that is odd, a zero byte is written at offset 41 and iEnd - iStart - 8 is stored
    ''' back into the length field. data must already extend to iEnd for that write.
    ''' </summary>
    Friend Function AlignToWord(ByRef data() As Byte, ByVal iStart As Integer) As Integer

        Dim iEnd As Integer

        If data.Length > 0 Then
            iEnd = iStart + BitConverter.ToInt32(data, iStart + 4) + 8
            If (iEnd And 1) > 0 Then
                CopyBytes(BitConverter.GetBytes(0), data, 0, iEnd, 1)
                CopyBytes(BitConverter.GetBytes(iEnd - iStart - 8), data, 0, iStart + 4, 4)
            End If
        End If

        Return iEnd

    End Function
#End Region

#Region "Read/Write .INI File Functions"
    ''' <summary>
    ''' Loads sPath_Lights_INI\sElementName.ini into a new Model. It returns Nothing when
    ''' ReadTextFile_List returns 0 or less, or when any step inside the Try throws. Each line is
    ''' split at its first '=', and keys match the INI_ constants ignoring case. Lines with no key
    ''' and unknown keys are skipped, and a repeated key overwrites the earlier value.
    ''' </summary>
    Friend Function INI2Model(ByVal sElementName As String, ByVal fFSver As Integer) As Common.Model

        Dim iEquals As Integer
        Dim oLight As Common.Light
        Dim listINI As List(Of String)
        Dim oModel As Common.Model = Nothing
        oLight = New Common.Light
        listINI = New List(Of String)
        Dim sKey, sValue As String

        If ReadTextFile_List(sPath_Lights_INI & "\" & sElementName & ".ini", listINI) > 0 Then
            oModel = New Common.Model
            oModel.ElementName = sElementName
            Try
                sKey = ""
                For Each sLine As String In listINI
                    iEquals = sLine.IndexOf("=")
                    If iEquals > 0 Then
                        sKey = sLine.Substring(0, iEquals).Trim()
                        sValue = sLine.Substring(iEquals + 1).Trim()
                        If sKey.Equals(INI_BASEMODEL, StringComparison.OrdinalIgnoreCase) Then
                            oModel.BaseModel = sValue
                        ElseIf sKey.Equals(INI_KILL_SHADOW, StringComparison.OrdinalIgnoreCase) Then
                            oModel.KillShadow = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
                        ElseIf sKey.Equals(INI_TYPE, StringComparison.OrdinalIgnoreCase) Then
                            oLight.Name = sValue
                            ' BinarySearch needs listLights sorted with Compare_Light. A name that
                            ' isn't found gives a negative index, which makes AddLightChars throw,
                            ' so the method returns Nothing.
                            oModel.LightTypeIndex = listLights.BinarySearch(oLight, New Common.Compare_Light)
                        ElseIf sKey.Equals(INI_LIGHT_ONLY, StringComparison.OrdinalIgnoreCase) Then
                            oModel.LightOnly = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
                        ElseIf sKey.Equals(INI_ALL_IN_ONE, StringComparison.OrdinalIgnoreCase) And sValue = "True" Then
                            oModel.AttToScenery = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
                        ElseIf sKey.Equals(INI_COLOR_FRONT, StringComparison.OrdinalIgnoreCase) Then
                            oModel.Color_Front = sValue
                        ElseIf sKey.Equals(INI_COLOR_BACK, StringComparison.OrdinalIgnoreCase) Then
                            oModel.Color_Back = sValue
                        ElseIf sKey.Equals(INI_QTY_BULBS, StringComparison.OrdinalIgnoreCase) Then
                            ' TryParse stores 0 when parsing fails, so an unreadable number
                            ' replaces the field's default with 0.
                            Integer.TryParse(sValue, oModel.QtyBulbs)
                        ElseIf sKey.Equals(INI_HEADING, StringComparison.OrdinalIgnoreCase) Then
                            ' Replacing '.' with sDecSep lets values written with a period parse
                            ' in the local culture. A failed parse sets Heading to 0, not its -1
                            ' default.
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Heading)
                        ElseIf sKey.Equals(INI_STROBE_SEQUENCE, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue, oModel.Strobe_Sequence)
                        ElseIf sKey.Equals(INI_START_SEED, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue, oModel.Start_Seed)
                        ElseIf sKey.Equals(INI_STROBE_FLASHES, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue, oModel.Strobe_Flashes)
                        ElseIf sKey.Equals(INI_BEACON_PERIOD, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue, oModel.Beacon_Period)
                        ElseIf sKey.Equals(INI_BEACON_ON_SEC, StringComparison.OrdinalIgnoreCase) Then
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Beacon_On_Sec)
                        ElseIf sKey.Equals(INI_BEACON_STROBES, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue, oModel.Beacon_Strobes)
                        ElseIf sKey.Equals(INI_SPREAD_H, StringComparison.OrdinalIgnoreCase) Then
                            ' The spread fields are Integers, so a fractional value such as "12.5"
                            ' fails TryParse and becomes 0.
                            Integer.TryParse(sValue.Replace(".", sDecSep), oModel.Spread_H)
                        ElseIf sKey.Equals(INI_SPREAD_V, StringComparison.OrdinalIgnoreCase) Then
                            Integer.TryParse(sValue.Replace(".", sDecSep), oModel.Spread_V)
                        ElseIf sKey.Equals(INI_TILT, StringComparison.OrdinalIgnoreCase) Then
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Slope)
                        ElseIf sKey.Equals(INI_LOD_SIZE_MIN, StringComparison.OrdinalIgnoreCase) Then
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Size_Min)
                        ElseIf sKey.Equals(INI_LOD_SIZE_MAX, StringComparison.OrdinalIgnoreCase) Then
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Size_Max)
                        ElseIf sKey.Equals(INI_LOD_RANGE, StringComparison.OrdinalIgnoreCase) Then
                            Single.TryParse(sValue.Replace(".", sDecSep), oModel.Range_NM)
                            ' Ranges above 100 are divided by 1670, with a floor of 1: 3340
                            ' becomes 2, and 120 becomes 1 instead of about 0.072.
                            If oModel.Range_NM > 100.0F Then oModel.Range_NM = Math.Max(oModel.Range_NM / 1670.0F, 1.0F)
                        ElseIf sKey.Equals(INI_GUID_CALL, StringComparison.OrdinalIgnoreCase) Then
                            oModel.Guid_Call = sValue
                        ElseIf sKey.Equals(INI_GUID_ATTACH, StringComparison.OrdinalIgnoreCase) Then
                            oModel.Guid_Attach = sValue
                        ElseIf sKey.Equals(INI_USE_EFFECT, StringComparison.OrdinalIgnoreCase) Then
                            oModel.Effect = sValue
                        End If
                    End If
                Next

                ' Runs only after every line has been read, because it needs LightTypeIndex and
                ' fills Size_Min, Size_Max and Range_NM only where they are still 0.
                AddLightChars(oModel)

                ' A leading '%' is dropped from MdlName, while ElementName keeps the name as
                ' given.
                If sElementName.StartsWith("%") Then
                    sElementName = sElementName.Substring(1)
                    oModel.MdlName = sElementName
                Else
                    oModel.MdlName = sElementName
                End If

            Catch ex As Exception
                oModel = Nothing
                MsgBox(".ini file For """ & sElementName & """ appears To contain invalid data")
            End Try
        End If

        Return oModel

    End Function

    ''' <summary>
    ''' Sets model.Type from the light type's Style, ignoring case, and leaves Type unchanged when
    ''' Style matches none of the ten strings. It then fills any LOD value the model left at 0 from
    ''' the light type and always copies the PCL flag. A light-type value that is empty or not a
    ''' number parses to 0, so that model field stays 0.
    ''' </summary>
    Friend Sub AddLightChars(ByRef model As Common.Model)

        Dim oLight As Common.Light = listLights(model.LightTypeIndex)

        If oLight.Style.Equals(TYPE_STRING_OMNI, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_OMNI
        ElseIf oLight.Style.Equals(TYPE_STRING_APPROACH, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_APPROACH
        ElseIf oLight.Style.Equals(TYPE_STRING_SPLIT, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_SPLIT
        ElseIf oLight.Style.Equals(TYPE_STRING_STROBE, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_STROBE
        ElseIf oLight.Style.Equals(TYPE_STRING_STROBE_UNI, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_STROBE_UNI
        ElseIf oLight.Style.Equals(TYPE_STRING_PAPI, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_PAPI
        ElseIf oLight.Style.Equals(TYPE_STRING_VASI, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_VASI
        ElseIf oLight.Style.Equals(TYPE_STRING_WIGWAG, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_WIGWAG
        ElseIf oLight.Style.Equals(TYPE_STRING_BEACON, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_BEACON
        ElseIf oLight.Style.Equals(TYPE_STRING_BEACON_S, StringComparison.OrdinalIgnoreCase) Then
            model.Type = TYPE_FLAG_BEACON_S
        End If

        If model.Size_Min = 0.0F Then Single.TryParse(oLight.Size_Min, model.Size_Min)
        If model.Size_Max = 0.0F Then Single.TryParse(oLight.Size_Max, model.Size_Max)
        If model.Range_NM = 0.0F Then Single.TryParse(oLight.Range_NM, model.Range_NM)
        model.PCL = oLight.PCL

    End Sub

    ''' <summary>
    ''' Writes one key per line joined by CRLF, with no line break after Kill Shadow, using the same
    ''' key text INI2Model reads. Optional lines are left out at their unset values: Heading or
    ''' Slope below 0, both spreads at 0, all three LOD values at 0, and beacon values of 0 or less.
    ''' Because Heading defaults to -1 and is then omitted, reading the file back keeps it at -1.
    ''' Numbers use the current culture's ToString.
    ''' </summary>
    Friend Function MakeModelIni(ByVal model As Common.Model) As String

        '** Converts "model" into a .INI file
        '** Returns string

        Dim sINI As String
        Dim listINI As New List(Of String)

        ' Type is written as the light type's name, which INI2Model looks up again by binary
        ' search. Use Effect comes from the module field sUseEffect, not model.Effect.
        sINI = "Type=" & listLights(model.LightTypeIndex).Name & vbCrLf &
                "Guid to Call=" & model.Guid_Call & vbCrLf &
                "Guid to Attach=" & model.Guid_Attach & vbCrLf &
                "Light Only=" & model.LightOnly.ToString & vbCrLf &
                "All in One=" & model.AttToScenery.ToString & vbCrLf &
                "Use Effect=" & sUseEffect & vbCrLf &
                "No. Bulbs=" & model.QtyBulbs.ToString & vbCrLf
        sINI &= "Strobe Firing Sequence=" & model.Strobe_Sequence.ToString & vbCrLf &
                "Total Strobe Flashes=" & model.Strobe_Flashes.ToString & vbCrLf &
                "Start Seed=" & model.Start_Seed.ToString & vbCrLf
        If model.Color_Front <> "" Then sINI &= "Color_Front=" & model.Color_Front & vbCrLf
        If model.Color_Back <> "" Then sINI &= "Color_Back=" & model.Color_Back & vbCrLf
        If model.Heading >= 0 Then sINI &= "Heading (deg.)=" & model.Heading.ToString & vbCrLf
        If model.Slope >= 0 Then sINI &= "Slope (deg.)=" & model.Slope.ToString & vbCrLf
        If model.Spread_H > 0 Or model.Spread_V > 0 Then
            sINI &= "Horizontal Spread (deg.)=" & model.Spread_H.ToString & vbCrLf &
                    "Vertical Spread (deg.)=" & model.Spread_V.ToString & vbCrLf
        End If
        If model.Size_Min > 0 Or model.Size_Max > 0 Or model.Range_NM > 0 Then
            sINI &= "LOD-Variable Size - Min (m.)=" & model.Size_Min.ToString & vbCrLf &
                    "LOD-Variable Size - Max (m.)=" & model.Size_Max.ToString & vbCrLf &
                    "LOD-Variable Range (nm.)=" & model.Range_NM.ToString & vbCrLf
        End If
        If model.Beacon_Period > 0 Then sINI &= "Beacon Period (sec.)=" & model.Beacon_Period.ToString & vbCrLf
        If model.Beacon_On_Sec > 0 Then sINI &= "Beacon On (sec.)=" & model.Beacon_On_Sec.ToString & vbCrLf
        If model.Beacon_Strobes > 0 Then sINI &= "Beacon Strobes/min.=" & model.Beacon_Strobes.ToString & vbCrLf
        sINI &= "Base Model Name=" & model.BaseModel & vbCrLf & "Kill Shadow=" & model.KillShadow.ToString

        Return sINI

    End Function
#End Region


#Region "MakeListLibrary"
    ''' <summary>
    ''' Reads the library XML at sFile_Library and rebuilds listLibrary with one Library per
    ''' ModelData element. Its name attribute becomes Guid and its sourceFile attribute becomes
    ''' Path, both matched ignoring case. If the file doesn't exist, the list is left untouched. A
    ''' read error shows a message and keeps the entries added before the error.
    ''' </summary>
    Friend Sub MakeListLibrary(ByVal sFile_Library As String, ByRef listLibrary As List(Of Library))

        '** Creates: Public listLibrary
        '** Input is contents of the .XML file for  a particular lights collection(generated by BGLComp)

        ' Read the supplied library in and return results in ListLibrary
        ' structure defined as follows:
        ' GUID, paths to each complex and all subcomponents.

        Dim oNameTable As New NameTable
        Dim MODELDATA As Object = oNameTable.Add("ModelData")
        Dim NAME As Object = oNameTable.Add("name")
        Dim SOURCE As Object = oNameTable.Add("sourceFile")
        Dim oReaderSettings As New XmlReaderSettings
        Dim oLibXMLReader As XmlReader
        Dim NodeType As XmlNodeType
        Dim Value As Object

        oReaderSettings.NameTable = oNameTable
        oLibXMLReader = Nothing

        Dim oLibrary As New Library
        Dim LocalName As Object

        ' open the file
        If FileExists(sFile_Library, False) Then

            listLibrary.Clear()

            Try
                oLibXMLReader = XmlReader.Create(sFile_Library, oReaderSettings)

                Do While oLibXMLReader.Read

                    NodeType = oLibXMLReader.NodeType

                    If NodeType = XmlNodeType.Element Then

                        LocalName = oLibXMLReader.LocalName

                        If oLibXMLReader.Name.Equals("modeldata", StringComparison.OrdinalIgnoreCase) Then

                            ' A new object is created for each element, so each list entry holds
                            ' only its own attributes. A missing attribute leaves that field at
                            ' its empty default.
                            oLibrary = New Library

                            ' return all attributes for the modeldata element
                            Do While oLibXMLReader.MoveToNextAttribute()

                                If oLibXMLReader.Name.Equals("name", StringComparison.OrdinalIgnoreCase) Then
                                    oLibrary.Guid = oLibXMLReader.Value
                                ElseIf oLibXMLReader.Name.Equals(SOURCE, StringComparison.OrdinalIgnoreCase) Then
                                    oLibrary.Path = oLibXMLReader.Value
                                End If
                            Loop
                            listLibrary.Add(oLibrary)
                        End If

                    ElseIf NodeType = XmlNodeType.Attribute Then

                        Value = oLibXMLReader.LocalName

                        If NAME Is Value Then
                            oLibrary.Guid = oLibXMLReader.Value
                        ElseIf SOURCE Is Value Then
                            oLibrary.Path = oLibXMLReader.Value
                        End If
                    End If
                Loop

            Catch ex As Exception
                MsgBox("Unable To read """ & sFile_Library & """.")

            Finally
                ' Close runs on both success and failure. The reader is still Nothing if
                ' XmlReader.Create itself threw.
                If Not oLibXMLReader Is Nothing Then
                    oLibXMLReader.Close()
                End If
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Writes listLibrary as an FSData document with one self-closing ModelData per entry, in list
    ''' order and in the shape MakeListLibrary reads. The name attribute is omitted when Guid is
    ''' empty. Returns whatever WriteTextFile_List returns.
    ''' </summary>
    Friend Function SaveListLibrary(ByVal sFile_LibraryXML As String,
                                     ByRef listLibrary As List(Of Library)) As Boolean

        ' Write the supplied Library in ListLibrary and write
        ' as XML to disk.    

        ' structure defined as follows:
        '<FSData version="9.0"
        '   xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'
        '   xsi:noNamespaceSchemaLocation="bglcomp.xsd">

        Dim listXML As New List(Of String)

        listXML.Add("<FSData version=""9.0""" & vbNewLine &
                    "xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'" & vbNewLine &
                    "xsi:noNamespaceSchemaLocation=""bglcomp.xsd"">")

        For Each oLibrary As Library In listLibrary
            listXML.Add("<ModelData " & IIf(oLibrary.Guid <> "", "name=""" & oLibrary.Guid & """ ", "").ToString &
                       "sourceFile=""" & oLibrary.Path & """ />")
        Next
        listXML.Add("</FSData>")

        Return WriteTextFile_List(sFile_LibraryXML, listXML)

    End Function

#Region "P3D Opcode Functions"
    ''' <summary>
    ''' Builds the P3D PCL element from the module PCL fields. The trigger is kept only when it
    ''' equals one of the five radio-device constants exactly, including case. Otherwise a message
    ''' is shown and Trigger is written empty.
    ''' </summary>
    Friend Function GetPCL_P3D() As String
        Dim sPCL As String = ""

        If sPCL_Trigger <> "" Then
            If sPCL_Trigger.Equals(PCL_TRIGGER_ADF) OrElse _
                    sPCL_Trigger.Equals(PCL_TRIGGER_COMM) OrElse _
                    sPCL_Trigger.Equals(PCL_TRIGGER_NAV1) OrElse _
                    sPCL_Trigger.Equals(PCL_TRIGGER_NAV2) OrElse _
                    sPCL_Trigger.Equals(PCL_TRIGGER_TRANSPONDER) Then
                sPCL = sPCL_Trigger
            Else
                If sPCL_Trigger <> "" Then MsgBox("The PCL Trigger for P3D must be a radio device.  PCL will not be enabled")
            End If
        End If

        ' Drops one trailing 'h' from the tune value and stores the result back into sPCL_Value,
        ' so later readers also see the shortened text: "1225h" becomes "1225".
        If sPCL_Value.EndsWith("h", StringComparison.OrdinalIgnoreCase) Then
            sPCL_Value = sPCL_Value.Substring(0, sPCL_Value.Length - 1)
        End If
        Return "<PCL Clicks=""" & nPCL_Clicks.ToString & """ Trigger=""" & sPCL & """ Tune=""" & sPCL_Value & _
                """ AutoOff=""" & nPCL_AutoOff.ToString & """/>"

    End Function

    ''' <summary>
    ''' A 24-hour airport gets the fixed times 0000 and 2359. Otherwise the stored integers are
    ''' written unpadded, so nAirport_Opens = 600 gives Opens="600".
    ''' </summary>
    Friend Function GetOperatingHours_P3D() As String

        Dim sOperatingHours As String = "<OperatingHours"

        If bAirport_24Hr = True Then
            sOperatingHours &= " Opens=""0000"" Closes=""2359""/>"
        Else
            sOperatingHours &= " Opens=""" & nAirport_Opens.ToString & """ Closes=""" & nAirport_Closes.ToString & """/>"
        End If

        Return sOperatingHours

    End Function
#End Region

#Region "MakeList"
    ''' <summary>
    ''' Builds one line per light with its fields joined by '|', where Booleans appear as True or
    ''' False, and passes the whole text to MsgBox_List.MultiLineMsg. An empty list passes an empty
    ''' string.
    ''' </summary>
    Friend Sub MakeList(ByVal listLight As List(Of Common.Light))

        '** Create  a formatted listing of the contents of the a list of lights and display it.
        '** ListLight = List of Light to be displayed
        '** No output; displays a list
        '** N-ary call

        Dim sList As String = ""

        For Each item As Common.Light In listLight
            sList &= item.Name & "|" & _
                     item.Style & "|" & _
                     item.Spread_H & "|" & _
                     item.Spread_V & "|" & _
                     item.Size_Min & "|" & _
                     item.Range_NM & "|" & _
                     item.PCL & "|" & _
                     item.Dims_M & "|" & _
                     item.BaseModel & vbNewLine
        Next

        MsgBox_List.MultiLineMsg(sList, "", "")

    End Sub
#End Region

End Module
