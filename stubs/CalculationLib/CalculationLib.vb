' Stand-in for CalculationLib, the host program's library, which no registry serves. It holds only
' the members that Calculator uses: the plug-in interface, the result types and the graph types.

''' <summary>
''' The plug-in interface. The host calls ExecuteCalculate by name, so it declares no members.
''' </summary>
Public Interface ICalculator
End Interface

Public Enum E_RunStatus
    RunStatusOk
    RunStatusError
End Enum

Public Enum E_Sex
    NotDetermined
End Enum

Public Class StringTestResult
    Public Result1 As String
    Public Result2 As String
    Public IsError As Boolean
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
End Class

Public Class DigitalTestResult
    Public Result As Double
    Public IsError As Boolean
End Class

Namespace GraphComponents
    Public Class GraphPoint
        Public X As Double
        Public Y As Double
    End Class

    ''' <summary>
    ''' A straight line y = K * x + B.
    ''' </summary>
    Public Class GraphLine
        Public K As Double
        Public B As Double
    End Class

    Public Class GraphPoints
        Public Points As New List(Of GraphPoint)
    End Class

    Public Class GraphPolyline
        Public Points As New List(Of GraphPoint)
    End Class
End Namespace
