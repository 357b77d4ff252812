' Does the host's part: reads the run file named as the one argument, calls the calculator through
' ICalculator and prints the results. README.md gives the run file's format.
Module Program
    Sub Main(args As String())
        Dim serie As New Calculator.SerieData()
        Dim infos As New Dictionary(Of String, ChannelInfo)
        Dim measures As New Dictionary(Of String, List(Of Calculator.MeasureData))
        ' Every kind gets an empty list up front, so a kind missing from the file still yields an
        ' empty array below, and the output loop can index measures by kind.
        For Each kind In {"Kminus", "Bminus", "Kplus", "Sample"}
            measures.Add(kind, New List(Of Calculator.MeasureData))
        Next

        For Each line In File.ReadAllLines(args(0))
            Dim words = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words(0).StartsWith("#") Then Continue For
            If words(0) = "Channel" Then
                ' The key is "mix_name", the same form as the calculator's labels. A measure line
                ' must come after the Channel lines it uses, or infos(labelCt(0)) throws
                ' KeyNotFoundException.
                infos.Add(words(1) & "_" & words(2), New ChannelInfo With {
                    .Name = words(2), .IsVko = words(3) = "ic", .ChannelBinding1 = words(4), .ChannelBinding2 = words(5)})
            ElseIf measures.ContainsKey(words(0)) Then
                Dim points As New Dictionary(Of String, Dictionary(Of String, Calculator.ChannelData))
                For Each word In words.Skip(1)
                    Dim labelCt = word.Split("="c)
                    Dim mixChannel = labelCt(0).Split("_"c)
                    If Not points.ContainsKey(mixChannel(0)) Then points.Add(mixChannel(0), New Dictionary(Of String, Calculator.ChannelData))
                    ' A "-" Ct becomes NaN, which the calculator counts as no Ct.
                    points(mixChannel(0)).Add(mixChannel(1), New Calculator.ChannelData With {.Info = infos(labelCt(0)),
                        .Ct = If(labelCt(1) = "-", Double.NaN, Double.Parse(labelCt(1), CultureInfo.InvariantCulture))})
                Next
                Dim mixes = points.ToDictionary(Function(p) p.Key, Function(p) New Calculator.PointData(p.Value) With {.MixName = p.Key})
                ' Sample lines are built as SampleMeasureData so that the Cast for run.Samples
                ' succeeds.
                measures(words(0)).Add(If(words(0) = "Sample", New Calculator.SampleMeasureData(mixes), New Calculator.MeasureData(mixes)))
            Else
                ' Any other line is "Field = value" for a public SerieData field. An unknown field
                ' name gives Nothing from GetField and fails on SetValue.
                Dim eq = line.IndexOf("="c)
                Dim field = GetType(Calculator.SerieData).GetField(line.Substring(0, eq).Trim())
                Dim value = line.Substring(eq + 1).Trim()
                ' Double fields are parsed with the invariant culture. Every other field gets the
                ' trimmed text.
                field.SetValue(serie, If(field.FieldType Is GetType(Double), Double.Parse(value, CultureInfo.InvariantCulture), value))
            End If
        Next

        Dim run As New Calculator.RunResultsData()
        run.Reagents.Kminus = measures("Kminus").ToArray()
        run.Reagents.Bminus = measures("Bminus").ToArray()
        run.Reagents.Kplus = measures("Kplus").ToArray()
        run.Samples = measures("Sample").Cast(Of Calculator.SampleMeasureData)().ToArray()
        Dim calc As ICalculator = New Calculator()
        ' The same run object is passed in all three roles. The Ct filtering therefore changes the
        ' ChannelData objects held in measures too.
        Dim res = calc.ExecuteCalculate(serie, run, run, run)

        Console.WriteLine("RunStatus: " & res.RunStatus.ToString())
        If res.RunComment1 IsNot Nothing Then Console.WriteLine("RunComment1: " & res.RunComment1)
        If res.RunComment2 IsNot Nothing Then Console.WriteLine("RunComment2: " & res.RunComment2)

        ' ResultMap is parsed again here to map each "mix_channel" label to its EndResultData
        ' field name.
        Dim resultFields = serie.ResultMap.Split(";"c).Select(Function(s) s.Split("="c)).ToDictionary(Function(p) p(0).Trim(), Function(p) p(1).Trim())
        For Each kind In {("Kminus", res.Reagents.Kminus), ("Bminus", res.Reagents.Bminus), ("Kplus", res.Reagents.Kplus), ("Sample", res.Samples)}
            ' An array stays Nothing when its kind had no measures, and all of them do after a
            ' NoData return, so then only the status lines print.
            If kind.Item2 Is Nothing Then Continue For
            For i = 0 To kind.Item2.Length - 1
                Dim results As New List(Of String)
                Dim cts As New List(Of String)
                ' Result arrays follow input order, so entry i here matches measures(kind)(i).
                For Each point In measures(kind.Item1)(i).All.Values
                    For Each channel In point.All.Values
                        Dim label = point.MixName & "_" & channel.Info.Name
                        If Not channel.Info.IsVko Then
                            ' testResult is typed Object, so Result, IsError and the messages are
                            ' resolved late at run time.
                            Dim testResult As Object = GetType(Calculator.EndResultData).GetField(resultFields(label)).GetValue(kind.Item2(i))
                            results.Add(label & " " & resultFields(label) & " " & testResult.Result.ToString() &
                                        If(testResult.IsError, " (" & testResult.ErrorMessage1 & " / " & testResult.ErrorMessage2 & ")", ""))
                        End If
                        ' This is the Ct the calculator copied into its results after filtering. A
                        ' filtered value prints as Infinity.
                        Dim ct As Double = kind.Item2(i).AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct
                        cts.Add(label & "=" & ct.ToString(CultureInfo.InvariantCulture))
                    Next
                Next
                Console.WriteLine(kind.Item1 & " " & (i + 1) & ": " & String.Join("; ", results) & " | Ct " & String.Join(" ", cts))
            Next
        Next
    End Sub
End Module
