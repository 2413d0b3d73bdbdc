Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click

        Dim sMsg As String
        Dim sData As String
        Dim sFile As String
        Dim bOverwrite As Boolean
        Dim bSaved As Boolean = False

        Dim Model1 As Common.Model = New Common.Model

        Model1.ElementName = sName_Element
        Model1.BaseModel = sName_BaseModel
        Model1.KillShadow = bKillShadow
        Model1.LightTypeIndex = iLightType
        AddLightChars(Model1)

        Model1.LightOnly = bLightOnly
        Model1.AttToScenery = bAttToscenery

        ' An empty front color leaves the model's own value instead of clearing it.
        If sColor_Front <> "" Then Model1.Color_Front = sColor_Front
        ' Back color, heading, slope and spread are copied only when their enable flags are set;
        ' otherwise the model keeps its own values.
        If bEnable_Color_Back = True Then Model1.Color_Back = sColor_Back
        Model1.QtyBulbs = nQtyBulbs
        Model1.Strobe_Sequence = nSequence
        Model1.Strobe_Flashes = nStrobes
        Model1.Start_Seed = nSeed
        Model1.Beacon_Period = nBeacon_Period
        Model1.Beacon_Strobes = nBeacon_Strobes
        Model1.Beacon_On_Sec = nBeacon_On_Sec
        Model1.QtyBulbs = nQtyBulbs
        If bEnable_Heading = True Then Model1.Heading = nHeading
        If bEnable_Slope = True Then Model1.Slope = nSlope
        If bEnable_Visibility = True Then
            Model1.Spread_H = nSpread_H
            Model1.Spread_V = nSpread_V
        End If
        Model1.Size_Min = nLOD_Size_Min
        Model1.Size_Max = nLOD_Size_Max
        Model1.Range_NM = nLOD_Range
        Model1.Guid_Call = sGuid_Call
        Model1.Guid_Attach = sGuid_Attach

        Model1.MdlName = Model1.ElementName
        ' Only one leading "%" is stripped for MdlName, so "%Beacon" becomes "Beacon". ElementName
        ' keeps the "%", which later picks the message and names the INI file.
        If Model1.MdlName.StartsWith("%") Then Model1.MdlName = Model1.MdlName.Substring(1)

        'Make the model from its base model; "" means it was made
        If MakeModels.MakeJustModel(Model1, "", False) = "" Then
            sFile = sPath_Lights_INI & "\" & Model1.ElementName & ".ini"
            sData = MakeModelIni(Model1)
            bOverwrite = False
            ' bSaved stays False unless the write returns True, so no message appears when the
            ' model could not be made or the write fails.
            If WriteTextFile(sFile, sData, bOverwrite) = True Then
                bSaved = True
            End If
        End If

        ' Note: We need to provide two different messages.  In order to do that,
        ' we need to branch.  Don't like that, but go with it for now.
        If bSaved Then
            ' Only names starting with "%" get the .def reminder; any other name gets just the
            ' saved notice.
            If Model1.ElementName.StartsWith("%") Then
                sMsg = "Please note, if you want these changes to be permanent, you must update the .def file.  Otherwise, they will be lost the next time you Make (the) Array."
            Else
                sMsg = ""
            End If

            'put up the final msg
            MessageBox_NonModal.MsgBox_NonModal("Light INI file saved.  " & sMsg, 0, 5000)
        End If

    End Sub

End Class
