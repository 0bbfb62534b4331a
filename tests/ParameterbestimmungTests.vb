Public Class ParameterbestimmungTests

    Private Const strTGW As String = "CREATE TABLE KDB_TGW_SoHJ (Datum TEXT, Kalib REAL);" & vbCrLf & "CREATE TABLE KDB_TGW_WiHJ (Datum TEXT, Kalib REAL);" & vbCrLf

    ''' <summary>
    ''' A winter day wet in hour 10; summer day A wet in hours 10 and 11 (one 2-hour block),
    ''' summer day B wet in hours 12 and 20 (two 8-hour blocks). All three are isolated days.
    ''' </summary>
    Private Function writeKalib() As String
        writeDB("Tageswerte.mdb", strTGW)
        Return writeTage("Kalib", tageDay(#1/15/2000#, 10, 0.5), tageDay(#6/10/2000#, 10, 2.0, 11, 1.0), tageDay(#6/20/2000#, 12, 1.0, 20, 2.0))
    End Function

    <Fact>
    Public Sub calcCascade_writes_parameter_files_that_the_readers_take_back()
        Kalibrator.calcCascade(writeKalib(), False, True)
        Dim P As Disaggregator.structParam = readParameters("Kalib", False)

        ' day level, below mean, isolated: scheme 2 (A) and scheme 4 (B), half each
        Assert.Equal(0.5, P.dblDivBF3(2, 0, 0, 3, 0, 0))
        Assert.Equal(0.5, P.dblDivBF3(4, 0, 0, 3, 0, 0))
        Assert.Equal(1.0, P.dblDivBF3(2, 0, 0, 3, 0, 1))
        ' 8 hours: A's block wet in its first half; B's first block (a starting box) in its second
        Assert.Equal(1.0, P.dblDivBF2(1, 0, 0, 3, 1, 0))
        Assert.Equal(1.0, P.dblDivBF2(0, 0, 0, 0, 1, 0))
        ' 2 hours: B's blocks below the mean are wet in one hour, A's above it in both
        Assert.Equal(1.0, P.dblDivBF2(1, 0, 0, 3, 3, 0))
        Assert.Equal(1.0, P.dblDivBF2(2, 1, 0, 3, 3, 0))
        ' mean volumes: day 3.0, 2 hours (3 + 1 + 2) / 3, 8 hours starting box 1.0, no sample 99
        Assert.Equal(3.0, P.dblBorders(3, 0, 0, 0))
        Assert.Equal(2.0, P.dblBorders(3, 0, 3, 0))
        Assert.Equal(1.0, P.dblBorders(0, 0, 1, 0))
        Assert.Equal(99.0, P.dblBorders(0, 0, 0, 0))
        Assert.Equal(0.5, P.dblBorders(3, 0, 0, 1))
        ' weighting factor classes: B's first share 1/3 in class 2, A's 2/3 in class 4
        Assert.Equal(1.0, P.dblWF(2, 0, 0, 3, 3, 0))
        Assert.Equal(1.0, P.dblWF(4, 1, 0, 3, 2, 0))

        ' "Alle Ebenen ausgeben": the core-period values of each level
        Dim strKE As String = programPath("Logs\Kalib_KE_Reihen") & "Kalib_Kalib_KE"
        Assert.Equal({"0.5", "3", "3"}, File.ReadAllLines(strKE & "1.txt").Select(Function(s) s.Split(";"c)(2)))
        Assert.Equal({"0.5", "0", "0", "3", "0", "0", "1", "2", "0"}, File.ReadAllLines(strKE & "2.txt").Select(Function(s) s.Split(";"c)(2)))
        Assert.Equal(18, File.ReadAllLines(strKE & "3.txt").Length)
        Assert.Equal(36, File.ReadAllLines(strKE & "4.txt").Length)
        Assert.Equal("2", File.ReadAllLines(strKE & "5.txt")(24 + 2).Split(";"c)(2))
    End Sub

    <Fact>
    Public Sub calcCascade_with_weather_patterns_counts_the_rainy_days_per_pattern()
        Dim strTage As String = writeKalib()
        writeDB("WL_WEREXIV.mdb", "CREATE TABLE objWL_ERA40_Re_feuchte (Datum TEXT, ZC INTEGER);" & vbCrLf &
            "INSERT INTO objWL_ERA40_Re_feuchte VALUES ('2000-01-01', 1), ('2000-01-15', 5), ('2000-06-10', 2), ('2000-06-20', 2), ('2000-12-31', 1);")

        Kalibrator.calcCascade(strTage, True, False)

        Dim strSommer() As String = File.ReadAllLines(programPath("Stationen_Parameter") & "WL_Kalib_Parameter_Sommer.txt")
        Assert.Equal("0;2;0;0;0;0;0;0", strSommer(Array.IndexOf(strSommer, "[Besetzung Wetterlagenklassen]") + 1))
        Dim strWinter() As String = File.ReadAllLines(programPath("Stationen_Parameter") & "WL_Kalib_Parameter_Winter.txt")
        Assert.Equal("0;0;0;0;1;0;0;0", strWinter(Array.IndexOf(strWinter, "[Besetzung Wetterlagenklassen]") + 1))
        Dim P As Disaggregator.structParam = readParameters("Kalib", True)
        Assert.Equal(0.5, P.dblDivBF3(2, 0, 1, 3, 0, 0))
        Assert.Equal(1.0, P.dblDivBF3(2, 0, 4, 3, 0, 1))
        Assert.Equal(3.0, P.dblBorders(3, 1, 0, 0))
        Assert.Equal(99.0, P.dblBorders(3, 0, 0, 0))
    End Sub

    <Fact>
    Public Sub calcCascade_counts_the_4_hour_splits_of_the_core_period_only()
        ' core blocks wet in one half (hour 10); hours 8 to 11 of the next day, indices 32 to
        ' 35, are the next day's first core block and wet in both halves
        writeDB("Tageswerte.mdb", strTGW)
        Kalibrator.calcCascade(writeTage("Kalib", tageDay(#6/10/2000#, 10, 1.0, 32, 1.0, 33, 1.0, 34, 1.0, 35, 1.0)), False, False)

        Dim P As Disaggregator.structParam = readParameters("Kalib", False)
        For VK As Integer = 0 To 1
            For PK As Integer = 0 To 3
                Assert.Equal(0.0, P.dblDivBF2(2, VK, 0, PK, 2, 0))
            Next
        Next
        Assert.Equal(1.0, P.dblDivBF2(0, 0, 0, 3, 2, 0))
    End Sub

    <Fact>
    Public Sub a_missing_day_before_is_replaced_by_the_pre_run_rain_as_calcCascade_does()
        ' 3.0 mm in the pre-run, the day before NULL, the day after dry: an ending box
        writeDB("Tageswerte.mdb", strTGW & "INSERT INTO KDB_TGW_SoHJ VALUES ('2000-06-09', NULL), ('2000-06-11', 0);")
        Kalibrator.calcCascade(writeTage("Kalib", tageDay(#6/10/2000#, 2, 3.0, 10, 1.0)), False, False)

        Dim P As Disaggregator.structParam = readParameters("Kalib", False)
        Assert.Equal(1.0, P.dblBorders(2, 0, 0, 0))
        Assert.Equal(99.0, P.dblBorders(3, 0, 0, 0))
        Assert.Equal(1.0, P.dblDivBF3(2, 0, 0, 2, 0, 0))
    End Sub

End Class
