' Computes end results for one run from per-channel Ct values. ExecuteCalculateInit must run
' first: it parses the serie's ResultMap and TestGroups strings into resultMap and testGroups,
' which every later step reads. FilterCt then overwrites low Ct values in the input with
' +Infinity, and CheckCt returns NoData when no determined Ct remains anywhere. Otherwise stateMap
' is refilled for each stage (Kminus and Bminus, then Kplus, then samples), and
' ProcessControlResult and ProcessSample judge each mix group. They write outcomes into
' EndResultData fields that are located by reflection through resultMap.
Option Strict On

Imports CalculationLib

Partial Public Class Calculator
    Implements ICalculator

    ''' <summary>
    ''' Works on FilteredRunResults only, and modifies its ChannelData Ct values in place during
    ''' filtering.
    ''' </summary>
    Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, _
                              ByVal FilteredRunResults As RunResultsData) As EndResultsData Implements ICalculator.ExecuteCalculate

        ' Runs first because the stateMap loops below, ProcessSample, ProcessControlResult and
        ' GetTestResult all read the resultMap and testGroups it rebuilds.
        ExecuteCalculateInit(SerieValues)

        Dim endRes As New EndResultsData()
        endRes.RunStatus = E_RunStatus.OK

        ' After this call, any Ct at or below its channel minimum reads as +Infinity, so CheckCt
        ' and every later state check treat it as having no Ct.
        FilterCt(FilteredRunResults, SerieValues)

        ' The early return leaves Samples and Reagents of endRes as the constructor made them;
        ' only the status and the two messages are set.
        If Not CheckCt(FilteredRunResults) Then
            endRes.RunStatus = E_RunStatus.NoData
            endRes.RunComment1 = SerieValues.NoDataErrorMessageEng
            endRes.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return endRes
        End If

        ' Holds one ChannelCheckParam per resultMap label and is overwritten before each stage, so
        ' the order Kminus/Bminus, Kplus, samples matters. A channel whose label is not a
        ' resultMap key throws KeyNotFoundException in the lookups.
        Dim stateMap As New Dictionary(Of String, ChannelCheckParam)
        For Each item As String In resultMap.Keys
            ' With validCt NotDetermined, a Kminus or Bminus channel passes only when it has no
            ' Ct; any Ct yields Contamination, listed with the FailurePos sign.
            stateMap.Add(item, New ChannelCheckParam(0, 0, CtState.NotDetermined))
        Next

        ' The result array is passed ByRef so the array ProcessControlResult allocates is stored
        ' in endRes; Nothing for the VKO comments makes VKO failures report the channel list.
        ProcessControlResult(FilteredRunResults.Reagents.Kminus, endRes.Reagents.Kminus, stateMap, _
                             CommonResultValues.Contamination, CommonResultValues.Contamination, _
                             SerieValues.FailurePos, SerieValues.FailurePos, Nothing, Nothing)
        ProcessControlResult(FilteredRunResults.Reagents.Bminus, endRes.Reagents.Bminus, stateMap, _
                             CommonResultValues.Contamination, CommonResultValues.Contamination, _
                             SerieValues.FailurePos, SerieValues.FailurePos, Nothing, Nothing)

        For Each item As String In resultMap.Keys
            ' For Kplus every channel, VKO included, must be Low, meaning Ct <= CtKplus; with
            ' ctMin = ctMax the state Mid cannot occur. Example with CtKplus 33: Ct 31 passes,
            ' while Ct 34 (High) or no Ct gives Error_Failure.
            stateMap(item) = New ChannelCheckParam(SerieValues.CtKplus, SerieValues.CtKplus, CtState.Low)
        Next

        ProcessControlResult(FilteredRunResults.Reagents.Kplus, endRes.Reagents.Kplus, stateMap, _
                             CommonResultValues.Error_Failure, CommonResultValues.Error_Failure, _
                             SerieValues.FailureNeg, SerieValues.FailureNeg, Nothing, Nothing)


        For Each item As String In resultMap.Keys
            ' Labels mapped to a field starting with "Res" get the CtHPVMin..CtHPVMax band; all
            ' others get CtVKO as both bounds, so they can only be Low, High or NotDetermined.
            If resultMap(item).StartsWith("Res") Then
                stateMap(item) = New ChannelCheckParam(SerieValues.CtHPVMin, SerieValues.CtHPVMax, CtState.Any)
            Else
                stateMap(item) = New ChannelCheckParam(SerieValues.CtVKO, SerieValues.CtVKO, CtState.Any)
            End If
        Next

        If FilteredRunResults.Samples IsNot Nothing AndAlso FilteredRunResults.Samples.Length > 0 Then
            ' endRes.Samples matches the input one to one; with no samples the field keeps its
            ' default.
            ReDim endRes.Samples(FilteredRunResults.Samples.Length - 1)
            For idx As Integer = 0 To FilteredRunResults.Samples.Length - 1
                endRes.Samples(idx) = ProcessSample(FilteredRunResults.Samples(idx), stateMap, SerieValues)
            Next
        End If

        Return endRes
    End Function

    ''' <summary>
    ''' ResultMap has the form "label=FieldName;…", e.g. "Mix1_Green=Res1" maps label Mix1_Green to
    ''' the EndResultData field Res1.
    ''' </summary>
    Private Sub ExecuteCalculateInit(ByVal SerieValues As SerieData)
        resultMap = New Dictionary(Of String, String)

        Dim parts() As String
        ' Each entry needs an "=": an entry without one, including the empty entry after a
        ' trailing ";", throws IndexOutOfRangeException. A repeated label throws
        ' ArgumentException.
        For Each entry As String In SerieValues.ResultMap.Split(CChar(";"))
            parts = entry.Split(CChar("="))
            resultMap.Add(parts(0).Trim, parts(1).Trim)
        Next

        Dim mixNames() As String
        ' TestGroups lists groups separated by ";" and mixes separated by ",", e.g. "Mix1,
        ' Mix2;Mix3" becomes {"Mix1","Mix2"} and {"Mix3"}.
        parts = SerieValues.TestGroups.Split(CChar(";"))
        testGroups = New List(Of String())(parts.Length)

        For Each group As String In parts
            mixNames = group.Split(CChar(","))
            For Index As Integer = 0 To mixNames.Length - 1
                mixNames(Index) = mixNames(Index).Trim
            Next
            testGroups.Add(mixNames)
        Next

    End Sub

    ''' <summary>
    ''' NaN or either infinity means no Ct; FilterCt marks removed values with +Infinity so they
    ''' fail this test.
    ''' </summary>
    Private Shared Function IsCtDetermined(ByVal ct As Double) As Boolean
        Return Not (Double.IsInfinity(ct) OrElse Double.IsNaN(ct))
    End Function

    ''' <summary>
    ''' A Nothing array counts as having no Ct; otherwise this returns True at the first replicate
    ''' holding any determined Ct.
    ''' </summary>
    Private Shared Function HasCt(ByVal repeatsMeasureData As MeasureData()) As Boolean
        If repeatsMeasureData Is Nothing Then
            Return False
        End If

        For Each measure As MeasureData In repeatsMeasureData
            If HasCt(measure) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Skips Nothing mixes and channels and stops at the first determined Ct.
    ''' </summary>
    Private Shared Function HasCt(ByVal measure As MeasureData) As Boolean
        For Each point As PointData In measure.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing Then
                        If IsCtDetermined(channel.Ct) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as any sample or any Bminus, Kminus or Kplus replicate has a determined
    ''' Ct.
    ''' </summary>
    Private Shared Function CheckCt(ByVal FilteredRunResults As RunResultsData) As Boolean
        If FilteredRunResults.Samples IsNot Nothing Then
            For Each measure As MeasureData In FilteredRunResults.Samples
                If HasCt(measure) Then
                    Return True
                End If
            Next
        End If

        If HasCt(FilteredRunResults.Reagents.Bminus) OrElse HasCt(FilteredRunResults.Reagents.Kminus) OrElse HasCt(FilteredRunResults.Reagents.Kplus) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses Or rather than OrElse so every replicate is filtered even after one has already
    ''' returned True.
    ''' </summary>
    Private Shared Function FilterCt(ByVal repeatsMeasureData As MeasureData(), ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim res As Boolean = False
        If Not repeatsMeasureData Is Nothing Then
            For Each measure As MeasureData In repeatsMeasureData
                res = res Or FilterCt(measure, minCt)
            Next
        End If
        Return res
    End Function
    ''' <summary>
    ''' Thresholds are keyed by channel Info.Name, not by label. Example with Green=10: Ct 9.5 and
    ''' 10 become +Infinity, 10.1 stays, and channels with no threshold are untouched.
    ''' </summary>
    Private Shared Function FilterCt(ByVal measure As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim Res As Boolean = False
        For Each point As PointData In measure.All.Values
            If point IsNot Nothing Then
                For Each channel As ChannelData In point.All.Values
                    If channel IsNot Nothing AndAlso _
                       (IsCtDetermined(channel.Ct) AndAlso minCt.ContainsKey(channel.Info.Name) AndAlso _
                        channel.Ct <= minCt(channel.Info.Name)) Then
                        channel.Ct = Double.PositiveInfinity
                        Res = True
                    End If
                Next
            End If
        Next
        Return Res
    End Function
    ''' <summary>
    ''' MinCtParam has the form "name=value;…". Entries without exactly one "=" or with an empty
    ''' side are skipped, Double.Parse uses the current culture, and a repeated name throws on Add.
    ''' </summary>
    Private Shared Function FilterCt(ByVal FilteredRunResults As RunResultsData, ByVal SerieValues As SerieData) As Boolean
        If SerieValues.MinCtParam Is Nothing OrElse 0 = SerieValues.MinCtParam.Length Then
            Return False
        End If

        Dim minCt As New Dictionary(Of String, Double)
        Dim minCtParams As String() = SerieValues.MinCtParam.Split(CChar(";"))
        Dim parts As String()
        For Each entry As String In minCtParams
            parts = entry.Split(CChar("="))
            If 2 = parts.Length Then
                Dim name As String = parts(0).Trim()
                Dim val As String = parts(1).Trim()
                If 0 < name.Length AndAlso 0 < val.Length Then
                    minCt.Add(name, Double.Parse(val))
                End If
            End If
        Next

        ' When no entry parsed, nothing is modified.
        If 0 = minCt.Count Then
            Return False
        End If

        Dim res As Boolean = False

        ' Every public field of Reagents holding a MeasureData array is filtered, which covers
        ' Kminus, Bminus and Kplus without naming them; other fields cast to Nothing and are
        ' skipped.
        Dim reagentsType As Type = FilteredRunResults.Reagents.GetType()
        For Each controlField As Reflection.FieldInfo In reagentsType.GetFields()
            Dim controlMd As MeasureData() = TryCast(controlField.GetValue(FilteredRunResults.Reagents), MeasureData())
            If Not controlMd Is Nothing Then
                res = res Or FilterCt(controlMd, minCt)
            End If
        Next

        If Not FilteredRunResults.Samples Is Nothing Then
            For Each measure As MeasureData In FilteredRunResults.Samples
                res = res Or FilterCt(measure, minCt)
            Next
        End If

        Return res
    End Function

#Region "Sample and control processing"
    ''' <summary>
    ''' For each mix group, classifies every channel against stateMap bounds, sets each non-VKO test
    ''' result and then applies the VKO rule to the whole group.
    ''' </summary>
    Private Shared Function ProcessSample(ByVal smpl As SampleMeasureData, ByVal stateMap As Dictionary(Of String, ChannelCheckParam), _
    ByVal SerieValues As SerieData) As EndResultData
        Dim resultData As New EndResultData()

        Dim grIdx As Integer = 0
        While grIdx < testGroups.Count
            Dim group As String() = testGroups(grIdx)
            grIdx += 1
            Dim stateMapLocal As New Dictionary(Of String, CtState)
            Dim pList As New LinkedList(Of String)
            Dim pVkoList As New LinkedList(Of String)
            For Each mixName As String In group
                ' A mix key missing from smpl.All throws KeyNotFoundException. A Nothing point
                ' skips the rest of the group through Continue While, so no test results are set
                ' for it, though Cts already copied stay.
                Dim point As PointData = smpl.All(mixName)
                If point Is Nothing Then
                    Continue While
                End If

                For Each channel As ChannelData In point.All.Values
                    Dim label As String = GetLabel(point, channel)
                    ' stateMapLocal.Add throws if the same label occurs twice in one group, for
                    ' example when a mix is listed twice.
                    Dim channelCheck As ChannelCheckParam = stateMap(label)
                    Dim ctType As CtState = GetCtState(channel.Ct, channelCheck.ctMin, channelCheck.ctMax)
                    stateMapLocal.Add(label, ctType)
                    If channel.Info.IsVko Then
                        pVkoList.AddLast(label)
                    Else
                        pList.AddLast(label)
                    End If

                    ' The Ct is recorded whatever the outcome; a filtered value appears as
                    ' +Infinity.
                    resultData.AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct = channel.Ct
                Next
            Next

            Dim isVkoFailed As Boolean = False

            For Each code As String In pVkoList
                ' True when an internal control failed: it has no Ct, or a Ct above CtVKO.
                If ((CtState.High Or CtState.NotDetermined) And stateMapLocal(code)) <> 0 Then
                    isVkoFailed = True
                    Exit For
                End If
            Next

            ' Or is used instead of OrElse so ProcessSampleChannel runs and sets a result for
            ' every channel, not just up to the first Positive.
            Dim isPDeterm As Boolean = False
            For Each code As String In pList
                isPDeterm = isPDeterm Or (CommonResultValues.Positive = ProcessSampleChannel(GetTestResult(resultData, code), stateMapLocal(code), SerieValues))
            Next

            ' A failed VKO overrides only when nothing is Positive. A Positive result stands,
            ' while Controversial and Negative results in the group all become Invalid with the
            ' VKO comments.
            If isVkoFailed AndAlso (Not isPDeterm) Then
                For Each code As String In pList
                    SetTestResult(GetTestResult(resultData, code), CommonResultValues.Invalid, True, SerieValues.SampleVKOCommentEng, SerieValues.SampleVKOCommentRus)
                Next
            End If

        End While

        Return resultData
    End Function

    ''' <summary>
    ''' Low gives Positive, Mid gives Controversial flagged as an error with the reorder comments,
    ''' and High or NotDetermined gives Negative.
    ''' </summary>
    Private Shared Function ProcessSampleChannel(ByVal resultData As TestResult, ByVal cs As CtState, ByVal SerieValues As SerieData) As CommonResultValues
        Dim resultEnum As CommonResultValues = CommonResultValues.Undefined

        Dim comment1 As String = ""
        Dim comment2 As String = ""
        Dim isError As Boolean = False

        If CtState.Low = cs Then
            resultEnum = CommonResultValues.Positive
        ElseIf CtState.Mid = cs Then
            resultEnum = CommonResultValues.Controversial
            isError = True
            comment1 = SerieValues.SampleReorderCommentEng
            comment2 = SerieValues.SampleReorderCommentRus
        Else
            resultEnum = CommonResultValues.Negative
        End If

        SetTestResult(resultData, resultEnum, isError, comment1, comment2)

        Return resultEnum
    End Function

    ''' <summary>
    ''' Example with ctmin 30 and ctmax 35: Ct 28 is Low, 33 is Mid, 36 is High and +Infinity is
    ''' NotDetermined; both bounds are inclusive.
    ''' </summary>
    Private Shared Function GetCtState(ByVal ct As Double, ByVal ctmin As Double, ByVal ctmax As Double) As CtState
        Dim res As CtState = CtState.Undefined

        If Not IsCtDetermined(ct) Then
            res = CtState.NotDetermined
        ElseIf ct <= ctmin Then
            res = CtState.Low
        ElseIf ct <= ctmax Then
            res = CtState.Mid
        Else
            res = CtState.High
        End If

        Return res
    End Function

    ''' <summary>
    ''' Builds a comma-separated list: bindings "A" then "B" with sign "s" give "As, Bs", which
    ''' ProcessControlResult wraps as "(As, Bs)".
    ''' </summary>
    Private Shared Sub AppendChannel(ByRef errComment As Text.StringBuilder, ByVal channelBinding As String, ByVal sign As String)
        If errComment.Length > 0 Then
            errComment.Append(", ")
        End If

        errComment.Append(channelBinding)
        errComment.Append(sign)
    End Sub

    ''' <summary>
    ''' Converts by member name, so CommonResultValues.Positive becomes the target enum's Positive
    ''' value; a target lacking that name makes Enum.Parse throw ArgumentException.
    ''' </summary>
    Private Shared Function ConvertResult(ByVal src As [Enum], ByVal targEnumType As Type) As Int32
        Return Convert.ToInt32([Enum].Parse(targEnumType, src.ToString()))
    End Function

    ''' <summary>
    ''' Looks up "Result" on the runtime subclass, so one CommonResultValues sets whichever enum
    ''' that ResNTestResult declares.
    ''' </summary>
    Private Shared Sub SetResultValue(ByVal resultData As TestResult, ByVal val As CommonResultValues)
        Dim resField As Reflection.FieldInfo = resultData.GetType().GetField("Result")
        resField.SetValue(resultData, ConvertResult(val, resField.FieldType))
    End Sub

    Private Shared Sub SetTestResult(ByVal resultData As TestResult, ByVal resVal As CommonResultValues, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String)
        resultData.IsError = isError
        SetResultValue(resultData, resVal)
        resultData.ErrorMessage1 = message1
        resultData.ErrorMessage2 = message2
    End Sub

    ''' <summary>
    ''' The field name comes from resultMap(label); the TestResult object held in that field is
    ''' returned and then changed in place by SetTestResult.
    ''' </summary>
    Private Shared Function GetTestResult(ByVal resultData As EndResultData, ByVal label As String) As CalculationLib.TestResult
        Dim res As Reflection.FieldInfo = resultData.GetType().GetField(resultMap(label))
        Return DirectCast(res.GetValue(resultData), CalculationLib.TestResult)
    End Function

    ''' <summary>
    ''' For each control replicate and mix group, a channel fails when its CtState is outside
    ''' validCt. Every non-VKO label in the group then gets Ok, failRes or failResVko, with a
    ''' comment listing the failed channels.
    ''' </summary>
    Private Shared Sub ProcessControlResult(ByVal data() As MeasureData, ByRef result() As EndResultData, _
                                             ByVal stateMap As Dictionary(Of String, ChannelCheckParam), _
                                             ByVal failRes As CommonResultValues, ByVal failResVko As CommonResultValues, _
                                             ByVal specSign As String, ByVal vkoSign As String, _
                                             ByVal vkoCommEng As String, ByVal vkoCommRus As String)
        If data Is Nothing OrElse data.Length <= 0 Then
            Return
        End If

        ' ReDim creates a new array, which reaches the caller only because result is ByRef.
        ReDim result(data.Length - 1)
        For idx As Integer = 0 To data.Length - 1
            Dim resdata As New EndResultData()
            Dim grIdx As Integer = 0
            While grIdx < testGroups.Count
                Dim Group As String() = testGroups(grIdx)
                grIdx += 1
                Dim errComment2 As New Text.StringBuilder()
                Dim errComment1 As New Text.StringBuilder()
                Dim failedVko As Boolean = False
                Dim failed As Boolean = False
                Dim resval As CommonResultValues = CommonResultValues.Ok
                Dim pList As New LinkedList(Of String)
                For Each mixName As String In Group

                    ' As in ProcessSample, a Nothing mix abandons the whole group with no results
                    ' set, and a missing key throws.
                    Dim point As PointData = data(idx).All(mixName)
                    If point Is Nothing Then
                        Continue While
                    End If

                    For Each channel As ChannelData In point.All.Values
                        resdata.AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct = channel.Ct

                        Dim label As String = GetLabel(point, channel)
                        If Not channel.Info.IsVko Then
                            pList.AddLast(label)
                        End If

                        Dim state As ChannelCheckParam = stateMap(label)
                        ' CtState is used as bit flags here: the And is zero when the measured
                        ' state is not among the allowed ones. With validCt NotDetermined, Ct 25
                        ' gives Low and counts as a failure.
                        If 0 = (state.validCt And GetCtState(channel.Ct, state.ctMin, state.ctMax)) Then
                            If (channel.Info.IsVko) Then
                                failedVko = True
                                AppendChannel(errComment1, channel.Info.ChannelBinding1, vkoSign)
                                AppendChannel(errComment2, channel.Info.ChannelBinding2, vkoSign)
                            Else
                                failed = True

                                AppendChannel(errComment1, channel.Info.ChannelBinding1, specSign)
                                AppendChannel(errComment2, channel.Info.ChannelBinding2, specSign)
                            End If
                        End If
                    Next
                Next

                Dim comm1 As String = ""
                Dim comm2 As String = ""
                ' A specific-channel failure always reports the parenthesized list, which also
                ' names any failed VKO channels. A VKO-only failure uses vkoCommEng/vkoCommRus
                ' only when given, and all three calls here pass Nothing.
                If failed OrElse (failedVko AndAlso vkoCommEng Is Nothing) Then
                    errComment1.Insert(0, "(")
                    errComment1.Append(")")
                    comm1 = errComment1.ToString()

                    errComment2.Insert(0, "(")
                    errComment2.Append(")")
                    comm2 = errComment2.ToString()
                Else
                    If failedVko Then
                        comm1 = vkoCommEng
                        comm2 = vkoCommRus
                    End If
                End If

                ' A specific failure takes precedence over a VKO failure; with neither, resval
                ' stays Ok.
                If failed Then
                    resval = failRes
                ElseIf failedVko Then
                    resval = failResVko
                End If

                ' Only non-VKO labels receive a TestResult, and IsError is True for any value
                ' other than Ok.
                For Each label As String In pList
                    SetTestResult(GetTestResult(resdata, label), resval, resval <> CommonResultValues.Ok, comm1, comm2)
                Next
            End While

            result(idx) = resdata
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Example: mix "Mix1" with channel named "Green" gives "Mix1_Green", the key form resultMap
    ''' and stateMap must use.
    ''' </summary>
    Private Shared Function GetLabel(ByVal mix As PointData, ByVal channel As ChannelData) As String
        Return mix.MixName & "_" & channel.Info.Name
    End Function


