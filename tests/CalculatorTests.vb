Imports CalculationLib
Imports Xunit

''' <summary>
''' Tests for Calculator: the Run helper builds a RunResultsData from compact sample rows and a pko1
''' control Ct, calls ExecuteCalculate, and each test checks one part of the returned
''' EndResultsData. Most tests share the two-sample run from TwoSamples, so their expected numbers
''' trace back to that one set of inputs.
''' </summary>
Public Class CalculatorTests
    ' Each sample as (age, Mix1 Green Ct, Mix1 Yellow Ct), and the pko1 control's Mix1 Yellow Ct.
    Private Shared Function Run(pko1YellowCt As Double, ParamArray samples As Double()()) As Calculator.EndResultsData
        Dim data As New Calculator.RunResultsData
        data.Samples = samples.Select(Function(s)
                                          Dim sample As New Calculator.SampleMeasureData With {.Age = s(0)}
                                          sample.Mix1.Green.Ct = s(1)
                                          sample.Mix1.Yellow.Ct = s(2)
                                          Return sample
                                      End Function).ToArray()
        data.Reagents.pko1.Mix1.Yellow.Ct = pko1YellowCt
        ' The same data object is passed as all three arguments, as the example program does.
        Return New Calculator().ExecuteCalculate(data, data, data)
    End Function

    Private Shared Function TwoSamples() As Calculator.EndResultsData
        ' The first sample is a 35-year-old with Cts 20 and 30, the second has age 0 with Cts 22.5
        ' and 18, and the pko1 Yellow Ct of 15 stays under the limit of 20 tested further down.
        Return Run(15, {35, 20, 30}, {0, 22.5, 18})
    End Function

    <Fact>
    Public Sub SampleTextGivesAgeAndFlagsAgeZero()
        ' Res_str gives the age in English and Russian, and only an age of 0 sets IsError with
        ' messages in both languages.
        Dim res = TwoSamples()
        Dim adult = res.Samples(0).Res_str
        Assert.Equal("35 years old", adult.Result1)
        Assert.Equal("35 лет", adult.Result2)
        Assert.False(adult.IsError)
        Assert.Null(adult.ErrorMessage1)
        Dim newborn = res.Samples(1).Res_str
        Assert.Equal("0 years old", newborn.Result1)
        Assert.Equal("0 лет", newborn.Result2)
        Assert.True(newborn.IsError)
        Assert.Equal("Age can not be equal to 0", newborn.ErrorMessage1)
        Assert.Equal("Возраст равен 0", newborn.ErrorMessage2)
    End Sub

    <Fact>
    Public Sub SampleNumberIsSumOfCts()
        Dim res = TwoSamples()
        ' The first sample gives 20 + 30 = 50 and the second 22.5 + 18 = 40.5; neither counts as
        ' an error.
        Assert.Equal(50.0, res.Samples(0).Res_digit.Result)
        Assert.Equal(40.5, res.Samples(1).Res_digit.Result)
        Assert.False(res.Samples(1).Res_digit.IsError)
    End Sub

    <Fact>
    Public Sub SampleAdditionalResultsComeFromCts()
        ' Only the first sample is checked, and all expected values are taken from its run.
        Dim extra = TwoSamples().Samples(0).AdditionalResults
        Assert.Equal(20.0, extra.Mixes.Mix1.AdditionalRes1)
        Assert.Equal(30.0, extra.Mixes.Mix1.AdditionalRes5)
        Assert.Equal(15.0, extra.Channels.Green.AdditionalRes2)
        Assert.Equal(10.0, extra.Channels.Green.AdditionalRes6)
        Assert.Equal(25.0, extra.Channels.Yellow.AdditionalRes2)
        Assert.Equal(20.0, extra.Channels.Yellow.AdditionalRes6)
        ' These four values are compared to 9 decimal places, so tiny floating-point differences
        ' still pass.
        Assert.Equal(31.2, extra.Mixes.Mix1.Channels.Green.AdditionalRes3, 9)
        Assert.Equal(43.5, extra.Mixes.Mix1.Channels.Green.AdditionalRes7, 9)
        Assert.Equal(24.8, extra.Mixes.Mix1.Channels.Yellow.AdditionalRes3, 9)
        Assert.Equal(53.4, extra.Mixes.Mix1.Channels.Yellow.AdditionalRes7, 9)
        Assert.Equal(30.0, extra.AdditionalRes4)
        Assert.Equal(40.0, extra.AdditionalRes8)
    End Sub

    <Fact>
    Public Sub ChartAndRunAdditionalResults()
        Dim res = TwoSamples()
        Dim chart = res.Graphs.Chart1
        ' The polyline has one point per sample, with X as the sample's index and Y as its age:
        ' (0, 35) for the adult and (1, 0) for the newborn.
        Assert.Equal({(0.0, 35.0), (1.0, 0.0)}, chart.Polyline1.Points.Select(Function(p) (p.X, p.Y)))
        Assert.Equal(1.0, chart.Line1.K)
        Assert.Equal(1.0, chart.Line1.B)
        Assert.Equal({(5.0, 10.0), (1.0, 2.0), (7.0, 9.0)}, chart.Points1.Points.Select(Function(p) (p.X, p.Y)))
        Dim extra = res.AdditionalResults
        ' The run-level additional results are checked against constants that do not appear among
        ' this test's inputs.
        Assert.Equal(2.56, extra.AdditionalRes12)
        Assert.Equal(5.689, extra.AdditionalRes16)
        Assert.Equal(6.45, extra.Mixes.Mix1.AdditionalRes9)
        Assert.Equal(9.89, extra.Mixes.Mix1.AdditionalRes13)
        Assert.Equal(89.6, extra.Channels.Green.AdditionalRes10)
        Assert.Equal(85.46, extra.Channels.Green.AdditionalRes14)
        Assert.Equal(59.6, extra.Channels.Yellow.AdditionalRes10)
        Assert.Equal(75.46, extra.Channels.Yellow.AdditionalRes14)
        Assert.Equal(5.869, extra.Mixes.Mix1.Channels.Green.AdditionalRes11)
        Assert.Equal(6.69, extra.Mixes.Mix1.Channels.Green.AdditionalRes15)
        Assert.Equal(9.78, extra.Mixes.Mix1.Channels.Yellow.AdditionalRes11)
        Assert.Equal(8.69, extra.Mixes.Mix1.Channels.Yellow.AdditionalRes15)
    End Sub

    <Fact>
    Public Sub RunStatusErrorOnlyAbovePko1Ct20()
        ' Exactly 20 still gives RunStatusOk with both comments null, while 20.5 gives
        ' RunStatusError, so the limit is strict.
        Dim ok = Run(20, {35, 20, 30}, {40, 21, 31})
        Assert.Equal(E_RunStatus.RunStatusOk, ok.RunStatus)
        Assert.Null(ok.RunComment1)
        Assert.Null(ok.RunComment2)
        Dim failed = Run(20.5, {35, 20, 30}, {40, 21, 31})
        Assert.Equal(E_RunStatus.RunStatusError, failed.RunStatus)
        Assert.Equal("Ct is greater then 20", failed.RunComment1)
        Assert.Equal("Ct больше 20", failed.RunComment2)
    End Sub
End Class
