' Builds light-model files from a base MDL and patches the byte sections that go into them.
' MakeJustModel finds the base model in the FS9, FSX or P3D folder and reads it. It then passes it
' to a version-specific AdjustBaseModel routine and saves the adjusted and light buffers under
' sPath_Lights. The other routines work on raw sections: they shift vertex UVs onto colour rows,
' replace or trim shadow tables, find an attachpoint's scene, transform and name, and append ATTO
' records that attach an effect or a GUID. GetEffect rewrites an effect file's colour lines once
' per name added to listEffects_Used.
Imports System.Math

Module MakeModels

    ''' <summary>
    ''' MakeJustModel clears byMdl_Adjusted and byLight on each loop pass, and the AdjustBaseModel
    ''' routines fill them. MakeJustModel declares its own local byMdl, so it does not read into
    ''' this byMdl field.
    ''' </summary>
    Dim byMdl(), byMdl_Adjusted(), byLight() As Byte

    ''' <summary>
    ''' These are UV anchors on the light texture. A vertex counts as light geometry when its v is
    ''' above OFFSET_COLOR_BASE_V. Each colour constant is the v of that colour's row, so a colour
    ''' shift is that colour minus the base. The U constants separate front faces (u above 0.8) from
    ''' back faces (u above 0.6).
    ''' </summary>
    Const OFFSET_COLOR_BASE_U_FRONT As Single = 0.8F
    Const OFFSET_COLOR_BASE_U_BACK As Single = 0.6F
    Const OFFSET_COLOR_BASE_V As Single = 0.8F
    Const OFFSET_COLOR_WHITE As Single = 0.8F
    Const OFFSET_COLOR_BLUE As Single = 0.6F
    Const OFFSET_COLOR_RED As Single = 0.4F
    Const OFFSET_COLOR_AMBER As Single = 0.2F
    Const OFFSET_COLOR_GREEN As Single = 0.0F
    Const OFFSET_DARK_U As Single = 0.6F
    Const OFFSET_DARK_V As Single = 0.8F

    ''' <summary>Adjust base model and create light model for dataref modelFrame and modelReplacement only.  Return success or error message if failed.</summary>
    Friend Function MakeJustModel(ByVal model As Model, ByVal sFileName_Save As String, ByVal bAttPt As Boolean) As String
        Dim aList_Light, aList_Shadow As New List(Of String)
        Dim fFSVer_Base As Integer, byMdl() As Byte = {}
        Dim strError As String = ""
        Dim sElementName_Light As String
        Dim sFile_Base, sPath_Temp As String
        Dim bUse_FS9 As Boolean

        sFile_Base = "\" & model.BaseModel & ".mdl"
        ' Version_Mdl of -1 means the version is not yet known. The probe takes the first folder
        ' that holds the file, in the order FS9, FSX, P3D, and sets both Version_Mdl and
        ' MakeForFS. bUse_FS9 stays true after the probe, and it drives the retry at the bottom of
        ' the loop.
        bUse_FS9 = model.Version_Mdl = -1

        If bUse_FS9 Then
            If FileExists(sPath_BaseModels_FS9 & sFile_Base) Then
                model.Version_Mdl = 0
                model.MakeForFS = 0
            Else
                If FileExists(sPath_BaseModels_FSX & sFile_Base) Then
                    model.Version_Mdl = 1
                    model.MakeForFS = 1
                Else
                    If FileExists(sPath_BaseModels_P3D & sFile_Base) Then
                        model.MakeForFS = 1
                        model.Version_Mdl = 4
                    Else
                        strError = "Base model """ & model.BaseModel & """ does not exist."
                    End If
                End If
            End If
        End If

        If strError = "" Then
            ' Missing GUIDs are generated once, in FS9 text form, so a retry pass reuses the same
            ' values.
            If model.Guid_Call = "" Then model.Guid_Call = Files_Binary.GuidToFS9Format(System.Guid.NewGuid.ToString)
            If model.Guid_Attach = "" Then model.Guid_Attach = Files_Binary.GuidToFS9Format(System.Guid.NewGuid.ToString)

            Do
                ' Picks the folder to read: version 0 reads FS9, version 4 reads P3D, and other
                ' versions of 1 or more read FSX when MakeForFS is not 0. Any other mix leaves the
                ' path empty, which gives "Base model not specified".
                If (model.Version_Mdl = -1 Or model.Version_Mdl = 0) And (model.MakeForFS = 0 Or model.MakeForFS = 1 Or bUse_FS9) Then
                    sPath_Temp = sPath_BaseModels_FS9   '' redundant
                ElseIf (model.Version_Mdl = -1 Or model.Version_Mdl >= 1) And (model.MakeForFS <> 0) Then
                    sPath_Temp = If(model.Version_Mdl = 4, sPath_BaseModels_P3D, sPath_BaseModels_FSX)
                Else
                    sPath_Temp = ""
                End If

                If sPath_Temp <> "" Then
                    '' Read binary mdl file
                    byMdl = {} : byMdl_Adjusted = {} : byLight = {}
                    ' A base named "Surface" skips reading, so the adjust routine gets an empty
                    ' byMdl.
                    If Not model.BaseModel.Equals("Surface") Then   ''   allow surface (aflt files) to return to adsim base model
                        ' For version 4, a file missing from the P3D folder is looked for again in
                        ' the FSX folder.
                        If GetMdlFile(sPath_Temp & sFile_Base, byMdl, False) > 0 OrElse (model.Version_Mdl = 4 AndAlso GetMdlFile(sPath_BaseModels_FSX & sFile_Base, byMdl, True) > 0) Then
                            fFSVer_Base = GetMdlFSVer(byMdl)
                            ' And binds tighter than Or, so the accepted pairs are: version 0 with
                            ' base 0, version 1 with base 0 or 1, and higher versions with base 1
                            ' or 4. For example, version 4 with an FS9 base (0) is rejected.
                            If model.Version_Mdl = 0 And fFSVer_Base <> 0 Or model.Version_Mdl = 1 And (fFSVer_Base <> 1 And fFSVer_Base <> 0) Or model.Version_Mdl > 1 And (fFSVer_Base <> 1 And fFSVer_Base <> 4) Then
                                strError = "Base model is not valid"
                            End If
                        Else
                            strError = "Base model not found"
                        End If
                    End If

                    If strError = "" Then

                        ' Version 0 takes the FS9 route. Otherwise, MakeForFS above 4 takes
                        ' AdjustBaseModel_SO, which also gets the LOD override and bAttPt, and all
                        ' other cases take the FSX route.
                        If model.Version_Mdl = 0 Then
                            strError = AdjustBaseModel_9(model, byMdl, byMdl_Adjusted, byLight)
                        ElseIf model.MakeForFS > 4 Then
                            strError = AdjustBaseModel_SO(model, byMdl, byMdl_Adjusted, byLight, model.Version_Mdl, bOverride_LOD, bAttPt)
                        Else
                            strError = AdjustBaseModel_X(model, byMdl, byMdl_Adjusted, byLight)
                        End If
                        If sFileName_Save = "" Then sFileName_Save = model.MdlName
                        If sFileName_Save.StartsWith("%") Then sFileName_Save = sFileName_Save.Substring(1) 'remove effect flag
                        sElementName_Light = sFileName_Save & "_Light"

                        ' AndAlso binds tighter than OrElse, so empty buffers are not saved. If
                        ' the adjusted model fails to save, the light file is not attempted, and
                        ' any save failure returns "*".
                        If byMdl_Adjusted.Length > 0 AndAlso Not SaveMdlFile(sPath_Lights & "\" & sFileName_Save & ".mdl", byMdl_Adjusted, True) OrElse byLight.Length > 0 AndAlso Not SaveMdlFile(sPath_Lights & "\" & sFileName_Save & "_Light.mdl", byLight, True) Then
                            strError = "*"
                        End If
                    End If
                Else
                    strError = "Base model not specified"
                End If

                ' The loop repeats only when the base was found by probing, there was no error,
                ' MakeForFS is still 0 and the base name lacks its category suffix. The second
                ' pass rebuilds as FSX version 1 and then exits because MakeForFS is 1.
                If strError <> "" Or Not bUse_FS9 Or model.MakeForFS >= 1 Or model.BaseModel.EndsWith("_" & FSControls_GetFSCatString(model.MakeForFS)) Then Exit Do
                bUse_FS9 = False
                model.Version_Mdl = 1
                model.MakeForFS = 1
            Loop

        End If

        Return strError
    End Function

    Friend Sub GetOffsets_XYZ(ByRef byTRAN() As Byte, nTRAN As Integer, ByRef offset_X As Single, ByRef offset_Y As Single, ByRef offset_Z As Single)
        Dim nTRANS As Integer

        ' A negative index, as left by GetSceneForAttachpt_FSX when no transform is found, leaves
        ' the outputs unchanged.
        If nTRAN < 0 Then Exit Sub
        ' Records are 64 bytes (16 Singles) after an 8-byte header, and the three values are
        ' floats 13 to 15. For example, nTRAN 2 gives 136, so X is read at 184.
        nTRANS = 8 + nTRAN * 64   ''   point to tranform data for nTRAN
        offset_X = System.BitConverter.ToSingle(byTRAN, nTRANS + 48)
        offset_Y = System.BitConverter.ToSingle(byTRAN, nTRANS + 52)
        offset_Z = System.BitConverter.ToSingle(byTRAN, nTRANS + 56)

    End Sub

    Friend Sub MakeShadow(ByRef model As Model, ByRef bySHAD() As Byte, fFSVer As Integer)
        Dim p, q As Integer
        Dim byExten() As Byte = {}
        Dim sExten, sShadTab As String

        ' fFSVer 0 uses the FS9 tags and any other value uses the FSX tags. The same tags are used
        ' to search the shadow file and to write bySHAD.
        If fFSVer = 0 Then
            sExten = "EXTE"
            sShadTab = "SHAD"
        Else
            sExten = "MDLD"
            sShadTab = "SHAM"
        End If
        ' With shadows suppressed, bySHAD becomes just a tag plus a length of p - 8.
        If model.KillShadow Or model.LightOnly Then
            CopyBytes(GetBytesFromString_ASCII(sShadTab), bySHAD, 0, 0, 4)
            p = 8
            If model.Version_Mdl = 0 Then
                CopyBytes(BitConverter.GetBytes(189S), bySHAD, 0, p, 2)
                CopyBytes(BitConverter.GetBytes(34S), bySHAD, 0, p, 2)
            End If
            CopyBytes(BitConverter.GetBytes(p - 8), bySHAD, 0, 4, 4)
        Else
            ' A file named ElementName & "_Shad" takes precedence over the shadows already in
            ' bySHAD. Its extension section's length and body are copied behind a new shadow tag.
            If GetMdlFile(model.ElementName & "_Shad", byExten, False) > 0 Then    '' separate file
                p = FindSectionInRIFF(byExten, 0, sExten)
                If p > 0 Then   ''   copy shadows over from separate file to front of extensions
                    q = SectionEnd(byExten, p)
                    CopyBytes(GetBytesFromString_ASCII(sShadTab), bySHAD, 0, 0, 4)
                    CopyBytes(byExten, bySHAD, p + 4, 4, q - p - 3)
                End If
            ElseIf bySHAD.Length > 0 Then

                If model.Version_Mdl = 0 Then   ''   kill small shadows in larger base model  (temporary fix for Java base model)
                    p = FindSectionInRIFF(bySHAD, 0, "TEXT", sShadTab)
                    If p > 0 Then
                        q = SectionEnd(bySHAD, p)
                        ' Entries are 80 bytes, starting 16 bytes into the found section. Only the
                        ' first Int32 of each entry is tested and rewritten.
                        For p = p + 16 To q Step 80
                            If BitConverter.ToInt32(bySHAD, p + 0) = 768 Then   '' if width is greater than 1
                                CopyBytes(BitConverter.GetBytes(6), bySHAD, 0, p + 0, 4)   ''   set width to one foot
                            End If
                        Next
                    End If
                End If
            End If
        End If

    End Sub

    Friend Sub AdjustColor(ByRef model As Model, ByRef byVERT() As Byte)
        Dim p, q, r As Integer

        ' FS9 has one vertex buffer, from offset 16 to two bytes before the section end. FSX has
        ' several VERT subsections, found by a byte-by-byte scan. Each one is adjusted from 8
        ' bytes past its tag to its end, and the scan then resumes past it.
        q = SectionEnd(byVERT, 0)
        If model.Version_Mdl = 0 Then   ''   FS9
            AdjustColorinBuffer(model, byVERT, 16, q - 2)
        Else   ''   FSX format
            p = 8
            While p < q
                If GetStringFromBytes(byVERT, p, 4).Equals("VERT") Then
                    r = SectionEnd(byVERT, p)
                    AdjustColorinBuffer(model, byVERT, p + 8, r)
                    p = r
                End If
                p += 1
            End While
        End If

    End Sub

    Private Sub AdjustColorinBuffer(ByRef model As Model, ByRef byVERT() As Byte, iBuffer As Integer, iBuffer_End As Integer)
        Dim u, v As Double

        ' Vertices are 32 bytes, with u and v as Singles at offsets 24 and 28. Only vertices with
        ' v between 0.8 and 0.99 and u below 0.99 are moved.
        While iBuffer < iBuffer_End
            u = BitConverter.ToSingle(byVERT, iBuffer + 24)
            v = BitConverter.ToSingle(byVERT, iBuffer + 28)
            If v > OFFSET_COLOR_BASE_V And v < 0.99 And u < 0.99 Then
                If u > OFFSET_COLOR_BASE_U_FRONT Then   ''  front face
                    AdjustUV(u, v, model.Color_Front)
                    CopyBytes(BitConverter.GetBytes(CSng(u)), byVERT, 0, iBuffer + 24, 4)
                    CopyBytes(BitConverter.GetBytes(CSng(v)), byVERT, 0, iBuffer + 28, 4)
                ElseIf model.Color_Back IsNot Nothing AndAlso model.Color_Back <> "" AndAlso u > OFFSET_COLOR_BASE_U_BACK Then   ''   landing lights & reverse thrust indicators
                    ' Back-face vertices are first lifted 0.2 into the front band so the same
                    ' shift applies. For example, u 0.7 and v 0.85 with back colour "Red" become u
                    ' 0.9 and v 0.45.
                    u += OFFSET_COLOR_BASE_U_FRONT - OFFSET_COLOR_BASE_U_BACK   ''   accounts for difference between front and back
                    AdjustUV(u, v, model.Color_Back)
                    CopyBytes(BitConverter.GetBytes(CSng(u)), byVERT, 0, iBuffer + 24, 4)
                    CopyBytes(BitConverter.GetBytes(CSng(v)), byVERT, 0, iBuffer + 28, 4)
                End If
            End If

            iBuffer += 32
        End While
    End Sub

    Private Sub AdjustUV(ByRef u As Double, ByRef v As Double, color As String)

        ' The first colour word found wins, in the order White, Blue, Red, Amber, Green, so "Dark
        ' Blue" is treated as Blue. "Dark" applies only when no colour word is present, and it
        ' lowers u by 0.2. White adds zero, and unknown colours change nothing.
        If color.IndexOf("White", StringComparison.OrdinalIgnoreCase) >= 0 Then
            v += OFFSET_COLOR_WHITE - OFFSET_COLOR_BASE_V
        ElseIf color.IndexOf("Blue", StringComparison.OrdinalIgnoreCase) >= 0 Then
            v += OFFSET_COLOR_BLUE - OFFSET_COLOR_BASE_V
        ElseIf color.IndexOf("Red", StringComparison.OrdinalIgnoreCase) >= 0 Then
            v += OFFSET_COLOR_RED - OFFSET_COLOR_BASE_V
        ElseIf color.IndexOf("Amber", StringComparison.OrdinalIgnoreCase) >= 0 Then
            v += OFFSET_COLOR_AMBER - OFFSET_COLOR_BASE_V
        ElseIf color.IndexOf("Green", StringComparison.OrdinalIgnoreCase) >= 0 Then
            v += OFFSET_COLOR_GREEN - OFFSET_COLOR_BASE_V
        ElseIf color.StartsWith("Dark", StringComparison.OrdinalIgnoreCase) Then
            u += OFFSET_DARK_U - OFFSET_COLOR_BASE_U_FRONT
        End If
    End Sub

    Friend Function GetSceneForAttachpt_FSX(ByRef model As Model, ByRef nTRAN As Integer, ByRef nSCEN As Integer, ByRef byAMAP() As Byte, ByRef bySCEN() As Byte, ByRef byREFL() As Byte) As String
        Dim strErr As String = ""
        Dim p, i, n As Integer

        nSCEN = -1
        nTRAN = -1
        ' Counts REFP entries, each 16 bytes plus its stated length. Exactly one entry gives the
        ' scene stored 8 bytes into it, several entries give an error, and none leaves nSCEN at
        ' -1.
        If byREFL.Length > 0 AndAlso BitConverter.ToInt32(byREFL, 4) > 0 Then  '' could be truncated
            n = 0
            p = 8
            While GetStringFromBytes(byREFL, p, 4).Equals("REFP")
                n += 1
                p += 16 + BitConverter.ToInt32(byREFL, p + 4)
            End While

            If nSCEN < 0 And n = 1 Then
                nSCEN = BitConverter.ToInt32(byREFL, 16)   '' just after header
            ElseIf n > 1 Then
                strErr = "Only a single attachpoint supported.  Multiple attachpoints"
            End If
        End If

        If nSCEN >= 0 Then
            ' Scene records are 8 bytes after the header. The Int16 at +4 is an offset into
            ' byAMAP, and the Int32 just past it gives the transform index for GetOffsets_XYZ. A
            ' zero offset leaves nTRAN at -1.
            p = 8 + nSCEN * 8
            i = BitConverter.ToInt16(bySCEN, p + 4)
            If i <> 0 Then nTRAN = BitConverter.ToInt32(byAMAP, 8 + i + 4)
        Else
            If strErr = "" Then strErr = "Attachpoint not found"
            ' Errors always end with this text, for example "Attachpoint not found in FSX base
            ' model".
            strErr &= " in FSX base model"
        End If

        Return strErr
    End Function

    ''' <summary>
    ''' Builds a new ATTO section holding one record that attaches the model's attach GUID to the
    ''' attachpoint named for nScen.
    ''' </summary>
    Friend Sub MakeATTO_BGL_LIGHT(ByRef model As Model, ByRef byATTA_REFL() As Byte, ByRef byATTO() As Byte, nScen As Integer)
        Dim s As String
        Dim p As Integer
        Dim o As Integer

        s = GetAttachPointName_Scen(model, byATTA_REFL, nScen)
        CopyBytes(GetBytesFromString_ASCII("ATTO"), byATTO, 0, 0, 4)
        p = 8
        CopyBytes(BitConverter.GetBytes(266240I), byATTO, 0, p, 4)
        ' o marks the record start. The fields at o+2 and o+4 later receive the record length and
        ' the offset of the name, both measured from o.
        o = p

        CopyBytes(BitConverter.GetBytes(2S), byATTO, 0, p, 2)
        p += 4
        CopyBytes(BitConverter.GetBytes(0), byATTO, 0, p, 18)

        ' This parses Guid_Attach with MakeGuidFromString for every version, whereas MakeATTO
        ' converts from FS9 form for non-FS9 models.
        CopyBytes(MakeGuidFromString(model.Guid_Attach).ToByteArray, byATTO, 0, p, 16)
        CopyBytes(BitConverter.GetBytes(1.0F), byATTO, 0, p, 4)

        CopyBytes(BitConverter.GetBytes(p - o), byATTO, 0, o + 4, 2)
        CopyBytes(GetBytesFromString_ASCII(s), byATTO, 0, p, s.Length + 1)

        CopyBytes(BitConverter.GetBytes(p - o), byATTO, 0, o + 2, 2)
        CopyBytes(BitConverter.GetBytes(266241I), byATTO, 0, p, 4)
        ' The section length excludes the 8-byte tag and length header.
        CopyBytes(BitConverter.GetBytes(p - 8), byATTO, 0, 4, 4)
    End Sub

    Friend Sub MakeATTO(ByRef model As Model, ByRef byATTO() As Byte, sColor As String, sAttachptName As String, sEffectParameters As String)
        Dim sGuid As String
        Dim o, p As Integer
        Dim model_Effect As String

        ' With no colour there is no effect. A model effect of "*" or empty is derived from the
        ' colour, and any other value is used as given.
        If sColor = "" Then
            model_Effect = ""
        ElseIf model.Effect = "*" Or model.Effect = "" Then
            model_Effect = GetEffect(model, sColor)
        Else
            model_Effect = model.Effect
        End If

        ' An empty buffer starts a new section. Otherwise the record is appended after the length
        ' stored at offset 4, so repeated calls add records.
        If byATTO.Length = 0 Then
            CopyBytes(GetBytesFromString_ASCII("ATTO"), byATTO, 0, 0, 4)
            p = 8
        Else
            p = BitConverter.ToInt32(byATTO, 4) + 8
        End If

        CopyBytes(BitConverter.GetBytes(266240I), byATTO, 0, p, 4)
        o = p

        ' A record carries either an effect name in a fixed 80-byte field plus its parameters, or
        ' the attach GUID. With neither, it holds only the header and the attachpoint name.
        If model_Effect <> "" Then
            CopyBytes(BitConverter.GetBytes(4S), byATTO, 0, p, 2)
            p += 4
            CopyBytes(BitConverter.GetBytes(0), byATTO, 0, p, 18)

            CopyBytes(GetBytesFromString_ASCII(model_Effect), byATTO, 0, p, 80)
            CopyBytes(GetBytesFromString_ASCII(sEffectParameters), byATTO, 0, p, sEffectParameters.Length + 1)
        ElseIf model.Guid_Attach <> "" Then
            CopyBytes(BitConverter.GetBytes(2S), byATTO, 0, p, 2)
            p += 4
            CopyBytes(BitConverter.GetBytes(0), byATTO, 0, p, 18)

            sGuid = model.Guid_Attach
            ' Non-FS9 models store the GUID in FS9 text form, so it is converted before parsing.
            If model.Version_Mdl <> 0 Then sGuid = GuidFromFS9Format(sGuid)
            CopyBytes(New Guid(sGuid).ToByteArray, byATTO, 0, p, 16)
            CopyBytes(BitConverter.GetBytes(1.0F), byATTO, 0, p, 4)
        End If

        CopyBytes(BitConverter.GetBytes(p - o), byATTO, 0, o + 4, 2)
        CopyBytes(GetBytesFromString_ASCII(sAttachptName), byATTO, 0, p, sAttachptName.Length + 1)

        CopyBytes(BitConverter.GetBytes(p - o), byATTO, 0, o + 2, 2)
        CopyBytes(BitConverter.GetBytes(266241I), byATTO, 0, p, 4)
        CopyBytes(BitConverter.GetBytes(p - 8), byATTO, 0, 4, 4)

    End Sub

    Friend Function GetEffect(ByRef model As Model, sColor As String) As String
        Dim r, p, i, j, k As Integer
        Dim aList_Effect As New List(Of String)
        Dim sElementName_Light As String = ""
        Dim s, sPathFile As String
        Dim sEffect As String = ""

        ' Names match case-insensitively. Six zeros are prefixed so the last six characters always
        ' give the red, green and blue hex pairs. For example, "FF8000" gives 255, 128, 0, and
        ' "80" gives 0, 0, 128.
        For Each color As Common.Color In listColor
            If color.Name.Equals(sColor, StringComparison.OrdinalIgnoreCase) Then
                sElementName_Light = "000000" & color.RGB
                i = color.Effect.Trim.Length
                sEffect = color.Effect & ".fx"
                Exit For
            End If
        Next

        '' If new effect not created on this session, write 
        If listEffects_Used.IndexOf(sEffect) < 0 Then
            ' The effect name is recorded before the file is read, so later calls with the same
            ' effect return its name without rewriting, even if this attempt fails.
            listEffects_Used.Add(sEffect)

            sPathFile = FSControls_GetFSPath(model.MakeForFS) & "\Effects\" & sEffect

            If sElementName_Light <> "" And ReadTextFile_List(sPathFile, aList_Effect) > 0 Then
                ' A pair that fails to parse leaves the channel at 0.
                Int32.TryParse(sElementName_Light.Substring(sElementName_Light.Length - 6, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture, j)
                Int32.TryParse(sElementName_Light.Substring(sElementName_Light.Length - 4, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture, k)
                Int32.TryParse(sElementName_Light.Substring(sElementName_Light.Length - 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture, r)

                '' Color=  0 0 0  0 0 0  0 0 0     Emissive  Diffuse  Ambient
                For i = aList_Effect.Count - 1 To 0 Step -1
                    s = ""
                    If aList_Effect(i).StartsWith("Color Start", StringComparison.OrdinalIgnoreCase) Or aList_Effect(i).StartsWith("Color End", StringComparison.OrdinalIgnoreCase) Then
                        p = aList_Effect(i).IndexOf("=")
                        If p < 0 Then Exit For
                        ' Keeps the key and everything from the last comma, and replaces the three
                        ' values before it. For example, "Color Start=10, 20, 30, 255" with 255,
                        ' 128, 0 becomes "Color Start=255, 128, 0, 255".
                        s = aList_Effect(i).Substring(0, p) & "=" & j & ", " & k & ", " & r
                        p = aList_Effect(i).LastIndexOf(",")
                        If p < 0 Then Exit For
                        aList_Effect(i) = s & aList_Effect(i).Substring(p)
                    End If
                Next

                ' i ends at -1 only when every matching line had both "=" and a comma. An early
                ' Exit For leaves i at the failing line, and nothing is written.
                If i < 0 Then
                    WriteTextFile_List(sPathFile, aList_Effect)
                Else
                    MsgBox("Unable to access/update color in """ & sEffect & ".")
                End If
            End If
        End If

        ' A colour not in the list has no effect.
        If sEffect = "" Then Return ""
        ' Strips the three-character ".fx" suffix.
        Return sEffect.Substring(0, sEffect.Length - 3)
    End Function

    ''' <summary>Parse FSX ATTA or FS9 REFL section for attachpoint with designated scene.  Section will be useful beyond MDL creation </summary>
    Friend Function GetAttachPointName_Scen(ByRef model As Model, ByRef byATTA_REFL() As Byte, nScen As Integer) As String
        Dim p, q, r As Integer

        r = -1
        If byATTA_REFL.Count > 0 Then
            ' ATTA holds a count at offset 8 and 4-byte entries from offset 12. Each entry is an
            ' Int16 scene and an Int16 name offset relative to that entry.
            If GetStringFromBytes(byATTA_REFL, 0, 4).Equals("ATTA") Then
                p = 12
                q = 12 + BitConverter.ToInt32(byATTA_REFL, 8) * 4 - 1
                While p <= q
                    ' A negative nScen takes the first entry.
                    If BitConverter.ToInt16(byATTA_REFL, p + 0) = nScen Or nScen < 0 Then
                        r = p + BitConverter.ToInt16(byATTA_REFL, p + 2)
                        Exit While
                    End If
                    p += 4
                End While
            ElseIf GetStringFromBytes(byATTA_REFL, 0, 4).Equals("REFL") Then
                ' REFL is walked as subsections of 16 bytes plus their stated length, with the
                ' scene at +8 and the name at +16.
                p = 8
                While p < SectionEnd(byATTA_REFL, 0)
                    If BitConverter.ToInt32(byATTA_REFL, p + 8 + 0) = nScen Or nScen < 0 Then
                        r = p + 8 + 8
                        Exit While
                    End If
                    p += 16 + BitConverter.ToInt32(byATTA_REFL, p + 4)
                End While
            End If
        Else
            MsgBox("Invalid or incomplete attachpoint data in " & model.ElementName & " base model")
        End If

        ' No match, an empty buffer or an unknown tag gives "".
        If r > 0 Then
            Return GetStringFromBytes(byATTA_REFL, r, -1)
        Else
            Return ""
        End If
    End Function


End Module