#Region "User Types"
    ''' <summary>
    ''' Serie settings: CtHPVMin, CtHPVMax, CtVKO and CtKplus are the Ct bounds, while MinCtParam,
    ''' ResultMap and TestGroups are strings parsed in this file.
    ''' </summary>
    Public Class SerieData

        Public CtVKO As Double
        Public NoDataErrorMessageEng As String

        Public FailureNeg As String
        Public SampleVKOCommentEng As String
        Public NoDataErrorMessageRus As String
        Public SampleReorderCommentEng As String
        Public FailurePos As String
        Public CtHPVMax As Double
        Public SampleVKOCommentRus As String
        Public CtHPVMin As Double
        Public CtKplus As Double
        Public SampleReorderCommentRus As String
        Public AbsentChannelDataMessageEng As String
        Public AbsentChannelDataMessageRus As String
        Public MinCtParam As String
        Public ResultMap As String
        Public TestGroups As String
    End Class

    Public Class ChannelData
        Public Info As ChannelInfo
        Public Ct As Double
        Public FluorescenceValues() As Double
    End Class

    ''' <summary>
    ''' The constructor fills the four named fields from matching keys; All returns the stored
    ''' dictionary itself, so later additions to it do not update those fields.
    ''' </summary>
    Public Class PointData
        Public MixName As String

        Public Yellow As ChannelData
        Public Orange As ChannelData
        Public Red As ChannelData
        Public Green As ChannelData

        ''' <summary>
        ''' Keys absent from channels leave the matching field Nothing; the named fields and All
        ''' hold the same ChannelData objects, so FilterCt's Ct changes appear through both.
        ''' </summary>
        Sub New(ByVal channels As Dictionary(Of String, ChannelData))
            _channels = channels
            If _channels.ContainsKey("Yellow") Then
                Yellow = _channels("Yellow")
            End If
            If _channels.ContainsKey("Orange") Then
                Orange = _channels("Orange")
            End If
            If _channels.ContainsKey("Red") Then
                Red = _channels("Red")
            End If
            If _channels.ContainsKey("Green") Then
                Green = _channels("Green")
            End If
        End Sub

        Private _channels As Dictionary(Of String, ChannelData)

        Public ReadOnly Property All() As Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Works like PointData one level up: Mix1..Mix4 are copied once at construction, and All is
    ''' the dictionary indexed by mix name during processing.
    ''' </summary>
    Public Class MeasureData
        Public Mix1 As PointData
        Public Mix2 As PointData
        Public Mix3 As PointData
        Public Mix4 As PointData

        Private _mixes As Dictionary(Of String, PointData)

        Sub New(ByVal mixes As Dictionary(Of String, PointData))
            _mixes = mixes
            If _mixes.ContainsKey("Mix1") Then
                Mix1 = _mixes("Mix1")
            End If
            If _mixes.ContainsKey("Mix2") Then
                Mix2 = _mixes("Mix2")
            End If
            If _mixes.ContainsKey("Mix3") Then
                Mix3 = _mixes("Mix3")
            End If
            If _mixes.ContainsKey("Mix4") Then
                Mix4 = _mixes("Mix4")
            End If
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, PointData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Class SampleMeasureData
        Inherits MeasureData
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As E_Sex

        Sub New(ByVal mixesDict As Dictionary(Of String, PointData))
            MyBase.New(mixesDict)
        End Sub
    End Class

    ''' <summary>
    ''' FilterCt finds these arrays by reflection, so any further MeasureData-array field added here
    ''' would be filtered as well.
    ''' </summary>
    Public Class ReagentsData
        Public Kminus() As MeasureData
        Public Bminus() As MeasureData
        Public Kplus() As MeasureData
    End Class

    Public Class RunDataForChannel
        Public Threashold As Double
    End Class

    Public Class RunData
        Public Orange As New RunDataForChannel
        Public Yellow As New RunDataForChannel
        Public Red As New RunDataForChannel
        Public Green As New RunDataForChannel
    End Class

    ''' <summary>
    ''' Reagents and RunValues exist from construction, but Samples starts as Nothing, which every
    ''' reader here checks.
    ''' </summary>
    Public Class RunResultsData
        Public Samples() As SampleMeasureData
        Public Reagents As New ReagentsData()
        Public RunValues As New RunData()
    End Class

    ''' <summary>
    ''' ProcessControlResult fills each array with one EndResultData per replicate; an array stays
    ''' unset when its input is Nothing or empty.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public Kminus() As EndResultData
        Public Bminus() As EndResultData
        Public Kplus() As EndResultData
    End Class

    ''' <summary>
    ''' Each ResNTestResult declares its own Result enum; SetResultValue finds the field by the name
    ''' "Result" and ConvertResult maps values by member name.
    ''' </summary>
    Public Class Res1TestResult
        Inherits CalculationLib.TestResult
        Public Result As Res1AvailableValues
    End Class

    Public Class Res2TestResult
        Inherits CalculationLib.TestResult
        Public Result As Res2AvailableValues
    End Class

    Public Class Res3TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res3AvailableValues
    End Class

    Public Class Res4TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res4AvailableValues
    End Class

    Public Class Res5TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res5AvailableValues
    End Class

    Public Class Res6TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res6AvailableValues
    End Class

    Public Class Res7TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res7AvailableValues
    End Class
    Public Class Res8TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res8AvailableValues
    End Class

    Public Class Res9TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res9AvailableValues
    End Class

    Public Class Res10TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res10AvailableValues
    End Class

    Public Class Res11TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res11AvailableValues
    End Class

    Public Class Res12TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res12AvailableValues
    End Class

    Public Class SampleChannelForMixAdditionalResultData
        Public Ct As Double
    End Class

    Partial Public Class SampleChannelsForMixAdditionalResultData

    End Class

#End Region

End Class
