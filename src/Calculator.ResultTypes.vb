' Defines the containers a calculation run fills with results, plus the enums used to classify
' those results. A run result holds one entry per sample, the reagent results, a run status and
' two comments. Each sample entry holds twelve result fields, Res1 to Res12, and additional data
' laid out as four mixes with four colour channels each. The mix and channel holders expose their
' members both as named fields and through a name-keyed dictionary that references the same
' objects.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Imports CalculationLib
Imports CalculationLib.Biomaterial

Partial Public Class Calculator
    Implements ICalculator

    '#Region "Primary Calculation types"


    '#Region "Result data of Calculation Run types"

    Partial Public Class SampleChannelsForMixAdditionalResultData
        Public Orange As New SampleChannelForMixAdditionalResultData()
        Public Yellow As New SampleChannelForMixAdditionalResultData()
        Public Red As New SampleChannelForMixAdditionalResultData()
        Public Green As New SampleChannelForMixAdditionalResultData()

        ''' <summary>
        ''' Keyed by colour name. Each value is the same instance as the matching public field, so
        ''' changes made through either route are visible in both.
        ''' </summary>
        Private _channels As New Dictionary(Of String, SampleChannelForMixAdditionalResultData)

        ''' <summary>
        ''' Field initializers run before this body, so these entries reference the already-created
        ''' channel objects. Reassigning a field later leaves its entry pointing at the old object.
        ''' </summary>
        Public Sub New()
            _channels.Add("Orange", Orange)
            _channels.Add("Yellow", Yellow)
            _channels.Add("Red", Red)
            _channels.Add("Green", Green)
        End Sub

        ''' <summary>
        ''' Returns the live dictionary rather than a copy, so callers can add or remove entries.
        ''' </summary>
        Public ReadOnly Property All() As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property

    End Class

    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData()
    End Class


    Public Class SampleMixesAdditionalResultData
        Public Mix1 As New SampleMixAdditionalResultData()
        Public Mix2 As New SampleMixAdditionalResultData()
        Public Mix3 As New SampleMixAdditionalResultData()
        Public Mix4 As New SampleMixAdditionalResultData()

        Private _mixes As New Dictionary(Of String, SampleMixAdditionalResultData)

        ''' <summary>
        ''' Same pattern as the channel holder: the entries share their objects with Mix1 to Mix4,
        ''' and a second Add with an existing key would throw ArgumentException.
        ''' </summary>
        Public Sub New()
            _mixes.Add("Mix1", Mix1)
            _mixes.Add("Mix2", Mix2)
            _mixes.Add("Mix3", Mix3)
            _mixes.Add("Mix4", Mix4)
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Class SampleAdditionalResultData
        Public Mixes As New SampleMixesAdditionalResultData
    End Class

    Public Class EndResultData
        Public Res1 As New Calculator.Res1TestResult()
        Public Res2 As New Calculator.Res2TestResult()
        Public Res3 As New Calculator.Res3TestResult()
        Public Res4 As New Calculator.Res4TestResult()
        Public Res5 As New Calculator.Res5TestResult()
        Public Res6 As New Calculator.Res6TestResult()
        Public Res7 As New Calculator.Res7TestResult()
        Public Res8 As New Calculator.Res8TestResult()
        Public Res9 As New Calculator.Res9TestResult()
        Public Res10 As New Calculator.Res10TestResult()
        Public Res11 As New Calculator.Res11TestResult()
        Public Res12 As New Calculator.Res12TestResult()

        ''' <summary>
        ''' Per-sample mix and channel data, kept apart from the twelve test results.
        ''' </summary>
        Public AdditionalResults As New SampleAdditionalResultData
    End Class

    Public Class EndResultsData
        ''' <summary>
        ''' This array stays Nothing until a caller allocates it with one element per sample.
        ''' </summary>
        Public Samples() As EndResultData
        Public Reagents As New ReagentsEndResultsData
        ''' <summary>
        ''' Starts at the underlying value 0, whether or not E_RunStatus names a member with that
        ''' value.
        ''' </summary>
        Public RunStatus As E_RunStatus = CType(0, E_RunStatus)
        Public RunComment1 As String
        Public RunComment2 As String
    End Class


    '#End Region ' Result data of Calculation Run types


    '#Region "Enums"

    Private Enum CommonResultValues As Integer
        ''' <summary>
        ''' Values are explicit, so Positive is 1 here while it is 0 in the ResN enums below.
        ''' Converting between them by number shifts each value by one.
        ''' </summary>
        Undefined = 0
        Positive = 1
        Negative = 2
        Invalid = 3
        Controversial = 4
        Ok = 5
        Error_Failure = 6
        Contamination = 7
    End Enum

    ''' <summary>
    ''' Bit flags: NotDetermined=1, High=2, Mid=4 and Low=8 are single bits, and the rest are unions
    ''' of them. For example, Determined is 14 = 2+4+8, BelowMax is 12 = Mid+Low, AboveMin is 7 =
    ''' NotDetermined+High+Mid, and Any is 15. A state s matches a mask m when (s And m) &lt;&gt; 0.
    ''' </summary>
    Private Enum CtState As Integer
        Undefined = 0
        NotDetermined = 1
        High = 2
        Mid = 4
        Low = 8
        Determined = 14
        BelowMax = 12
        HighOrMid = 6
        AboveMin = 7
        AboveMax = 3
        Any = 15
    End Enum

    ''' <summary>
    ''' Implicit numbering gives NotDetermined=0, Swab=1 and Smear=2, so a default value reads as
    ''' NotDetermined.
    ''' </summary>
    Public Enum E_Biomaterials As Integer
        NotDetermined
        Swab
        Smear
    End Enum


    '#End Region ' Enums


    '#Region "Structures"

    Private Structure ChannelCheckParam

        ''' <summary>
        ''' The parameters share their names with the fields, so Me is required here. Without it,
        ''' each assignment would only write the parameter back to itself.
        ''' </summary>
        Public Sub New(ByVal ctMin As Double, ByVal ctMax As Double, ByVal validCt As CtState)
            Me.ctMin = ctMin
            Me.ctMax = ctMax
            Me.validCt = validCt
        End Sub

        ''' <summary>
        ''' Lower Ct bound, stored together with an upper bound and a CtState mask of accepted
        ''' states.
        ''' </summary>
        Public ctMin As Double
        Public ctMax As Double
        Public validCt As CtState
    End Structure

    ''' <summary>
    ''' Members are implicitly numbered from 0 in this order, with no Undefined member. All twelve
    ''' ResN enums use this same layout.
    ''' </summary>
    Public Enum Res1AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum
    Public Enum Res2AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum
    Public Enum Res3AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum
    Public Enum Res4AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res5AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res6AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res7AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res8AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res9AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res10AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res11AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    Public Enum Res12AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Contamination
    End Enum

    End Class
