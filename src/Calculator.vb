' Holds class-wide state for one part of a Calculator implementing ICalculator.
Imports CalculationLib.Entity
Imports CalculationLib

Partial Public Class Calculator
    Implements CalculationLib.ICalculator

    Private Shared resultMap As Dictionary(Of String, String)
    Private Shared testGroups As List(Of String())

End Class
