' Turns processed run measurements into per-sample end results, chart data and a run status, all
' inside one `ExecuteCalculate` call that returns a fresh `EndResultsData`. For each processed
' sample, the age becomes a two-language string result and a chart point, and the Green and Yellow
' Ct values of Mix1 feed a numeric result and the derived additional values. The run status
' depends only on the Yellow Ct of reagent `pko1`. The nested classes below are the input and
' output shapes, and almost every child field is created with `New`, so long member chains can be
' written to without null checks.
Imports CalculationLib.GraphComponents
Imports CalculationLib
Partial Public Class Calculator
    Implements ICalculator
    ''' <summary>
    ''' Reads only `ProcessedRunResults`, which must have its `Samples` array set because its
    ''' `Length` sizes the output. An empty array gives an empty `res.Samples`, and the loop body
    ''' never runs.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData
        Dim res As New EndResultsData()
        ' ReDim leaves every element as Nothing, so each one is created inside the loop before
        ' use.
        ReDim res.Samples(ProcessedRunResults.Samples.Length - 1)
        For i As Integer = 0 To ProcessedRunResults.Samples.Length - 1
            res.Samples(i) = New EndResultData
            ' The age text is built even when the age is invalid, so a sample flagged as an error
            ' still carries its age in both languages.
            res.Samples(i).Res_str = New StringTestResult With {.Result1 = ProcessedRunResults.Samples(i).Age.ToString + " years old", .Result2 = ProcessedRunResults.Samples(i).Age.ToString + " лет"}
            ' Only an age of exactly zero is rejected; negative or fractional ages pass as valid.
            If ProcessedRunResults.Samples(i).Age = 0 Then
                res.Samples(i).Res_str.IsError = True
                res.Samples(i).Res_str.ErrorMessage1 = "Age can not be equal to 0"
                res.Samples(i).Res_str.ErrorMessage2 = "Возраст равен 0"
            Else
                res.Samples(i).Res_str.IsError = False
            End If
            res.Samples(i).Res_digit = New DigitalTestResult
            ' The numeric result sums the two Mix1 channels, e.g. Green 18 plus Yellow 22 gives
            ' 40.
            res.Samples(i).Res_digit.Result = ProcessedRunResults.Samples(i).Mix1.Green.Ct + ProcessedRunResults.Samples(i).Mix1.Yellow.Ct
            res.Samples(i).Res_digit.IsError = False
            Dim gp As New GraphPoint
            ' X is the sample's position in the array, so the polyline keeps the input order with
            ' one point per sample and Y equal to the age.
            gp.X = i
            gp.Y = ProcessedRunResults.Samples(i).Age
            res.Graphs.Chart1.Polyline1.Points.Add(gp)

            res.Samples(i).AdditionalResults.Mixes.Mix1.AdditionalRes1 = ProcessedRunResults.Samples(i).Mix1.Green.Ct
            res.Samples(i).AdditionalResults.Mixes.Mix1.AdditionalRes5 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct
            ' Worked example for Green Ct 20: channel Res2 is 15, Res6 is 10, mix-channel Res3 is
            ' 31.2 (20 × 1.56), and sample Res4 is 30.
            res.Samples(i).AdditionalResults.Channels.Green.AdditionalRes2 = ProcessedRunResults.Samples(i).Mix1.Green.Ct - 5
            res.Samples(i).AdditionalResults.Channels.Green.AdditionalRes6 = ProcessedRunResults.Samples(i).Mix1.Green.Ct - 10
            res.Samples(i).AdditionalResults.Channels.Yellow.AdditionalRes2 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct - 5
            res.Samples(i).AdditionalResults.Channels.Yellow.AdditionalRes6 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct - 10
            res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.AdditionalRes3 = ProcessedRunResults.Samples(i).Mix1.Green.Ct * 1.56
            ' The Green mix-channel slot for Res7 takes the Yellow Ct, and the Yellow slot for
            ' Res3 takes the Green Ct, each with its own factor.
            res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.AdditionalRes7 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct * 1.45
            res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.AdditionalRes3 = ProcessedRunResults.Samples(i).Mix1.Green.Ct * 1.24
            res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.AdditionalRes7 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct * 1.78
            res.Samples(i).AdditionalResults.AdditionalRes4 = ProcessedRunResults.Samples(i).Mix1.Green.Ct + 10
            res.Samples(i).AdditionalResults.AdditionalRes8 = ProcessedRunResults.Samples(i).Mix1.Yellow.Ct + 10
        Next
        ' The line is written with fixed values, both slope and intercept set to 1, independent of
        ' the input.
        res.Graphs.Chart1.Line1.B = 1
        res.Graphs.Chart1.Line1.K = 1
        Dim p1 As New GraphPoint
        p1.X = 5
        p1.Y = 10
        res.Graphs.Chart1.Points1.Points.Add(p1)
        ' Each point is created with `New` before its X and Y are set, and the three fixed points
        ' are added in the order (5,10), (1,2), (7,9).
        p1 = New GraphPoint
        p1.X = 1
        p1.Y = 2
        res.Graphs.Chart1.Points1.Points.Add(p1)
        p1 = New GraphPoint
        p1.X = 7
        p1.Y = 9
        res.Graphs.Chart1.Points1.Points.Add(p1)
        ' The check is strictly greater than 20, so a Ct of exactly 20 gives Ok and 20.5 gives an
        ' error. The run comments are set only on the error path and otherwise stay Nothing.
        If ProcessedRunResults.Reagents.pko1.Mix1.Yellow.Ct > 20 Then
            res.RunStatus = E_RunStatus.RunStatusError
            res.RunComment1 = "Ct is greater then 20"
            res.RunComment2 = "Ct больше 20"
        Else
            res.RunStatus = E_RunStatus.RunStatusOk
        End If


        ' The run-level additional results are fixed constants and do not depend on any sample or
        ' reagent data.
        res.AdditionalResults.AdditionalRes12 = 2.56
        res.AdditionalResults.AdditionalRes16 = 5.689
        res.AdditionalResults.Mixes.Mix1.AdditionalRes13 = 9.89
        res.AdditionalResults.Mixes.Mix1.AdditionalRes9 = 6.45
        res.AdditionalResults.Channels.Green.AdditionalRes10 = 89.6
        res.AdditionalResults.Channels.Green.AdditionalRes14 = 85.46
        res.AdditionalResults.Channels.Yellow.AdditionalRes10 = 59.6
        res.AdditionalResults.Channels.Yellow.AdditionalRes14 = 75.46
        res.AdditionalResults.Mixes.Mix1.Channels.Green.AdditionalRes11 = 5.869
        res.AdditionalResults.Mixes.Mix1.Channels.Green.AdditionalRes15 = 6.69
        res.AdditionalResults.Mixes.Mix1.Channels.Yellow.AdditionalRes11 = 9.78
        res.AdditionalResults.Mixes.Mix1.Channels.Yellow.AdditionalRes15 = 8.69

        Return res
    End Function

    ''' <summary>
    ''' Per-channel measurement: `Ct` drives all calculations here, and `FluorescenceValues` is not
    ''' read by `ExecuteCalculate`.
    ''' </summary>
    Public Class ChannelData
        Public Ct As Double
        Public FluorescenceValues As IEnumerable
    End Class
    Public Class PointData
        Public Yellow As New ChannelData
        Public Green As New ChannelData
    End Class
    Public Class MeasureData
        Public Mix1 As New PointData
    End Class
    ''' <summary>
    ''' Adds the patient attributes to the inherited Mix1 data; `Age` feeds both the string result
    ''' and the chart.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData
        ''' <summary>
        ''' Until it is set, this field holds the enum's zero value, `NotDetermined`, the enum's
        ''' only member.
        ''' </summary>
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As E_Sex
    End Class
    ''' <summary>
    ''' Each reagent slot is pre-created, so `Reagents.pko1.Mix1.Yellow.Ct` can be read without a
    ''' null check even if the caller filled nothing.
    ''' </summary>
    Public Class ReagentsData
        Public pko1 As New MeasureData
        Public pko2 As New MeasureData
        Public k1 As New MeasureData
        Public oko As New MeasureData
        Public b2 As New MeasureData
        Public k_minus As New MeasureData
        Public b3 As New MeasureData
        Public k2 As New MeasureData

        Public b1 As New MeasureData
        Public k3 As New MeasureData
    End Class

    Public Class OldCalibratorsData
        Public k1 As New MeasureData
        Public b2 As New MeasureData
        Public b3 As New MeasureData
        Public k2 As New MeasureData

        Public b1 As New MeasureData
        Public k3 As New MeasureData
    End Class

    Public Class RunResultsData
        ''' <summary>
        ''' Unlike the other fields, this array is not created here, so the caller must allocate and
        ''' fill it.
        ''' </summary>
        Public Samples() As SampleMeasureData
        Public Reagents As New ReagentsData
        Public OldCalibratorResults As New OldCalibratorsData 'For compatibility with 1.2
    End Class
#Region "Результаты расчета"
    Public Class SampleChannelForMixAdditionalResultData
        Public AdditionalRes7 As Double
        Public AdditionalRes3 As Double
    End Class
    Public Class SampleChannelsForMixAdditionalResultData
        Public Yellow As New SampleChannelForMixAdditionalResultData
        Public Green As New SampleChannelForMixAdditionalResultData
    End Class
    Public Class SampleMixAdditionalResultData
        Public AdditionalRes1 As Double
        Public AdditionalRes5 As Double
        Public Channels As New SampleChannelsForMixAdditionalResultData
    End Class
    Public Class SampleMixesAdditionalResultData
        Public Mix1 As New SampleMixAdditionalResultData
    End Class
    Public Class SampleChannelAdditionalResultData
        Public AdditionalRes6 As Double
        Public AdditionalRes2 As Double
    End Class
    Public Class SampleChannelsAdditionalResultData
        Public Yellow As New SampleChannelAdditionalResultData
        Public Green As New SampleChannelAdditionalResultData
    End Class
    Public Class SampleAdditionalResultData
        Public AdditionalRes8 As Double
        Public AdditionalRes4 As Double
        Public Mixes As New SampleMixesAdditionalResultData
        Public Channels As New SampleChannelsAdditionalResultData
    End Class

    ''' <summary>
    ''' The `New` initializers on these fields only create defaults; `ExecuteCalculate` replaces
    ''' `Res_str` and `Res_digit` with fresh objects for every sample.
    ''' </summary>
    Public Class EndResultData '(Установленный формат вывода результатов)
        Public Res_str As New StringTestResult
        Public Res_digit As New DigitalTestResult
        Public AdditionalResults As New SampleAdditionalResultData
    End Class

    ''' <summary>
    ''' Mirrors the slot names of `ReagentsData` one to one, each holding a full `EndResultData`.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public pko1 As New EndResultData
        Public pko2 As New EndResultData
        Public k1 As New EndResultData
        Public oko As New EndResultData
        Public b2 As New EndResultData
        Public k_minus As New EndResultData
        Public b3 As New EndResultData
        Public k2 As New EndResultData

        Public b1 As New EndResultData
        Public k3 As New EndResultData
    End Class

    Public Class ChannelForMixAdditionalResultData
        Public AdditionalRes15 As Double
        Public AdditionalRes11 As Double
    End Class
    Public Class ChannelsForMixAdditionalResultData
        Public Yellow As New ChannelForMixAdditionalResultData
        Public Green As New ChannelForMixAdditionalResultData
    End Class
    Public Class MixAdditionalResultData
        Public AdditionalRes13 As Double
        Public AdditionalRes9 As Double
        Public Channels As New ChannelsForMixAdditionalResultData
    End Class
    Public Class MixesAdditionalResultData
        Public Mix1 As New MixAdditionalResultData
    End Class
    Public Class ChannelAdditionalResultData
        Public AdditionalRes14 As Double
        Public AdditionalRes10 As Double
    End Class
    Public Class ChannelsAdditionalResultData
        Public Yellow As New ChannelAdditionalResultData
        Public Green As New ChannelAdditionalResultData
    End Class
    Public Class AdditionalResultData
        Public AdditionalRes16 As Double
        Public AdditionalRes12 As Double
        Public Mixes As New MixesAdditionalResultData
        Public Channels As New ChannelsAdditionalResultData
    End Class
    ''' <summary>
    ''' Has the same shape as `AdditionalResultData`; this is the type that
    ''' `EndResultsData.AdditionalResults` uses and that `ExecuteCalculate` fills.
    ''' </summary>
    Public Class RunAdditionalResultData
        Public AdditionalRes16 As Double
        Public AdditionalRes12 As Double
        Public Mixes As New MixesAdditionalResultData
        Public Channels As New ChannelsAdditionalResultData
    End Class

    Public Class EndResultsData
        Public Samples() As EndResultData
        Public Reagents As New ReagentsEndResultsData
        ''' <summary>
        ''' Starts at the enum's zero value, and `ExecuteCalculate` always overwrites it with Ok or
        ''' Error.
        ''' </summary>
        Public RunStatus As E_RunStatus = 0
        Public RunComment1 As String
        Public RunComment2 As String
        Public Graphs As New GraphsData
        Public AdditionalResults As New RunAdditionalResultData

    End Class
#End Region
#Region "Разное"

    Public Enum E_Biomaterials
        NotDetermined
    End Enum
    ''' <summary>
    ''' Groups the three series of one chart: scattered points, a line given by K and B, and a
    ''' polyline built from the samples.
    ''' </summary>
    Public Class Chart1Data
        Public Points1 As New GraphPoints
        Public Line1 As New GraphLine
        Public Polyline1 As New GraphPolyline
    End Class
    Public Class GraphsData
        Public Chart1 As New Chart1Data
    End Class

#End Region

End Class
