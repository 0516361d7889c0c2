' Drives Wellhead15 as the host example does, through the stand-in host. One class, so the tests,
' which share the example's container and the console, run one at a time.
Public Class Wellhead15Tests
    ''' <summary>
    ''' The two tables pair row by row, (100, 10), (80, 20), (60, 30), (40, 40), so pressure is 120
    ''' - 2 × flow everywhere on them, which the expected values below rely on.
    ''' </summary>
    Private Const Pressures As String = "set PresDataRF 100 80 60 40"
    Private Const Flows As String = "set IVFlowDataRF 10 20 30 40"
    ''' <summary>
    ''' Two commands in one string; Run splits them at the bar.
    ''' </summary>
    Private Const Connect As String = "connect FeedStream|connect ProdStream"

    ''' <summary>
    ''' The test framework makes a new instance for each test, so every test starts from a fresh
    ''' container and unit in Host's shared fields.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Runs the commands (| separates several in one string) and returns what was printed.
    ''' </summary>
    Private Function Run(ParamArray Lines() As String) As String
        ' Joining and then splitting lets one argument carry several bar-separated commands;
        ' Host.Command may solve after each one.
        Return Printed(Sub()
                           For Each Line In String.Join("|", Lines).Split("|"c)
                               Host.Command(Line)
                           Next
                       End Sub)
    End Function

    Private Function Printed(Action As Action) As String
        Dim Writer As New IO.StringWriter
        Dim Before As IO.TextWriter = Console.Out
        Console.SetOut(Writer)
        Try
            Action()
        Finally
            Console.SetOut(Before)
        End Try
        Return Writer.ToString()
    End Function

    Private Function Vals(Tag As String) As Double()
        Return Host.Container.FindVariable(Tag).Variable.Values
    End Function

    ''' <summary>
    ''' An empty real reads back as the marker -32767.
    ''' </summary>
    Private Function Value(Tag As String) As Double
        Return Host.Container.FindVariable(Tag).Variable.Value
    End Function

    Private Function Stream(Tag As String) As ProcessStream
        Return Host.Container.FindVariable(Tag).Variable.Object
    End Function

    <Fact>
    Public Sub StartsNewUnitOperation()
        ' Starting again replaces the container and unit made by the constructor.
        Assert.Equal(110395, Host.Start())
        Assert.Equal(2, Value("FlowTypeEnum"))
        Assert.Equal(3, Value("PolyDegree"))
        Assert.Equal(4, Vals("PolyCoeffs").Length)
        Assert.Equal({-32767.0}, Vals("PresDataRF"))
        Assert.Equal({-32767.0}, Vals("IVFlowDataRF"))
        Dim Status As String = Run("status")
        Assert.Contains("Feed Stream Required", Status)
        Assert.Contains("Product Stream Required", Status)
        Assert.Contains("PQ data incomplete", Status)
        Dim Plot As TwoDimensionalPlot = Host.Container.Plots("ThePlot")
        ' DataSets is a SortedDictionary, so this order is the order of the data-set numbers.
        Assert.Equal({"Data", "Interpolated Points", "Operating Point", "Curve with Offset & Multiplier"}, Plot.DataSets.Values.Select(Function(D) D.Name))
        Assert.Equal("Liquid Volume Flow", Plot.AxisLabels(HAxisType_enum.hatXAxis))

        ' A second container from the same definition file, with a different application name,
        ' checks that Initialize returns 0 there and prints that name.
        Dim Other As New ExtnUnitOperationContainer(IO.Path.Combine(AppContext.BaseDirectory, "Wellhead15.edf"))
        Other.ExtensionInterface.Application.Name = "Another Simulator"
        Assert.Contains("Another Simulator", Printed(Sub() Assert.Equal(0, New Wellhead15().Initialize(Other, False))))
    End Sub

    <Fact>
    Public Sub RecallingKeepsStoredValues()
        Run("set FlowTypeEnum 0", "set PresDataRF 100 80", "set MoleFlowDataRF 10 20", "set PolyDegree 5")
        ' Passing True to a new unit on the same container must leave the stored values as they
        ' are.
        Assert.Equal(110395, New Wellhead15().Initialize(Host.Container, True))
        Assert.Equal(0, Value("FlowTypeEnum"))
        Assert.Equal(5, Value("PolyDegree"))
        Assert.Equal(6, Vals("PolyCoeffs").Length)
        Assert.Equal({100.0, 80.0}, Vals("PresDataRF"))
        Assert.Equal({10.0, 20.0}, Vals("MoleFlowDataRF"))
    End Sub

    <Fact>
    Public Sub AddRowAndDeleteRowWorkAtRowTrack()
        ' With RowTrack 0, the blank row goes in at index 1 of both tables; DeleteRow at RowTrack
        ' 2 then removes 80 and 20.
        Run("set PresDataRF 100 80 60", "set IVFlowDataRF 10 20 30", "set RowTrack 0", "press AddRow")
        Assert.Equal({100.0, -32767.0, 80.0, 60.0}, Vals("PresDataRF"))
        Assert.Equal({10.0, -32767.0, 20.0, 30.0}, Vals("IVFlowDataRF"))
        Assert.Contains("PQ data incomplete", Run("status"))
        Run("set RowTrack 2", "press DeleteRow")
        Assert.Equal({100.0, -32767.0, 60.0}, Vals("PresDataRF"))
        Assert.Equal({10.0, -32767.0, 30.0}, Vals("IVFlowDataRF"))
    End Sub

    <Fact>
    Public Sub SortsTableByFlowAndByPressure()
        ' Rows move as pairs: (60, 30), (100, 20), (80, 10) sorted by flow give flows 10 20 30
        ' with pressures 80 100 60.
        Run("set PresDataRF 60 100 80", "set IVFlowDataRF 30 20 10", "press SortByFlow")
        Assert.Equal({10.0, 20.0, 30.0}, Vals("IVFlowDataRF"))
        Assert.Equal({80.0, 100.0, 60.0}, Vals("PresDataRF"))
        Run("press SortByPres")
        Assert.Equal({60.0, 80.0, 100.0}, Vals("PresDataRF"))
        Assert.Equal({30.0, 10.0, 20.0}, Vals("IVFlowDataRF"))
    End Sub

    <Fact>
    Public Sub ReportsSpecificationProblems()
        Run(Pressures, Flows, "connect FeedStream")
        Dim Status As String = Run("status")
        Assert.Contains("Product Stream Required", Status)
        Assert.DoesNotContain("Feed Stream Required", Status)
        Run("connect ProdStream")
        Assert.Contains("Underspecified", Run("status"))
        ' The dotted set clears IsCalculated, so Solve keeps both values; the product pressure is
        ' still the user's 50 afterwards.
        Run("set FeedStream.IdealLiquidVolumeFlow 25", "set ProdStream.Pressure 50")
        Assert.Contains("Overspecified", Run("status"))
        Assert.Equal(50, Stream("ProdStream").Pressure.Value)
        ' Set straight on the interface; no solve runs.
        Host.Container.ExtensionInterface.IsIgnored = True
        Assert.Contains("Ignored", Run("status"))
    End Sub

    <Fact>
    Public Sub KeepsPolyDegreeWithinOneToTen()
        ' Out-of-range degrees are clamped: 0 gives 1, 12 gives 10, and an erased value gives 3;
        ' PolyCoeffs always has degree + 1 entries.
        Assert.Contains("at least 1", Run("set PolyDegree 0"))
        Assert.Equal(1, Value("PolyDegree"))
        Assert.Equal(2, Vals("PolyCoeffs").Length)
        Run("set PolyDegree 12")
        Assert.Equal(10, Value("PolyDegree"))
        Assert.Equal(11, Vals("PolyCoeffs").Length)
        Run("set PolyDegree")
        Assert.Equal(3, Value("PolyDegree"))
        Assert.Equal(4, Vals("PolyCoeffs").Length)
    End Sub

    <Fact>
    Public Sub ErasesZeroFlowMultiplier()
        Assert.Contains("should not be zero", Run("set FlowMultiplier 0"))
        Assert.False(Host.Container.FindVariable("FlowMultiplier").Variable.IsKnown)
    End Sub

    <Fact>
    Public Sub TerminateDeletesPlot()
        ' Terminate is expected to remove the plot that Initialize built from the container's
        ' Plots.
        Host.Unit.Terminate()
        Assert.Empty(Host.Container.Plots)
    End Sub

    <Fact>
    Public Sub BackwardSolveReadsPressureOffTable()
        ' Flow 25 lies between 20 and 30: 80 + (25 - 20) × (60 - 80) / (30 - 20) = 70.
        Run(Pressures, Flows, Connect, "set FeedStream.IdealLiquidVolumeFlow 25")
        Assert.Equal(70, Stream("ProdStream").Pressure.Value, 9)
        Assert.Equal({70.0, 70.0}, Vals("PresOP"))
        Assert.Equal({25.0, 25.0}, Vals("IVFlowOP"))
        Assert.True(Host.Container.Solved)

        ' Past the top flow, the last segment is extended: 60 + (50 - 30) × (40 - 60) / 10 = 20;
        ' below the first, 100 + (5 - 10) × (80 - 100) / 10 = 110.
        Run("set FeedStream.IdealLiquidVolumeFlow 50")
        Assert.Equal(20, Stream("ProdStream").Pressure.Value, 9)
        Assert.False(Host.Container.Solved)
        Assert.Contains("Extrapolating", Run("status"))
        Run("set FeedStream.IdealLiquidVolumeFlow 5")
        Assert.Equal(110, Stream("ProdStream").Pressure.Value, 9)

        ' 75 is 70, the table pressure at 50 / 2 = 25, plus the offset 5, and the solve counts as
        ' finished again.
        Run("set FeedStream.IdealLiquidVolumeFlow 50", "set PressureOffset 5", "set FlowMultiplier 2")
        Assert.Equal(75, Stream("ProdStream").Pressure.Value, 9)
        Assert.True(Host.Container.Solved)
    End Sub

    <Fact>
    Public Sub ForwardSolveReadsFlowOffTable()
        ' The same point as above, read the other way: pressure 75 is expected to give flow 50 on
        ' both streams.
        Run(Pressures, Flows, Connect, "set PressureOffset 5", "set FlowMultiplier 2", "set ProdStream.Pressure 75")
        Assert.Equal(50, Stream("FeedStream").IdealLiquidVolumeFlow.Value, 9)
        Assert.Equal(50, Stream("ProdStream").IdealLiquidVolumeFlow.Value, 9)
        Assert.True(Host.Container.Solved)
    End Sub

    <Fact>
    Public Sub DrawsInterpolationLineOverFlowOrPressure()
        ' The table is a straight line, so every point of the 20-point line lies on P = 120 - 2Q;
        ' modes 1 and 2 run the flows in opposite directions.
        Run(Pressures, Flows)
        For Each Mode In {1, 2}
            Run("set ShowInterpolationLineEnum " & Mode)
            Dim Q() As Double = Vals("IVFlowDataBFRF")
            Dim P() As Double = Vals("PresDataBFRF")
            Assert.Equal(20, Q.Length)
            Assert.Equal(If(Mode = 1, {10.0, 40.0}, {40.0, 10.0}), {Q(0), Q(19)})
            For i = 0 To 19
                Assert.Equal(120 - 2 * Q(i), P(i), 9)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ReportsInterpolationErrorWithoutWritingFlow()
        ' All pressures equal, so reading flow off pressure has no segment (Interpolate returns 1)
        ' and the feed flow stays unknown.
        Assert.Contains("Interpolation Error", Run("set PresDataRF 50 50 50 50", Flows, Connect, "set ProdStream.Pressure 50"))
        Assert.False(Stream("FeedStream").IdealLiquidVolumeFlow.IsKnown)
    End Sub

    <Fact>
    Public Sub RegressFitsBothForms()
        ' The points fit P = 100 - 0.01 Q² exactly: Q = 25 gives 93.75 and Q = 120 gives 100 - 144
        ' = -44, so the fitted coefficients are 100, 0 and -0.01.
        Run("set PresDataRF 100 93.75 75 43.75 -44", "set IVFlowDataRF 0 25 50 75 120", "set ShowInterpolationLineEnum 3", "set PolyDegree 2", "press RegressBtn")
        Dim C() As Double = Vals("PolyCoeffs")
        Assert.Equal(100, C(0), 9)
        Assert.Equal(0, C(1), 9)
        Assert.Equal(-0.01, C(2), 9)
        Assert.Equal(New String() {"Flow^0", "Flow^1", "Flow^2"}, Host.Container.FindVariable("PolyCoeffsName").Variable.Values)
        Assert.Equal(100, Vals("PresDataBFRF")(0), 9)

        ' With RegressType 1, flow is fitted as a polynomial in pressure: Q = -50 + 2P, for
        ' example 40 gives 30 and 100 gives 150.
        Run("set RegressType 1", "set PolyDegree 1", "set PresDataRF 40 60 80 100", "set IVFlowDataRF 30 70 110 150", "press RegressBtn")
        C = Vals("PolyCoeffs")
        Assert.Equal(-50, C(0), 9)
        Assert.Equal(2, C(1), 9)
    End Sub

    <Fact>
    Public Sub RegressLeavesCoefficientsWithoutSingleFit()
        ' Only two different flows against four coefficients, and later a blank row from AddRow,
        ' so both presses must leave the set coefficients unchanged.
        Run("set PresDataRF 100 80 80", "set IVFlowDataRF 10 20 20", "set PolyCoeffs 1 2 3 4", "press RegressBtn")
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, Vals("PolyCoeffs"))
        Run(Pressures, Flows, "set RowTrack 0", "press AddRow", "press RegressBtn")
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, Vals("PolyCoeffs"))
    End Sub

    <Fact>
    Public Sub GeneratesTableFromPolynomial()
        ' Expected: 25 flows from 0 to 120, the table's top flow, in steps of 5, and pressures
        ' held at 0 or above, so Q = 120 gives 0 and not -44.
        Run("set PresDataRF 100 75 -44", "set IVFlowDataRF 0 50 120", "set PolyDegree 2", "set PolyCoeffs 100 0 -0.01", "press GenerateBtn")
        Dim Q() As Double = Vals("IVFlowDataRF")
        Dim P() As Double = Vals("PresDataRF")
        Assert.Equal(25, Q.Length)
        For i = 0 To 24
            Assert.Equal(5 * i, Q(i), 9)
            Assert.Equal(Math.Max(0, 100 - 0.01 * Q(i) ^ 2), P(i), 9)
        Next
    End Sub

    <Fact>
    Public Sub PressureOffsetAloneMovesCurveAndSolves()
        ' The offset curve is each table pressure plus 5; flow 25 gives 70 + 5 = 75.
        Run(Pressures, Flows, Connect, "set FeedStream.IdealLiquidVolumeFlow 25", "set PressureOffset 5")
        Assert.Equal({105.0, 85.0, 65.0, 45.0}, Vals("PresOffsetCurve"))
        Assert.Equal(75, Stream("ProdStream").Pressure.Value, 9)
    End Sub

    <Fact>
    Public Sub SwitchingFlowBasisKeepsPairs()
        ' Changing the flow basis converts the flows but may reorder rows, so the pairs are
        ' compared after sorting by pressure.
        Run("set PresDataRF 100 80 60", "set IVFlowDataRF 10 20 30", Connect, "set ProdStream.Pressure 70", "set FlowTypeEnum 0")
        Dim Pairs = Vals("PresDataRF").Zip(Vals("MoleFlowDataRF")).OrderBy(Function(Pair) Pair.First)
        Assert.Equal({(60.0, 30.0), (80.0, 20.0), (100.0, 10.0)}, Pairs)
        Assert.Equal("Mole Flow", Host.Container.Plots("ThePlot").AxisLabels(HAxisType_enum.hatXAxis))
        ' A blank flow entry stays blank, in the same row, after the conversion.
        Run("set PresDataRF 100 80 60", "set MoleFlowDataRF 30 -32767 10", "set FlowTypeEnum 1")
        Assert.Equal({30.0, -32767.0, 10.0}, Vals("MassFlowDataRF"))
        Assert.Equal({100.0, 80.0, 60.0}, Vals("PresDataRF"))
    End Sub
End Class
