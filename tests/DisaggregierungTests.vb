''' <summary>
''' Runs disaggregation end to end, building its inputs through the real calibration and checking
''' startDisagg's hourly output against a daily series. prepare writes the weather-pattern table and
''' empty daily-value tables as SQL text, then calibrates Nord and Sued, Nord a second time with
''' patterns. Only after that does it list both stations and write ten daily values from 08.06.2000.
''' Every file goes into the program's shared folders, so each call rewrites them. disaggregate
''' passes a point at 100,190, closer to Nord than to Sued, and expects Nord to be chosen.
''' </summary>
Public Class DisaggregierungTests

    Private ReadOnly dblDays() As Double = {0, 2.5, 0.1, 0.2, 0, 12.3, 4.0, 0, 0.3, 1.0}

    ''' <summary>
    ''' Calibrates the stations Nord and Sued, Nord also with weather patterns, lists both in
    ''' Stationsliste.txt and writes a daily series from 08.06.2000 to Inputdaten.
    ''' </summary>
    Private Function prepare() As String
        Dim sbWL As New Text.StringBuilder("CREATE TABLE objWL_ERA40_Re_feuchte (Datum TEXT, ZC INTEGER);" & vbCrLf)
        For d As Integer = 1 To 30
            ' (d Mod 3) + 1 cycles 2, 3, 1 through June, so patterns 1 to 3 all occur.
            sbWL.Append("INSERT INTO objWL_ERA40_Re_feuchte VALUES ('2000-06-" & d.ToString("00") & "', " & (d Mod 3) + 1 & ");" & vbCrLf)
        Next
        writeDB("WL_WEREXIV.mdb", sbWL.ToString)
        writeDB("Tageswerte.mdb", "CREATE TABLE KDB_TGW_SoHJ (Datum TEXT, Nord REAL, Sued REAL);" & vbCrLf & "CREATE TABLE KDB_TGW_WiHJ (Datum TEXT, Nord REAL, Sued REAL);")
        For Each strStation As String In {"Nord", "Sued"}
            writeTage(strStation, tageDay(#6/2/2000#, 9, 1.2, 12, 0.4, 17, 2.0, 25, 0.7), tageDay(#6/5/2000#, 10, 2.0, 11, 1.0),
                tageDay(#6/12/2000#, 12, 1.0, 13, 0.5, 20, 2.0), tageDay(#6/20/2000#, 8, 0.3, 14, 3.1, 15, 0.2, 30, 1.5))
            Kalibrator.calcCascade(programPath("Stationen_Tage") & strStation & "_Tage.txt", False, False)
        Next
        Kalibrator.calcCascade(programPath("Stationen_Tage") & "Nord_Tage.txt", True, False)
        File.WriteAllText(programPath("Data") & "Stationsliste.txt", "1;Nord;100;200" & vbCrLf & "2;Sued;100;100" & vbCrLf)

        Dim strPath As String = programPath("Inputdaten") & "Ziel.txt"
        File.WriteAllLines(strPath, dblDays.Select(Function(v, i) #6/8/2000#.AddDays(i).ToString("dd.MM.yyyy") & ";" & CStr(v)))
        Return strPath
    End Function

    ''' <summary>Runs startDisagg as Start does, for a point nearer to Nord, and checks the series.</summary>
    Private Function disaggregate(ByVal strSzenario As String) As Disaggregator.structParam
        Dim strPath As String = prepare()
        Dim P As Disaggregator.structParam = newParameter()
        Dim dblOutput() As Double = Nothing
        P.strName = "Ziel" : P.dblRW = 100 : P.dblHW = 190 : P.strSzenario = strSzenario : P.strLauf = "1" : P.dtStart = #6/8/2000#
        ' The log is deleted first, so the File.Exists check proves that this run wrote it.
        File.Delete(programPath("Logs") & "Parameterlog.txt")

        Assert.True(Disaggregator.startDisagg(P, dblOutput, strPath, False, False))

        Assert.Equal("Nord", P.strHSName)
        Assert.True(File.Exists(programPath("Logs") & "Parameterlog.txt"))
        Assert.Equal(24 * dblDays.Length, dblOutput.Length)
        For d As Integer = 0 To dblDays.Length - 1
            ' Each day's 24 hours must sum back to the day's value after rounding to one decimal,
            ' and no hour may drop below 0 or exceed the day.
            Assert.Equal(dblDays(d), Math.Round(dblOutput.Skip(24 * d).Take(24).Sum(), 1))
            Assert.All(dblOutput.Skip(24 * d).Take(24), Sub(v) Assert.InRange(v, 0, dblDays(d)))
        Next
        Return P
    End Function

    <Fact>
    Public Sub startDisagg_without_scenario_gives_24_hours_a_day_that_sum_to_the_day()
        Assert.Equal("keinWL", disaggregate(Nothing).strSzenario)
    End Sub

    <Fact>
    Public Sub startDisagg_with_the_historical_weather_patterns()
        Assert.Equal("Historisch", disaggregate("Historisch").strSzenario)
    End Sub

End Class
