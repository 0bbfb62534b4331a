''' <summary>The rules that calibration rests on.</summary>
Public Class KalibrierungRulesTests

    <Fact>
    Public Sub getWFK_puts_a_factor_in_k_by_7_to_k_plus_1_by_7_into_class_k()
        Assert.Equal(0S, Kalibrator.getWFK(0))
        ' Exactly 1/7 still counts as class 0 while 0.143 is class 1, so an upper border belongs
        ' to the lower class. 0.5 × 7 = 3.5 gives class 3, 1 gives class 6, and anything above 1
        ' gives -1.
        Assert.Equal(0S, Kalibrator.getWFK(1 / 7))
        Assert.Equal(1S, Kalibrator.getWFK(0.143))
        Assert.Equal(2S, Kalibrator.getWFK(0.4))
        Assert.Equal(3S, Kalibrator.getWFK(0.5))
        Assert.Equal(6S, Kalibrator.getWFK(1))
        Assert.Equal(-1S, Kalibrator.getWFK(1.2))
    End Sub

    <Fact>
    Public Sub position_and_volume_class_at_their_borders()
        ' 0 starting, 1 enclosed, 2 ending, 3 isolated; a gap marker counts as dry
        Assert.Equal(0S, callPrivate(GetType(Kalibrator), "getPositionClass", 0.0, 0.1))
        Assert.Equal(1S, callPrivate(GetType(Kalibrator), "getPositionClass", 0.1, 0.1))
        Assert.Equal(2S, callPrivate(GetType(Kalibrator), "getPositionClass", 0.1, 0.0))
        ' The first argument is the day before and the second the day after. -9.9 followed by 0 is
        ' dry on both sides, hence isolated.
        Assert.Equal(3S, callPrivate(GetType(Kalibrator), "getPositionClass", -9.9, 0.0))
        Assert.Equal(0S, Kalibrator.getVolumeClass(2.3, 2.3))
        ' Equal arguments give class 0, and only the larger second argument gives class 1.
        Assert.Equal(1S, Kalibrator.getVolumeClass(2.3, 2.4))
    End Sub

    <Fact>
    Public Sub WeibullML_fits_a_Weibull_sample_and_gives_minus_9_9_where_it_cannot()
        ' quantiles of the Weibull distribution with shape 2 and scale 0.4
        Dim dblX(199) As Double
        For i As Integer = 0 To 199
            ' This is the inverse Weibull distribution function with shape 2,
            ' 0.4·(−ln(1−p))^(1/2), taken at p = (i + 0.5)/200, the midpoints of 200 equal
            ' probability steps.
            dblX(i) = 0.4 * Math.Sqrt(-Math.Log(1 - (i + 0.5) / 200))
        Next
        Dim dblShape, dblScale As Double
        Assert.True(Weibullator.WeibullML(dblX, dblShape, dblScale))
        Assert.InRange(dblShape, 1.9, 2.1)
        Assert.InRange(dblScale, 0.38, 0.42)

        ' Three equal values have no spread, so no fit exists and both outputs become -9.9.
        Assert.False(Weibullator.WeibullML({0.5, 0.5, 0.5}, dblShape, dblScale))
        Assert.Equal(-9.9, dblShape)
        Assert.Equal(-9.9, dblScale)
        ' a share rounded to zero has no logarithm
        Assert.False(Weibullator.WeibullML({0.0, 0.3, 0.6}, dblShape, dblScale))
        Assert.Equal(-9.9, dblScale)
    End Sub

    <Fact>
    Public Sub calcWF1ClassNumber_takes_fewer_classes_while_one_stays_empty()
        ' with four classes the third (0.5 to 0.75) stays empty, with three all are filled
        Dim dblValues() As Double = {0.1, 0.4, 0.9}
        Assert.Equal(3, callPrivate(GetType(Weibullator), "calcWF1ClassNumber", dblValues))
        ' The array is changed in place: each share is replaced by its 1-based class among the
        ' chosen number of classes, so 0.1, 0.4 and 0.9 become classes 1, 2 and 3 of thirds.
        Assert.Equal({1.0, 2.0, 3.0}, dblValues)
        Dim dblSeven() As Double = {0.1, 0.2, 0.3, 0.45, 0.6, 0.75, 0.9}
        ' Each of these seven shares falls into a different seventh, so no class stays empty and
        ' all seven are kept.
        Assert.Equal(7, callPrivate(GetType(Weibullator), "calcWF1ClassNumber", dblSeven))
    End Sub

End Class
