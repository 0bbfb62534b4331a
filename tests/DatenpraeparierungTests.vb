Public Class DatenpraeparierungTests

    ''' <summary>Writes an hourly file: two header lines, then station;yyyymmdd;h;value.</summary>
    Private Shared Function writeHourly(ByVal strName As String, ByVal dtStart As Date, ByVal intDays As Integer, ByVal fnValue As Func(Of Date, Integer, Double)) As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), strName & ".txt")
        Using sw As New StreamWriter(strPath)
            sw.WriteLine("Station " & strName)
            sw.WriteLine("Stat;Datum;Stunde;Wert")
            For d As Integer = 0 To intDays - 1
                For h As Integer = 0 To 23
                    sw.WriteLine(strName & ";" & dtStart.AddDays(d).ToString("yyyyMMdd") & ";" & h & ";" & CStr(fnValue(dtStart.AddDays(d), h)))
                Next
            Next
        End Using
        Return strPath
    End Function

    <Fact>
    Public Sub importSeries_writes_the_gap_free_days_with_header()
        ' Six days from 01.06.2000; day 3 has a gap at hour 20, in its core period.
        Dim strInput As String = writeHourly("Praep", #6/1/2000#, 6,
            Function(dt, h) If(dt.Day = 3 And h = 20, -9.9, If(h = 10, 1.5, 0)))

        Kalibrator.importSeries(strInput)

        Dim strLines() As String = File.ReadAllLines(Kalibrator.getDirectory(Kalibrator.strConstPathDays) & "Praep_Tage.txt")
        ' longest run 01.06. to 03.06. (2 days), 4 days written, 2 breaks (day 3 and the end of file)
        Assert.Equal("01.06.2000;03.06.2000;2;4;2", strLines(0))
        Assert.Equal("", strLines(1))
        ' day 1 from hour 0 with its 16 hours of overlap, day 2 from hour 16, day 3 left out,
        ' day 4 from hour 0 again, day 5 from hour 16
        Assert.Equal("20000601;0;0", strLines(2))
        Assert.Equal("20000601;10;" & CStr(1.5), strLines(12))
        Assert.Equal("20000602;16;0", strLines(2 + 40))
        Assert.Equal("20000604;0;0", strLines(2 + 64))
        Assert.Equal("20000605;16;0", strLines(2 + 104))
        Assert.Equal(2 + 128, strLines.Length)
        Assert.DoesNotContain("20000603;16;0", strLines)
    End Sub

    <Fact>
    Public Sub importSeries_keeps_the_days_before_a_gap_in_the_last_day()
        ' Four days from 01.06.2001; the last day has a gap at hour 18, after the last day kept.
        Dim strInput As String = writeHourly("PraepEnde", #6/1/2001#, 4,
            Function(dt, h) If(dt.Day = 4 And h = 18, -9.9, If(h = 10, 1.5, 0)))

        Kalibrator.importSeries(strInput)

        Dim strLines() As String = File.ReadAllLines(Kalibrator.getDirectory(Kalibrator.strConstPathDays) & "PraepEnde_Tage.txt")
        ' longest run 01.06. to 04.06. (3 days), 3 days written, 2 breaks (day 4 and the end of file)
        Assert.Equal("01.06.2001;04.06.2001;3;3;2", strLines(0))
        Assert.Equal("20010603;16;0", strLines(2 + 64))
        Assert.Equal("20010604;15;0", strLines(2 + 87))
        Assert.Equal(2 + 88, strLines.Length)
    End Sub

End Class
