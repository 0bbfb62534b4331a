''' <summary>The rules that disaggregation rests on.</summary>
Public Class DisaggregierungRulesTests

    ''' <summary>
    ''' Fixed start indices for the parameter arrays. rndDiv takes VK by reference and may change
    ''' it, so a test that needs another start value uses its own local, as VK1 below. KE is 1 so
    ''' that the slot KE - 1 stays inside the arrays.
    ''' </summary>
    Private VK As Short = 0, WL As Short = 0, PK As Short = 3, KE As Short = 1, JZ As Short = 0

    <Fact>
    Public Sub rndDiv_walks_the_running_sums_switches_VK_and_falls_back()
        Dim P As Disaggregator.structParam = newParameter()
        P.dblDivBF2(0, 0, WL, PK, KE, JZ) = 0.2 : P.dblDivBF2(1, 0, WL, PK, KE, JZ) = 0.5 : P.dblDivBF2(2, 0, WL, PK, KE, JZ) = 0.298
        ' The running sums are 0.2, 0.7 and 0.998. A draw equal to a running sum, as 0.2 here,
        ' still falls to that division, and 0.6 lies between 0.2 and 0.7, so it gives division 1.
        Assert.Equal(0S, Disaggregator.rndDiv(0.2, P.dblDivBF2, VK, WL, PK, KE, JZ))
        Assert.Equal(1S, Disaggregator.rndDiv(0.6, P.dblDivBF2, VK, WL, PK, KE, JZ))
        ' above the rounded total 0.998: the last division with a positive share
        Assert.Equal(2S, Disaggregator.rndDiv(0.999, P.dblDivBF2, VK, WL, PK, KE, JZ))
        ' Row 0 has positive shares, so rndDiv leaves VK as it was.
        Assert.Equal(0S, VK)

        ' a row that sums to zero switches to the other volume class
        Dim VK1 As Short = 1
        ' No shares are set for VK = 1 in this test, so the draw 0.5 is taken from row 0, where it
        ' falls between 0.2 and 0.7. That gives division 1, and VK1 comes back as 0.
        Assert.Equal(1S, Disaggregator.rndDiv(0.5, P.dblDivBF2, VK1, WL, PK, KE, JZ))
        Assert.Equal(0S, VK1)
    End Sub

    <Fact>
    Public Sub rndWF_stays_below_1_minus_the_first_share()
        ' The edge draws 0 and 1.0 are included. With a first share of 0.6 every result must lie
        ' in 0 to 0.4, and the tiny margin takes up floating-point rounding.
        For Each dblRnd As Double In {0.0, 0.5, 0.999, 1.0}
            Assert.InRange(Disaggregator.rndWF(dblRnd, 2, 0.5, 0.6), 0, 0.4 + 0.000000001)
        Next
        ' A first share of 1 leaves nothing, so the result is exactly 0 for any draw.
        Assert.Equal(0.0, Disaggregator.rndWF(0.5, 2, 0.5, 1))
    End Sub

    <Fact>
    Public Sub rndWF_Alt_draws_inside_the_class_and_cuts_it_at_1_minus_the_first_share()
        ' Class 2 of seven spans 2/7 to 3/7, so the draws 0 and 1 land on its two borders.
        Assert.Equal(2 / 7, Disaggregator.rndWF_Alt(0, 2), 9)
        Assert.Equal(3 / 7, Disaggregator.rndWF_Alt(1, 2), 9)
        ' With a first share of 0.7 the class is cut at 0.3. It then runs from about 0.2857 to
        ' 0.3, and the draw 0.5 lands halfway, at about 0.2929.
        Assert.Equal(0.293, Disaggregator.rndWF_Alt(0.5, 2, 0.7), 3)
        Assert.Equal(0.3, Disaggregator.rndWF_Alt(1, 2, 0.7), 9)
    End Sub

    <Fact>
    Public Sub the_steps_keep_0_1_for_each_part_and_the_sum()
        Dim P As Disaggregator.structParam = newParameter()
        ' One seeded generator is reused for all four calls. The rounded results come from the 0.1
        ' limits, so they hold for whatever draw each call meets.
        Dim rndGen As New Random(1)
        ' halves: division 2 with a factor in class 6 (cut to leave 0.1) or in class 0 (raised to 0.1)
        P.dblDivBF2(2, VK, WL, PK, KE, JZ) = 1
        ' At level KE the halving step reads its factor classes from the dblWF slot KE - 1.
        P.dblWF(6, VK, WL, PK, KE - 1, JZ) = 1
        Assert.Equal({0.2, 0.1}, Disaggregator.stepDisaggBF2(P, rndGen, 0.3, VK, WL, PK, KE, JZ, False).Select(Function(v) Math.Round(v, 9)))
        P.dblWF(6, VK, WL, PK, KE - 1, JZ) = 0 : P.dblWF(0, VK, WL, PK, KE - 1, JZ) = 1
        Assert.Equal({0.1, 0.2}, Disaggregator.stepDisaggBF2(P, rndGen, 0.3, VK, WL, PK, KE, JZ, False).Select(Function(v) Math.Round(v, 9)))

        ' thirds: division 3 with a first share in class 0, division 4 with one in class 6
        P.dblDivBF3(3, VK, WL, PK, 0, JZ) = 1
        P.dblWF(0, VK, WL, PK, 6, JZ) = 1
        Assert.Equal({0.1, 0.1, 0.1}, Disaggregator.stepDisaggBF3(P, rndGen, 0.3, VK, WL, PK, 0, JZ, False).Select(Function(v) Math.Round(v, 9)))
        ' Division 3 is cleared so that only division 4 can be drawn. Its third part stays dry,
        ' and its first share is cut so that the second part keeps 0.1.
        P.dblDivBF3(3, VK, WL, PK, 0, JZ) = 0 : P.dblDivBF3(4, VK, WL, PK, 0, JZ) = 1
        P.dblWF(6, VK, WL, PK, 3, JZ) = 1
        Assert.Equal({0.2, 0.1, 0.0}, Disaggregator.stepDisaggBF3(P, rndGen, 0.3, VK, WL, PK, 0, JZ, False).Select(Function(v) Math.Round(v, 9)))
    End Sub

    <Fact>
    Public Sub stepDisaggBF2_draws_from_the_Weibull_slot_it_tests()
        ' slot 0 (the day level's first share) fitted, the level's own slot KE + 10 not
        Dim P As Disaggregator.structParam = newParameter()
        P.dblDivBF2(2, VK, WL, PK, KE, JZ) = 1
        P.dblWeibull(0, VK, WL, PK, 0, JZ) = 2 : P.dblWeibull(1, VK, WL, PK, 0, JZ) = 0.4
        ' These -9.9 markers are what WeibullML gives when it cannot fit. The test expects the
        ' draw to use slot 0's shape 2 and scale 0.4 instead.
        P.dblWeibull(0, VK, WL, PK, KE + 10, JZ) = -9.9 : P.dblWeibull(1, VK, WL, PK, KE + 10, JZ) = -9.9

        ' True selects the Weibull draw that the test name refers to, where the calls above pass
        ' False.
        Dim dblParts() As Double = Disaggregator.stepDisaggBF2(P, New Random(1), 5.0, VK, WL, PK, KE, JZ, True)

        Assert.DoesNotContain(Double.NaN, dblParts)
        Assert.Equal(5.0, dblParts.Sum(), 9)
    End Sub

    <Fact>
    Public Sub stepDisaggBF3_applies_the_second_share_to_the_whole_day()
        ' division 3: the first share in class 1, the second share of class 1 in class 3 of 7
        Dim P As Disaggregator.structParam = newParameter()
        P.dblDivBF3(3, VK, WL, PK, 0, JZ) = 1
        P.intWF1KN(VK, WL, PK, JZ) = 7
        P.dblWF(1, VK, WL, PK, 6, JZ) = 1
        ' The second-share table sits at slot first class + intWF1KN, here 1 + 7 = 8, and holds
        ' class 3.
        P.dblWF(3, VK, WL, PK, 1 + 7, JZ) = 1
        Dim rndGen As New Random(1)
        For i As Integer = 1 To 50
            Dim dblParts() As Double = Disaggregator.stepDisaggBF3(P, rndGen, 10.0, VK, WL, PK, 0, JZ, False)
            ' Class 3 of 7 covers 3/7 to 4/7 of the whole 10.0, not of what the first share
            ' leaves. Fifty draws from one generator test different points within the class.
            Assert.InRange(dblParts(1) / 10.0, 3 / 7 - 0.005, 4 / 7 + 0.005)
            Assert.Equal(10.0, dblParts.Sum(), 9)
        Next
    End Sub

    <Fact>
    Public Sub readStation_takes_the_nearest_station_and_on_equal_distance_the_later_line()
        ' Lines are id;name;x;y. B at 3,4 and C at -4,3 both lie 5 from the origin, and A and D
        ' lie 10 from it. C is the later of the tied lines, and its id 3 must reach intHSID.
        File.WriteAllText(programPath("Data") & "Stationsliste.txt", "1;A;10;0" & vbCrLf & "2;B;3;4" & vbCrLf & "3;C;-4;3" & vbCrLf & "4;D;6;8" & vbCrLf)
        Dim P As Disaggregator.structParam = newParameter()
        Assert.True(Disaggregator.readStation(P))
        Assert.Equal("C", P.strHSName)
        Assert.Equal(3, P.intHSID)
    End Sub

End Class
