Imports System.Reflection

Public Class BuildTests

    <Fact>
    Public Sub ScanBGLSection_Walks_The_Block_Make_BGL_Writes()
        ' ScanBGLSection and OpCodeSize below are only called after the opcode tables have been
        ' set up here.
        Common.Initialize_OpCodes()
        ' MakeLight_Att's members are non-public and shared, so the test reaches them through
        ' reflection rather than by name.
        Dim tModule As Type = GetType(MakeModel_9).Assembly.GetType("AFLT3.MakeLight_Att")
        Dim bFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        ' byBGL starts as an empty array, so what is read back afterwards holds only the bytes
        ' Make_BGL writes.
        tModule.GetField("byBGL", bFlags).SetValue(Nothing, New Byte() {})
        tModule.GetMethod("Make_BGL", bFlags).Invoke(Nothing, Nothing)
        Dim byBGL() As Byte = CType(tModule.GetField("byBGL", bFlags).GetValue(Nothing), Byte())

        ' CALL_32 at 8 leads to the group at 18 and back to END at 14.
        Assert.Equal(14, MakeModel_9.ScanBGLSection(New Common.Model, byBGL, New List(Of Integer)))
        ' The opcode at offset 8 is the CALL_32 named above, and it is expected to take 6 bytes.
        Assert.Equal(6, Common.OpCodeSize(&H8A, byBGL, 8))
        ' The expected size depends on the value 3 stored at offset 6: two bytes for each unit of
        ' it plus 8, giving 14.
        Assert.Equal(2 * 3 + 8, Common.OpCodeSize(&HB9, New Byte() {&HB9, 0, 0, 0, 0, 0, 3, 0}, 0))
    End Sub

    <Fact>
    Public Sub Geography_Reads_Positions_And_Moves_Along_A_Heading()
        Dim nValue As Double = 7
        ' A plain signed number is taken as it stands, within the limit of 90 for the letters N
        ' and S.
        Assert.True(Geography.EvaluatePos("-33.5", nValue, 90, "NS", False))
        Assert.Equal(-33.5, nValue, 6)
        ' A leading letter with degrees and minutes: 47 + 30/60 gives 47.5.
        Assert.True(Geography.EvaluatePos("N47 30", nValue, 90, "NS", False))
        Assert.Equal(47.5, nValue, 6)
        ' A trailing W makes the value negative, and longitudes are allowed up to 180.
        Assert.True(Geography.EvaluatePos("122.25W", nValue, 180, "EW", False))
        Assert.Equal(-122.25, nValue, 6)
        ' Bad latitudes: past 90, a longitude letter, not a number. The value is left alone.
        nValue = 7
        Assert.False(Geography.EvaluatePos("91.2", nValue, 90, "NS", False))
        Assert.False(Geography.EvaluatePos("E10", nValue, 90, "NS", False))
        Assert.False(Geography.EvaluatePos("4x.1", nValue, 90, "NS", False))
        Assert.Equal(7, nValue)
        ' S makes the degrees-and-minutes value negative: -(45 + 15/60) gives -45.25.
        Assert.Equal(-45.25, Geography.GetNumericPos("S45 15", False), 6)

        Dim nLat, nLon, nLat2, nLon2 As Double
        ' 111195 m is about one degree of arc on the Earth's mean radius, so heading north from
        ' 0,0 ends near latitude 1.
        Geography.PositionFromDistAndHeading(0, 0, 111195, 0, nLat, nLon)
        Assert.Equal(1.0, nLat, 3)
        Assert.Equal(0.0, nLon, 6)
        ' A heading of -270 points the same way as 90. 5000 m east from longitude 179.99 crosses
        ' the antimeridian, so the longitude has to wrap to about -179.96.
        Geography.PositionFromDistAndHeading(10, 179.99, 5000, -270, nLat, nLon)
        Geography.PositionFromDistAndHeading(10, 179.99, 5000, 90, nLat2, nLon2)
        Assert.Equal(nLat2, nLat, 9)
        Assert.True(nLon < -179.9 And nLon = nLon2)
    End Sub

End Class
