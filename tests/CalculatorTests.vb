' One class, so the tests run one after another: the calculator keeps its maps in Shared fields.
Public Class CalculatorTests
    ''' <summary>
    ''' NaN marks a channel with no Ct; Mixes copies it straight into ChannelData.Ct.
    ''' </summary>
    Private Const None As Double = Double.NaN

    ''' <summary>
    ''' The thresholds the tests below rely on are CtKplus 30, CtHPVMin 33 and CtHPVMax 35. The
    ''' serie's message texts are what the assertions compare against.
    ''' </summary>
    Private Shared Function NewSerie(minCtParam As String) As Calculator.SerieData
        Return New Calculator.SerieData With {
            .CtVKO = 30, .CtHPVMin = 33, .CtHPVMax = 35, .CtKplus = 30, .FailurePos = "+", .FailureNeg = "-",
            .NoDataErrorMessageEng = "No data", .NoDataErrorMessageRus = "Нет данных",
            .SampleVKOCommentEng = "IC failed", .SampleVKOCommentRus = "ВК не прошел",
            .SampleReorderCommentEng = "Repeat", .SampleReorderCommentRus = "Повторить",
            .MinCtParam = minCtParam, .ResultMap = "Mix1_Green=Res1;Mix1_Yellow=IC1", .TestGroups = "Mix1"}
    End Function

    ' Mix1 with the target Green (bindings HPV1/HPV2) and the internal control Yellow (IC1/IC2).
    Private Shared Function Mixes(green As Double, yellow As Double) As Dictionary(Of String, Calculator.PointData)
        Dim channels As New Dictionary(Of String, Calculator.ChannelData)
        ' Each tuple is (channel name, IsVko, binding prefix, Ct). The prefix gets 1 and 2
        ' appended, which is where "(HPV1+)" and "(IC2+)" in the control messages come from.
        For Each c In {("Green", False, "HPV", green), ("Yellow", True, "IC", yellow)}
            channels.Add(c.Item1, New Calculator.ChannelData With {.Ct = c.Item4, .Info = New ChannelInfo With {
                .Name = c.Item1, .IsVko = c.Item2, .ChannelBinding1 = c.Item3 & "1", .ChannelBinding2 = c.Item3 & "2"}})
        Next
        ' The single point is keyed and named Mix1, matching TestGroups and the Mix1_ entries of
        ' ResultMap.
        Return New Dictionary(Of String, Calculator.PointData) From {{"Mix1", New Calculator.PointData(channels) With {.MixName = "Mix1"}}}
    End Function

    ' Each control or sample is its (green, yellow) pair of Ct.
    Private Shared Function Calculate(Optional kminus As Double() = Nothing, Optional bminus As Double() = Nothing,
                                      Optional kplus As Double() = Nothing, Optional samples As Double()() = Nothing,
                                      Optional minCtParam As String = "Green=15;Yellow=15") As Calculator.EndResultsData
        ' A Nothing argument yields a Nothing array, so an omitted control stays unset rather than
        ' empty.
        Dim control = Function(ct As Double()) If(ct Is Nothing, Nothing, {New Calculator.MeasureData(Mixes(ct(0), ct(1)))})
        Dim run As New Calculator.RunResultsData()
        run.Reagents.Kminus = control(kminus)
        run.Reagents.Bminus = control(bminus)
        run.Reagents.Kplus = control(kplus)
        If samples IsNot Nothing Then
            run.Samples = samples.Select(Function(ct) New Calculator.SampleMeasureData(Mixes(ct(0), ct(1)))).ToArray()
        End If
        Dim calc As ICalculator = New Calculator()
        ' The same run is passed as source, processed and filtered results, so every input the
        ' calculator reads holds identical data.
        Return calc.ExecuteCalculate(NewSerie(minCtParam), run, run, run)
    End Function

    Private Shared Sub AssertRes1(result As Calculator.EndResultData, expected As Calculator.Res1AvailableValues,
                                  isError As Boolean, Optional comment1 As String = "", Optional comment2 As String = "")
        ' Comments default to "", so a result without messages must carry empty strings, not
        ' Nothing.
        Assert.Equal(expected, result.Res1.Result)
        Assert.Equal(isError, result.Res1.IsError)
        Assert.Equal(comment1, result.Res1.ErrorMessage1)
        Assert.Equal(comment2, result.Res1.ErrorMessage2)
    End Sub

    <Fact>
    Public Sub RunWithNoCtIsNoData()
        ' When every Ct is NaN, the run is NoData with the serie's two messages, and Samples stays
        ' Nothing.
        Dim res = Calculate(kminus:={None, None}, kplus:={None, None}, samples:={New Double() {None, None}})
        Assert.Equal(E_RunStatus.NoData, res.RunStatus)
        Assert.Equal("No data", res.RunComment1)
        Assert.Equal("Нет данных", res.RunComment2)
        Assert.Null(res.Samples)
    End Sub

    <Theory>
    <InlineData(15, "Green=15;Yellow=15", E_RunStatus.NoData)>
    <InlineData(15.5, "Green=15;Yellow=15", E_RunStatus.OK)>
    <InlineData(15, "Green=15", E_RunStatus.OK)>
    Public Sub CtAtOrBelowMinCtIsDropped(ct As Double, minCtParam As String, expected As E_RunStatus)
        ' With a Yellow minimum of 15, a Ct of 15 is dropped, so no Ct remains and the run is
        ' NoData. A Ct of 15.5 survives, giving OK. Without a Yellow entry, 15 is kept.
        Dim res = Calculate(samples:={New Double() {None, ct}}, minCtParam:=minCtParam)
        Assert.Equal(expected, res.RunStatus)
    End Sub

    <Fact>
    Public Sub NegativeControlsFailOnAnyCt()
        ' A target Ct of 31 in Kminus gives Contamination with the HPV bindings. A Bminus with no
        ' Ct is Ok. The second run moves the Ct to Yellow in Bminus, so the IC bindings appear
        ' instead.
        Dim res = Calculate(kminus:={31, None}, bminus:={None, None}, kplus:={25, 25})
        Assert.Equal(E_RunStatus.OK, res.RunStatus)
        AssertRes1(res.Reagents.Kminus(0), Calculator.Res1AvailableValues.Contamination, True, "(HPV1+)", "(HPV2+)")
        AssertRes1(res.Reagents.Bminus(0), Calculator.Res1AvailableValues.Ok, False)

        res = Calculate(kminus:={None, None}, bminus:={None, 28}, kplus:={25, 25})
        AssertRes1(res.Reagents.Kminus(0), Calculator.Res1AvailableValues.Ok, False)
        AssertRes1(res.Reagents.Bminus(0), Calculator.Res1AvailableValues.Contamination, True, "(IC1+)", "(IC2+)")
    End Sub

    <Fact>
    Public Sub PositiveControlNeedsCtAtOrBelowCtKplus()
        ' With CtKplus 30, a Ct of 30 passes. A Ct of 30.5, or none at all, gives Error_Failure.
        AssertRes1(Calculate(kplus:={30, 25}).Reagents.Kplus(0), Calculator.Res1AvailableValues.Ok, False)
        AssertRes1(Calculate(kplus:={30.5, 25}).Reagents.Kplus(0), Calculator.Res1AvailableValues.Error_Failure, True, "(HPV1-)", "(HPV2-)")
        AssertRes1(Calculate(kplus:={None, 25}).Reagents.Kplus(0), Calculator.Res1AvailableValues.Error_Failure, True, "(HPV1-)", "(HPV2-)")
    End Sub

    <Fact>
    Public Sub SampleTargetIsJudgedByCtHPVMinAndMax()
        ' Against CtHPVMin 33 and CtHPVMax 35, the test expects 33 to be Positive, 35
        ' Controversial with the reorder comments, and both 35.5 and no Ct Negative.
        Dim res = Calculate(samples:={New Double() {33, 25}, New Double() {35, 25}, New Double() {35.5, 25}, New Double() {None, 25}})
        AssertRes1(res.Samples(0), Calculator.Res1AvailableValues.Positive, False)
        AssertRes1(res.Samples(1), Calculator.Res1AvailableValues.Controversial, True, "Repeat", "Повторить")
        AssertRes1(res.Samples(2), Calculator.Res1AvailableValues.Negative, False)
        AssertRes1(res.Samples(3), Calculator.Res1AvailableValues.Negative, False)
        ' The additional results keep each channel's raw Ct per mix, independent of the verdict.
        Assert.Equal(35, res.Samples(1).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
        Assert.Equal(25, res.Samples(1).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
    End Sub

    <Fact>
    Public Sub FailedInternalControlMakesSampleInvalidUnlessTargetIsPositive()
        ' An IC with no Ct, or with Ct 31 (above CtVKO 30), makes a sample Invalid. A target Ct of
        ' 30 still gives Positive even though the IC has no Ct.
        Dim res = Calculate(samples:={New Double() {None, None}, New Double() {None, 31}, New Double() {30, None}})
        AssertRes1(res.Samples(0), Calculator.Res1AvailableValues.Invalid, True, "IC failed", "ВК не прошел")
        AssertRes1(res.Samples(1), Calculator.Res1AvailableValues.Invalid, True, "IC failed", "ВК не прошел")
        AssertRes1(res.Samples(2), Calculator.Res1AvailableValues.Positive, False)
    End Sub
End Class
