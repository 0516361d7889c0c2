' Host example: plays the simulation host's part for the Wellhead15 extension, and no more. It makes
' the container from Wellhead15.edf, starts a new unit operation in it, then reads commands from
' standard input, one a line (see README.md), and solves as the host would after each of them.
Public Module Host
    Public Container As ExtnUnitOperationContainer
    Public Unit As Wellhead15

    Sub Main()
        Console.WriteLine("Initialize returned " & Start())
        Dim Line As String = Console.ReadLine()
        Do While Line IsNot Nothing
            Command(Line)
            Line = Console.ReadLine()
        Loop
        Unit.Terminate()
    End Sub

    ''' <summary>
    ''' Makes a new container and a new unit operation in it; returns what Initialize returns.
    ''' </summary>
    Public Function Start() As Integer
        Container = New ExtnUnitOperationContainer(IO.Path.Combine(AppContext.BaseDirectory, "Wellhead15.edf"))
        Unit = New Wellhead15
        Container.Extension = Unit
        Return Unit.Initialize(Container, False)
    End Function

    Public Sub Command(Line As String)
        Dim Words() As String = Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length = 0 Then Exit Sub
        Dim Tag As String = If(Words.Length > 1, Words(1), "")
        Select Case Words(0)
            Case "connect"
                Container.FindVariable(Tag).Variable.Object = New ProcessStream
                Container.SolveWanted = True
            Case "set"
                If Tag.Contains("."c) Then
                    ' A stream value: specified by the user, or erased with no number.
                    Dim Names() As String = Tag.Split("."c)
                    Dim Value As RealVariable = CallByName(Container.FindVariable(Names(0)).Variable.Object, Names(1), CallType.Get)
                    Value.IsCalculated = False
                    SetVariable(Value, Words)
                    Container.SolveWanted = True
                Else
                    SetVariable(Container.FindVariable(Tag).Variable, Words)
                    Unit.VariableChanged(Container.FindVariable(Tag))
                End If
            Case "press"
                Unit.VariableChanged(Container.FindVariable(Tag))
            Case "show"
                Dim Variable As Object = Container.FindVariable(Tag).Variable
                If TypeOf Variable Is AttachmentVariable Then
                    Dim Stream As ProcessStream = Variable.Object
                    Console.WriteLine(Tag & ": MolarFlow " & Stream.MolarFlow.Value & ", MassFlow " & Stream.MassFlow.Value &
                                      ", IdealLiquidVolumeFlow " & Stream.IdealLiquidVolumeFlow.Value & ", Pressure " & Stream.Pressure.Value)
                ElseIf TypeOf Variable Is InternalRealFlexVariable Or TypeOf Variable Is InternalTextFlexVariable Then
                    Console.WriteLine(Tag & ": " & String.Join(" ", CType(Variable.Values, IEnumerable).Cast(Of Object)))
                Else
                    Console.WriteLine(Tag & ": " & Variable.Value)
                End If
            Case "status"
                Dim Status As New ObjectStatus
                Unit.StatusQuery(Status)
                For Each Condition In Status.Conditions
                    Console.WriteLine("status " & Condition.Level & " " & Condition.ID & ": " & Condition.Description)
                Next
            Case "plot"
                Dim Plot As TwoDimensionalPlot = Container.Plots(Container.FindVariable("APlot").Variable.Value)
                Console.WriteLine(Plot.TitleData & ": " & Plot.AxisLabels(HAxisType_enum.hatYAxis) & " against " & Plot.AxisLabels(HAxisType_enum.hatXAxis))
                For Each DataSet In Plot.DataSets.Values
                    Dim X() As Double = DataSet.X.Values
                    Dim Y() As Double = DataSet.Y.Values
                    Console.WriteLine(DataSet.Name & ": " & String.Join(" ", Enumerable.Range(0, Math.Min(X.Length, Y.Length)).Select(Function(i) "(" & X(i) & ", " & Y(i) & ")")))
                Next
            Case Else
                Console.WriteLine("Unknown command: " & Line)
        End Select
        If Container.SolveWanted Then Container.Solve()
    End Sub

    ''' <summary>
    ''' A real takes one number (none erases it), a real flex the whole list, a text the rest of
    ''' the line.
    ''' </summary>
    Private Sub SetVariable(Variable As Object, Words() As String)
        If TypeOf Variable Is InternalRealVariable Then
            Variable.Erase()
            If Words.Length > 2 Then Variable.Value = Val(Words(2))
        ElseIf TypeOf Variable Is InternalRealFlexVariable Then
            Variable.SetBounds(Words.Length - 2, 0, 0)
            Variable.Values = Words.Skip(2).Select(Function(Word) Val(Word)).ToArray()
        Else
            Variable.Value = String.Join(" ", Words.Skip(2))
        End If
    End Sub
End Module
