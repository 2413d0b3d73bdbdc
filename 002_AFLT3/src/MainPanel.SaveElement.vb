Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click

        Dim sMsg As String
        Dim sData As String
        Dim sFile As String
        Dim bOverwrite As Boolean
        Dim bSaved As Boolean = False

        Dim model As Common.Model = New Common.Model

        model.ElementName = sName_Element
        model.BaseModel = sName_BaseModel
        model.KillShadow = bKillShadow
        model.LightTypeIndex = iLightType
        AddLightChars(model)

        model.LightOnly = bLightOnly
        model.AttToScenery = bAttToScenery

        ' An empty front color leaves the model's own value instead of clearing it.
        If sColor_Front <> "" Then model.Color_Front = sColor_Front
        ' Back color, heading, slope and spread are copied only when their enable flags are set;
        ' otherwise the model keeps its own values.
        If bEnable_Color_Back = True Then model.Color_Back = sColor_Back
        model.QtyBulbs = nQtyBulbs
        model.Strobe_Sequence = nSequence
        model.Strobe_Flashes = nStrobes
        model.Start_Seed = nSeed
        model.Beacon_Period = nBeacon_Period
        model.Beacon_Strobes = nBeacon_Strobes
        model.Beacon_On_Sec = nBeacon_On_Sec
        model.QtyBulbs = nQtyBulbs
        If bEnable_Heading = True Then model.Heading = nHeading
        If bEnable_Slope = True Then model.Slope = nSlope
        If bEnable_Visibility = True Then
            model.Spread_H = nSpread_H
            model.Spread_V = nSpread_V
        End If
        model.Size_Min = nLOD_Size_Min
        model.Size_Max = nLOD_Size_Max
        model.Range_NM = nLOD_Range
        model.Guid_Call = sGuid_Call
        model.Guid_Attach = sGuid_Attach

        model.MdlName = model.ElementName
        ' Only one leading "%" is stripped for MdlName, so "%Beacon" becomes "Beacon". ElementName
        ' keeps the "%", which later picks the message and names the INI file.
        If model.MdlName.StartsWith("%") Then model.MdlName = model.MdlName.Substring(1)

        'Make the model from its base model; "" means it was made
        If MakeModels.MakeJustModel(model, "", False) = "" Then
            sFile = sPath_Lights_INI & "\" & model.ElementName & ".ini"
            sData = MakeModelIni(model)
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
            If model.ElementName.StartsWith("%") Then
                sMsg = "Please note, if you want these changes to be permanent, you must update the .def file.  Otherwise, they will be lost the next time you Make (the) Array."
            Else
                sMsg = ""
            End If

            'put up the final msg
            MessageBox_NonModal.MsgBox_NonModal("Light INI file saved.  " & sMsg, 0, 5000)
        End If

    End Sub

End Class
