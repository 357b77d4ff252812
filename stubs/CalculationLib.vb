' Stand-in for CalculationLib, the library of the host program that loads this calculator and
' can't be had here. It holds only the members the calculator's files use, and is compiled into
' the Calculator project because ICalculator takes Calculator's own nested types.
Namespace Global.CalculationLib

    Public Interface ICalculator
        Function ExecuteCalculate(ByVal SerieValues As Calculator.Calculator.SerieData, ByVal SrcRunResults As Calculator.Calculator.RunResultsData, _
                                  ByVal ProcessedRunResults As Calculator.Calculator.RunResultsData, _
                                  ByVal FilteredRunResults As Calculator.Calculator.RunResultsData) As Calculator.Calculator.EndResultsData
    End Interface

    Public Class TestResult
        Public IsError As Boolean
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
    End Class

    Public Class ChannelInfo
        Public Name As String
        Public IsVko As Boolean
        Public ChannelBinding1 As String
        Public ChannelBinding2 As String
    End Class

    Public Enum E_RunStatus
        OK
        NoData
    End Enum

    Public Enum E_Sex
        NotDetermined
    End Enum

End Namespace
