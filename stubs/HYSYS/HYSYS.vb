' Plain stand-in for the part of the simulation host's type library that the extension calls. The
' host itself is not rebuilt: there is no flowsheet, no thermodynamics and no renderer. Variables
' hold values, streams hold four values each, a solve forgets what units calculated and runs the
' extension again, and plots keep their data sets but not their look.

Public Enum BalanceType_enum
    btMoleBalance
End Enum

Public Enum HPlotType_enum
    hptTwoDimensionalPlot
End Enum

Public Enum HAxisType_enum
    hatXAxis
    hatYAxis
End Enum

Public Enum HDirectionTypeEnum_enum
    hdteVertical
End Enum

Public Enum HLineStyles_enum
    hlsLineSolid
End Enum

Public Enum HPointSymbols_enum
    hpsSquare
    hpsCross
    hpsSolidSquare
End Enum

Public Class InternalRealVariable
    ''' <summary>
    ''' -32767 marks an empty value.
    ''' </summary>
    Public Const Empty As Double = -32767

    Public Property Value As Double = Empty

    Public ReadOnly Property IsKnown As Boolean
        Get
            Return Value <> Empty
        End Get
    End Property

    Public Sub [Erase]()
        Value = Empty
    End Sub
End Class

''' <summary>
''' A stream value. IsCalculated tells a value that a unit calculated from one the user specified,
''' so that the host's solve forgets only the calculated ones.
''' </summary>
Public Class RealVariable
    Inherits InternalRealVariable

    Public Property IsCalculated As Boolean

    Public Sub Calculate(NewValue As Double)
        Value = NewValue
        IsCalculated = True
    End Sub
End Class

Public Class ProcessStream
    Public ReadOnly Property MolarFlow As New RealVariable
    Public ReadOnly Property MassFlow As New RealVariable
    Public ReadOnly Property IdealLiquidVolumeFlow As New RealVariable
    Public ReadOnly Property Pressure As New RealVariable

    Public Function RealVariables() As RealVariable()
        Return {MolarFlow, MassFlow, IdealLiquidVolumeFlow, Pressure}
    End Function
End Class

''' <summary>
''' A stream attachment: Object is the connected stream, or Nothing.
''' </summary>
Public Class AttachmentVariable
    Public Property [Object] As ProcessStream
End Class

''' <summary>
''' An array of values. Values hands out a copy and copies what it is given into the current
''' bounds, so SetBounds sets the length.
''' </summary>
Public Class InternalFlexVariable(Of T)
    Private Vals As T() = {}
    Private ReadOnly Blank As T

    Protected Sub New(BlankValue As T)
        Blank = BlankValue
    End Sub

    Public Property Values As T()
        Get
            Return CType(Vals.Clone(), T())
        End Get
        Set(NewValues As T())
            If NewValues IsNot Nothing Then Array.Copy(NewValues, Vals, Math.Min(NewValues.Length, Vals.Length))
        End Set
    End Property

    ''' <summary>
    ''' Size entries: those there are kept, new ones blank. The other two arguments are accepted
    ''' and not used.
    ''' </summary>
    Public Sub SetBounds(Size As Integer, Unused1 As Integer, Unused2 As Integer)
        Dim Old As Integer = Vals.Length
        ReDim Preserve Vals(Size - 1)
        For i As Integer = Old To Size - 1
            Vals(i) = Blank
        Next
    End Sub

    Public Sub [Erase]()
        Array.Fill(Vals, Blank)
    End Sub
End Class

Public Class InternalRealFlexVariable
    Inherits InternalFlexVariable(Of Double)

    Public Sub New()
        MyBase.New(InternalRealVariable.Empty)
    End Sub
End Class

Public Class InternalTextFlexVariable
    Inherits InternalFlexVariable(Of String)

    Public Sub New()
        MyBase.New("")
    End Sub
End Class

Public Class InternalTextVariable
    Public Property Value As String = ""
End Class

