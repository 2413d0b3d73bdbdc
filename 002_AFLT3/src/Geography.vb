''' <summary>
''' Positions on the earth: reading a latitude or longitude from text, and the point at a distance
''' and heading from another. Shared by the main program and the SimObjects program.
''' </summary>
Friend Module Geography

    Friend Const EARTH_RADIUS_M As Double = 6371008.8

    ''' <summary>
    ''' Reads a position in degrees from signed decimal degrees ("-33.95"), or with a hemisphere
    ''' letter before or after it ("S33.95", "33.95S"), optionally as degrees, minutes and seconds
    ''' ("N47 25.89", "N47° 25' 53.4"""). S and W give a negative value. False when the text is
    ''' not a position, when its letter is not one of sHemispheres, or when it is past nLimit.
    ''' </summary>
    Friend Function EvaluatePos(ByVal sPos As String, ByRef nValue As Double, ByVal nLimit As Double, ByVal sHemispheres As String, ByVal bMsg As Boolean) As Boolean
        Dim nSign As Double = 1
        Dim sHemisphere As String = ""
        Dim nPos As Double = 0
        Dim nPart As Double

        sPos = If(sPos, "").Trim.ToUpper
        If sPos <> "" AndAlso "NSEW".Contains(sPos.Substring(0, 1)) Then
            sHemisphere = sPos.Substring(0, 1)
            sPos = sPos.Substring(1).Trim
        ElseIf sPos <> "" AndAlso "NSEW".Contains(sPos.Substring(sPos.Length - 1)) Then
            sHemisphere = sPos.Substring(sPos.Length - 1)
            sPos = sPos.Substring(0, sPos.Length - 1).Trim
        End If
        If sHemisphere = "S" Or sHemisphere = "W" Then nSign = -1
        If sPos.StartsWith("-") Then
            nSign = -nSign
            sPos = sPos.Substring(1)
        End If

        Dim aParts() As String = sPos.Replace("°", " ").Replace("'", " ").Replace("""", " ").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim bValid As Boolean = aParts.Length >= 1 And aParts.Length <= 3 And (sHemisphere = "" Or sHemispheres.Contains(sHemisphere))
        For i As Integer = 0 To aParts.Length - 1
            If Not bValid Then Exit For
            bValid = Double.TryParse(aParts(i), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.CurrentCulture, nPart) OrElse
                     Double.TryParse(aParts(i), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, nPart)
            bValid = bValid And (i = 0 Or nPart < 60)
            nPos += nPart / Math.Pow(60, i)
        Next
        bValid = bValid AndAlso nPos <= nLimit

        If bValid Then
            nValue = nSign * nPos
        ElseIf bMsg Then
            MsgBox("Invalid position """ & sPos & """.", MsgBoxStyle.Exclamation)
        End If
        Return bValid
    End Function

    ''' <summary>
    ''' The position in degrees that EvaluatePos reads from sPos, with no limit; 0 when it is not one.
    ''' </summary>
    Friend Function GetNumericPos(ByVal sPos As String, ByVal bMsg As Boolean) As Double
        Dim nValue As Double = 0
        EvaluatePos(sPos, nValue, 180, "NSEW", bMsg)
        Return nValue
    End Function

    ''' <summary>
    ''' The point nDistance_M metres from (nLat, nLon) along the great circle that leaves it at
    ''' nHeading degrees true (any value, e.g. -90 or 450). All positions in degrees.
    ''' </summary>
    Friend Sub PositionFromDistAndHeading(ByVal nLat As Double, ByVal nLon As Double, ByVal nDistance_M As Double, ByVal nHeading As Double, ByRef nLat_New As Double, ByRef nLon_New As Double)
        Dim nRad As Double = Math.PI / 180
        Dim nAngle As Double = nDistance_M / EARTH_RADIUS_M
        Dim nLat1 As Double = nLat * nRad
        Dim nHdg As Double = nHeading * nRad
        Dim nLat2 As Double = Math.Asin(Math.Sin(nLat1) * Math.Cos(nAngle) + Math.Cos(nLat1) * Math.Sin(nAngle) * Math.Cos(nHdg))
        Dim nLon2 As Double = nLon * nRad + Math.Atan2(Math.Sin(nHdg) * Math.Sin(nAngle) * Math.Cos(nLat1), Math.Cos(nAngle) - Math.Sin(nLat1) * Math.Sin(nLat2))

        nLat_New = nLat2 / nRad
        nLon_New = nLon2 / nRad
        ' Keeps the longitude within -180 to 180 when the point crosses the date line.
        If nLon_New > 180 Then nLon_New -= 360
        If nLon_New < -180 Then nLon_New += 360
    End Sub

End Module