''' <summary>
''' A button: it holds nothing, and pressing it only tells the extension.
''' </summary>
Public Class InternalMessageVariable
End Class

Public Class InternalVariableWrapper
    Public Property Tag As String
    Public Property Variable As Object
End Class

Public Class Application
    Public Property Name As String = "Aspen HYSYS"
End Class

Public Class ExtensionInterface
    Public ReadOnly Property Application As New Application
    Public Property IsIgnored As Boolean
End Class

Public Class ObjectStatus
    Public ReadOnly Property Conditions As New List(Of (Level As Integer, ID As Integer, Description As String))

    Public Sub AddStatusCondition(Level As Integer, ID As Integer, Description As String)
        Conditions.Add((Level, ID, Description))
    End Sub
End Class

Public Class PlotDataSet
    Public Property Name As String
    Public Property X As InternalRealFlexVariable
    Public Property Y As InternalRealFlexVariable
End Class

''' <summary>
''' Keeps the title, the axis labels and the data sets. The look (colours, line styles, symbols,
''' cursor, legend, positions, formats) is accepted and not kept.
''' </summary>
Public Class TwoDimensionalPlot
    Public Property TitleData As String
    Public ReadOnly Property AxisLabels As New Dictionary(Of HAxisType_enum, String)
    Public ReadOnly Property DataSets As New SortedDictionary(Of Integer, PlotDataSet)

    Public Sub DestroyAllDataSets()
        DataSets.Clear()
    End Sub

    Public Sub SetAxisLabelData(Axis As HAxisType_enum, Label As String)
        AxisLabels(Axis) = Label
    End Sub

    Public Sub CreateXYDataSet(Number As Integer, Name As String)
        DataSets(Number) = New PlotDataSet With {.Name = Name}
    End Sub

    Public Sub SetDataSetXData(Number As Integer, Data As InternalRealFlexVariable)
        DataSets(Number).X = Data
    End Sub

    Public Sub SetDataSetYData(Number As Integer, Data As InternalRealFlexVariable)
        DataSets(Number).Y = Data
    End Sub

    Public WriteOnly Property CursorStyle As String
        Set(Style As String)
        End Set
    End Property

    Public WriteOnly Property TitleBackgroundVisible As Boolean
        Set(Visible As Boolean)
        End Set
    End Property

    Public WriteOnly Property TitleBorderVisible As Boolean
        Set(Visible As Boolean)
        End Set
    End Property

    Public WriteOnly Property LegendDirection As HDirectionTypeEnum_enum
        Set(Direction As HDirectionTypeEnum_enum)
        End Set
    End Property

    Public WriteOnly Property LegendBackgroundVisible As Boolean
        Set(Visible As Boolean)
        End Set
    End Property

    Public WriteOnly Property LegendDynamicAlignment As Boolean
        Set(Dynamic As Boolean)
        End Set
    End Property

    Public Sub UseCursorStyle(Use As Boolean)
    End Sub

    Public Sub SetTitleBase(X As Integer, Y As Integer)
    End Sub

    Public Sub SetLegendBase(X As Integer, Y As Integer)
    End Sub

    Public Sub SetAxisLabelVisible(Axis As HAxisType_enum, Visible As Boolean)
    End Sub

    Public Sub SetAxisFormat(Axis As HAxisType_enum, Format As String)
    End Sub

    Public Sub SetDataSetColour(Number As Integer, Colour As String)
    End Sub

    Public Sub SetDataSetLineStyle(Number As Integer, Style As HLineStyles_enum)
    End Sub

    Public Sub SetDataSetSymbol(Number As Integer, Symbol As HPointSymbols_enum)
    End Sub

    Public Sub SetDataSetPointSymbolShow(Number As Integer, Show As Boolean)
    End Sub
End Class

''' <summary>
''' The unit operation's place in the host: its variables, made from the definition file, its
''' plots, and the host's solve.
''' </summary>
Public Class ExtnUnitOperationContainer
    Public ReadOnly Property ExtensionInterface As New ExtensionInterface
    Public ReadOnly Property Plots As New Dictionary(Of String, TwoDimensionalPlot)
    ''' <summary>
    ''' The extension object, whose Execute the host's solve calls.
    ''' </summary>
    Public Property Extension As Object
    Public Property SolveWanted As Boolean
    Public Property Solved As Boolean

    Private ReadOnly Variables As New Dictionary(Of String, InternalVariableWrapper)

    ''' <summary>
    ''' Each line of the definition file is a variable's tag and kind: stream, real, realflex,
    ''' text, textflex or message.
    ''' </summary>
    Public Sub New(DefinitionFile As String)
        For Each Line As String In IO.File.ReadAllLines(DefinitionFile)
            Dim Words() As String = Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If Words.Length = 0 Then Continue For
            Dim Variable As Object
            Select Case Words(1)
                Case "stream" : Variable = New AttachmentVariable
                Case "real" : Variable = New InternalRealVariable
                Case "realflex" : Variable = New InternalRealFlexVariable
                Case "text" : Variable = New InternalTextVariable
                Case "textflex" : Variable = New InternalTextFlexVariable
                Case "message" : Variable = New InternalMessageVariable
                Case Else : Throw New IO.InvalidDataException("Unknown kind of variable: " & Line)
            End Select
            Variables(Words(0)) = New InternalVariableWrapper With {.Tag = Words(0), .Variable = Variable}
        Next
    End Sub

    Public Function FindVariable(Tag As String) As InternalVariableWrapper
        Return Variables(Tag)
    End Function

    Public Sub Trace(Message As String)
        Console.WriteLine(Message)
    End Sub

    Public Sub TriggerSolver()
        SolveWanted = True
    End Sub

    Public Sub SolveComplete()
        Solved = True
    End Sub

    ''' <summary>
    ''' A known molar flow is calculated onto each stream that lacks one. Mode is accepted and not
    ''' used.
    ''' </summary>
    Public Sub Balance(Type As BalanceType_enum, Mode As Integer, Streams As Object())
        Dim Known As ProcessStream = Streams.Cast(Of ProcessStream).FirstOrDefault(Function(S) S.MolarFlow.IsKnown)
        If Known Is Nothing Then Return
        For Each Stream As ProcessStream In Streams
            If Not Stream.MolarFlow.IsKnown Then Stream.MolarFlow.Calculate(Known.MolarFlow.Value)
        Next
    End Sub

    Public Sub BuildPlot2(Name As String, ByRef Plot As TwoDimensionalPlot, Type As HPlotType_enum)
        Plot = New TwoDimensionalPlot
        Plots(Name) = Plot
    End Sub

    Public Sub DeletePlot(Name As String)
        Plots.Remove(Name)
    End Sub

    ''' <summary>
    ''' The host's solve: the values calculated on the connected streams are forgotten, then the
    ''' extension runs a forgetting pass and a calculating pass.
    ''' </summary>
    Public Sub Solve()
        SolveWanted = False
        Solved = False
        For Each Wrapper In Variables.Values
            If TypeOf Wrapper.Variable Is AttachmentVariable AndAlso Wrapper.Variable.Object IsNot Nothing Then
                For Each Value In CType(Wrapper.Variable.Object, ProcessStream).RealVariables()
                    If Value.IsCalculated Then Value.Erase()
                Next
            End If
        Next
        Extension.Execute(True)
        Extension.Execute(False)
    End Sub
End Class
