' Implements a HYSYS extension unit operation that links a feed and a product stream through a
' user-entered table of pressure against flow, with the flow column in mole, mass or ideal liquid
' volume units. Initialize binds the container variables by tag and builds the plot, and
' VariableChanged reacts to table edits, buttons and settings by refreshing the sorted working
' arrays FlowVals and PresVals through SetupPQDataArrays before triggering the solver. Execute
' copies the known flow across the streams, then either interpolates a flow from a known product
' pressure or a product pressure from a known flow, applies the pressure offset and flow
' multiplier, and ends with a mole balance. The Errors array is shared state: each routine raises
' or clears its entries, and StatusQuery reports the ones that are current. CalcWHPFirst stops
' Execute from redoing the lookup after a calculation until HYSYS calls it in forgetting mode.
Imports HYSYS
Imports System.Runtime.InteropServices

<Guid("F2B4DC9B-52C6-4842-A5EF-9719EEADF1E7")>
<ProgId("UnitOpExtn.Wellhead15")>
Partial Public Class Wellhead15
    ''' <summary>
    ''' Status conditions indexed 0 to 8 by SetupErrorsArray; routines set Current on them and
    ''' StatusQuery reports each one that is set, so the index, not the ID field, is what the code
    ''' refers to.
    ''' </summary>
    Private Errors() As modPublic.ErrorType

    ''' <summary>
    ''' Container handed in by Initialize; every variable, plot, trace and solver call goes through
    ''' it.
    ''' </summary>
    Private hyContainer As HYSYS.ExtnUnitOperationContainer

    ''' <summary>
    ''' The two connected streams, re-read at the start of each Execute; Nothing means the stream is
    ''' not attached, which CheckInputs reports.
    ''' </summary>
    Private FeedStream As HYSYS.ProcessStream
    Private ProdStream As HYSYS.ProcessStream
    ''' <summary>
    ''' User table columns: one pressure column and one flow column per flow basis, with only the
    ''' column for the current FlowTypeEnum holding data.
    ''' </summary>
    Private PresDataRF As HYSYS.InternalRealFlexVariable
    ''' <summary>
    ''' The BFRF arrays hold the dense line drawn through the data, filled by CalcBestFitLine and
    ''' erased whenever the data is incomplete or the line is switched off.
    ''' </summary>
    Private PresDataBFRF As HYSYS.InternalRealFlexVariable
    Private MoleFlowDataRF As HYSYS.InternalRealFlexVariable
    Private MoleFlowDataBFRF As HYSYS.InternalRealFlexVariable
    Private MassFlowDataRF As HYSYS.InternalRealFlexVariable
    Private MassFlowDataBFRF As HYSYS.InternalRealFlexVariable
    Private IVFlowDataRF As HYSYS.InternalRealFlexVariable
    Private IVFlowDataBFRF As HYSYS.InternalRealFlexVariable
    ''' <summary>
    ''' Operating point for the plot, stored as two equal entries so the plot data set has a point
    ''' to draw; Execute erases these at the start of each pass.
    ''' </summary>
    Private PresOP As HYSYS.InternalRealFlexVariable
    Private MoleFlowOP As HYSYS.InternalRealFlexVariable
    Private MassFlowOP As HYSYS.InternalRealFlexVariable
    Private IVFlowOP As HYSYS.InternalRealFlexVariable

    ''' <summary>
    ''' Index of the selected table row; AddRow inserts after it and DeleteRow removes it.
    ''' </summary>
    Private RowTrack As HYSYS.InternalRealVariable

    ''' <summary>
    ''' Receives the plot name so the form can find the plot built under that name.
    ''' </summary>
    Private APlot As HYSYS.InternalTextVariable
    Private FlowTypeEnum As HYSYS.InternalRealVariable
    ''' <summary>
    ''' 0 hides the best-fit line, 1 interpolates pressure on a flow grid, 2 interpolates flow on a
    ''' pressure grid, 3 evaluates the polynomial in PolyCoeffs.
    ''' </summary>
    Private ShowInterpolationLineEnum As HYSYS.InternalRealVariable

    ''' <summary>
    ''' Added to table pressures and divided out of stream pressures; FlowMultiplier scales table
    ''' flows, and neither is applied while unknown.
    ''' </summary>
    Private PressureOffset As HYSYS.InternalRealVariable
    Private FlowMultiplier As HYSYS.InternalRealVariable
    ''' <summary>
    ''' Offset curves show the table after PressureOffset and FlowMultiplier, built in
    ''' SetupPQDataArrays for the plot's fourth data set.
    ''' </summary>
    Private PresOffsetCurve As HYSYS.InternalRealFlexVariable
    Private MoleFlowOffsetCurve As HYSYS.InternalRealFlexVariable
    Private MassFlowOffsetCurve As HYSYS.InternalRealFlexVariable
    Private IVFlowOffsetCurve As HYSYS.InternalRealFlexVariable

    ''' <summary>
    ''' Polynomial order kept between 1 and 10 by VariableChanged; PolyCoeffs and PolyCoeffsName are
    ''' sized to PolyDegree + 1.
    ''' </summary>
    Private PolyDegree As HYSYS.InternalRealVariable
    ''' <summary>
    ''' Chooses the polynomial's variable: 0 means pressure is computed from flow, 1 means flow is
    ''' computed from pressure, both in CalcBestFitLine and GenerateData.
    ''' </summary>
    Private RegressType As HYSYS.InternalRealVariable
    ''' <summary>
    ''' Entry i multiplies the variable raised to the power i, so entry 0 is the constant term.
    ''' </summary>
    Private PolyCoeffs As HYSYS.InternalRealFlexVariable
    Private PolyCoeffsName As HYSYS.InternalTextFlexVariable
    Private RegressBtn As HYSYS.InternalMessageVariable
    Private GenerateBtn As HYSYS.InternalMessageVariable


    ''' <summary>
    ''' Plot created once by BuildPlot and rebuilt in place when the flow type changes.
    ''' </summary>
    Private hyExtnPlot As HYSYS.TwoDimensionalPlot
    ''' <summary>
    ''' Working copies of the table columns loaded by SetupPQDataArrays and re-sorted in place by
    ''' Execute and CalcBestFitLine; they are shared between those routines and SwitchFlowType.
    ''' </summary>
    Private FlowVals() As Double
    Private PresVals() As Double

    ''' <summary>
    ''' Set after Execute has done a forward or backward lookup; while set, Execute skips the lookup
    ''' and only balances, and it is cleared only on a forgetting pass.
    ''' </summary>
    Private CalcWHPFirst As Boolean

    Public Function Initialize(Container As Object, IsRecalling As Boolean) As Integer
        On Error GoTo ErrorHandler

        ' The application check and all lookups below depend on this reference, so it is stored
        ' before anything else.
        hyContainer = Container

        ' On a host with another name the function exits before the error array and variables are
        ' set up, leaving the return value at its default.
        If UCase(hyContainer.ExtensionInterface.Application.Name) <> "ASPEN HYSYS" Then
            MsgBox("You seem to be using something NOT called Aspen HYSYS, it is: " & hyContainer.ExtensionInterface.Application.Name)
            Exit Function
        End If

        ' Must run before any Errors entry is touched, since it ReDims the array and clears every
        ' Current flag.
        SetupErrorsArray()

        ' Return value reported to the host on success; the error handler does not change it.
        Initialize = 110395

        With hyContainer
            ' Streams are held as objects behind their container variables, while the other tags
            ' below are the variable wrappers themselves.
            FeedStream = .FindVariable("FeedStream").Variable.Object
            ProdStream = .FindVariable("ProdStream").Variable.Object
            PresDataRF = .FindVariable("PresDataRF").Variable
            MoleFlowDataRF = .FindVariable("MoleFlowDataRF").Variable
            MoleFlowDataBFRF = .FindVariable("MoleFlowDataBFRF").Variable
            MassFlowDataRF = .FindVariable("MassFlowDataRF").Variable
            MassFlowDataBFRF = .FindVariable("MassFlowDataBFRF").Variable
            IVFlowDataRF = .FindVariable("IVFlowDataRF").Variable
            IVFlowDataBFRF = .FindVariable("IVFlowDataBFRF").Variable
            PresDataBFRF = .FindVariable("PresDataBFRF").Variable
            PresOP = .FindVariable("PresOP").Variable
            MoleFlowOP = .FindVariable("MoleFlowOP").Variable
            MassFlowOP = .FindVariable("MassFlowOP").Variable
            IVFlowOP = .FindVariable("IVFlowOP").Variable

            RowTrack = .FindVariable("RowTrack").Variable

            APlot = .FindVariable("APlot").Variable
            FlowTypeEnum = .FindVariable("FlowTypeEnum").Variable
            ShowInterpolationLineEnum = .FindVariable("ShowInterpolationLineEnum").Variable

            PressureOffset = .FindVariable("PressureOffset").Variable
            PresOffsetCurve = .FindVariable("PresOffsetCurve").Variable
            FlowMultiplier = .FindVariable("FlowMultiplier").Variable
            MoleFlowOffsetCurve = .FindVariable("MoleFlowOffsetCurve").Variable
            MassFlowOffsetCurve = .FindVariable("MassFlowOffsetCurve").Variable
            IVFlowOffsetCurve = .FindVariable("IVFlowOffsetCurve").Variable

            PolyDegree = .FindVariable("PolyDegree").Variable
            PolyCoeffs = .FindVariable("PolyCoeffs").Variable
            PolyCoeffsName = .FindVariable("PolyCoeffsName").Variable
            RegressType = .FindVariable("RegressType").Variable
        End With

        ' Defaults are written only for a new operation; when recalling a saved case the stored
        ' values are kept.
        If Not IsRecalling Then
            ' The flow type starts as ideal liquid volume flow, so the one-row starting table uses
            ' the pressure and IV flow columns.
            FlowTypeEnum.Value = FTIDV
            PresDataRF.SetBounds(1, 0, 0)
            IVFlowDataRF.SetBounds(1, 0, 0)
            ShowInterpolationLineEnum.Value = 1
            PolyDegree.Value = 3
            ' Three plus one gives four coefficient slots for the default cubic.
            PolyCoeffs.SetBounds(PolyDegree.Value + 1, 0, 0)
            PolyCoeffsName.SetBounds(PolyDegree.Value + 1, 0, 0)
            RegressType.Value = 0
        End If
        ' Cleared so BuildPlot creates a fresh plot rather than clearing data sets of one that
        ' does not exist yet.
        hyExtnPlot = Nothing
        ' CheckInputs runs first so the stream errors are current before the data arrays and plot
        ' are prepared.
        CheckInputs()
        BuildPlot()
        SetupPQDataArrays()
        ' Any error raised during setup is handled by the jump below, so reaching this line means
        ' setup finished and the unexpected-error flag can go.
        Errors(8).Current = False

        Exit Function
ErrorHandler:
        DealwithErrors()
    End Function

    Public Sub Execute(Forgetting As Boolean)
        On Error GoTo ErrorHandler
        ' A pending unexpected error blocks solving until VariableChanged or a successful
        ' Initialize clears it.
        If Errors(8).Current Then
            Exit Sub
        End If

        ' A forgetting pass clears CalcWHPFirst so the next normal pass recalculates from whatever
        ' is then specified.
        If Forgetting Then
            CalcWHPFirst = False
            Exit Sub
        End If

        ' Erased each pass so the plot's operating point disappears unless this pass computes it
        ' again.
        PresOP.Erase()
        MoleFlowOP.Erase()
        MassFlowOP.Erase()
        IVFlowOP.Erase()

        Dim iFlowType As Short
        ' Read once so every branch below works on the same flow basis even if the setting changes
        ' during the pass.
        iFlowType = FlowTypeEnum.Value

        Dim CalcObjectArray(1) As Object

        ' Re-read so a stream attached or removed since the last pass is seen before CheckInputs
        ' tests for Nothing.
        With hyContainer
            FeedStream = .FindVariable("FeedStream").Variable.Object
            ProdStream = .FindVariable("ProdStream").Variable.Object
        End With

        If CheckInputs() = 0 Then
            Dim FlowSpecified As Boolean
            Dim PressureSpecified As Boolean
            'No get which is specified... ASSUMES Only Mole Flow/Mass Flow or Vol Flow can be specified
            If Not CalcWHPFirst Then
                FlowSpecified = False
                PressureSpecified = False
                Select Case iFlowType
                    Case FTMOLE
                        ' The feed value wins when both streams know the flow; the other stream is
                        ' erased first and then given the same value, so FlowSpecified means a
                        ' flow on either side.
                        If FeedStream.MolarFlow.IsKnown Then
                            ProdStream.MolarFlow.Erase()
                            ProdStream.MolarFlow.Calculate(FeedStream.MolarFlow.Value)
                            FlowSpecified = True
                        ElseIf ProdStream.MolarFlow.IsKnown Then
                            FeedStream.MolarFlow.Erase()
                            FeedStream.MolarFlow.Calculate(ProdStream.MolarFlow.Value)
                            FlowSpecified = True
                        End If
                    Case FTMASS
                        If FeedStream.MassFlow.IsKnown Then
                            ProdStream.MassFlow.Erase()
                            ProdStream.MassFlow.Calculate(FeedStream.MassFlow.Value)
                            FlowSpecified = True
                        ElseIf ProdStream.MassFlow.IsKnown Then
                            FeedStream.MassFlow.Erase()
                            FeedStream.MassFlow.Calculate(ProdStream.MassFlow.Value)
                            FlowSpecified = True
                        End If
                    Case FTIDV
                        If FeedStream.IdealLiquidVolumeFlow.IsKnown Then
                            ProdStream.IdealLiquidVolumeFlow.Erase()
                            ProdStream.IdealLiquidVolumeFlow.Calculate(FeedStream.IdealLiquidVolumeFlow.Value)
                            FlowSpecified = True
                        ElseIf ProdStream.IdealLiquidVolumeFlow.IsKnown Then
                            FeedStream.IdealLiquidVolumeFlow.Erase()
                            FeedStream.IdealLiquidVolumeFlow.Calculate(ProdStream.IdealLiquidVolumeFlow.Value)
                            FlowSpecified = True
                        End If
                End Select
                ' Only the product pressure counts as the pressure specification; the feed
                ' pressure plays no part in choosing the direction.
                If ProdStream.Pressure.IsKnown Then
                    PressureSpecified = True
                End If

                'Determine whether to go FORWARDS (known Pressure) or BACKWARDS
                Errors(2).Current = False
                ' Spec and extrapolation flags are recomputed from scratch on every lookup pass so
                ' stale ones do not linger.
                Errors(3).Current = False
                Errors(6).Current = False
                ' Both unknown gives underspecified, both known gives overspecified; the lookup
                ' runs only when exactly one is known and SetupPQDataArrays found the table
                ' complete with at least two distinct flows.
                If Not FlowSpecified And Not PressureSpecified Then
                    Errors(2).Current = True
                ElseIf FlowSpecified And PressureSpecified Then
                    Errors(3).Current = True
                ElseIf Not Errors(4).Current And Not Errors(5).Current Then
                    Dim myFlowVal(0), myPresVal(0) As Double
                    Dim OPVals(1) As Double
                    ' Preset to the blank marker so a failed interpolation leaves no real number
                    ' behind.
                    myPresVal(0) = HEMPTY
                    If Not FlowSpecified Then
                        '----------------------------------------------------------------------------------------------------------
                        'Calc Forwards
                        Sort(PresVals, FlowVals)
                        ' In this forward branch myFlowVal carries the product pressure as the
                        ' lookup X value, matching the table just sorted by pressure, and
                        ' myPresVal receives the flow.
                        myFlowVal(0) = ProdStream.Pressure.Value
                        ' The plot point uses the stream pressure before the offset is taken off.
                        PresOP.SetBounds(2, 0, 0)
                        OPVals(0) = myFlowVal(0)
                        OPVals(1) = myFlowVal(0)
                        PresOP.Values = OPVals
                        If PressureOffset.IsKnown Then
                            ' Example: product pressure 500 with offset 20 looks up 480 in the
                            ' table, because the table pressures are taken as lying below the
                            ' stream value by the offset.
                            myFlowVal(0) = myFlowVal(0) - PressureOffset.Value
                        End If
                        ' A zero return means the lookup succeeded; anything else is traced and
                        ' the streams keep their flows unset.
                        If modInterpolate.Interpolate(PresVals, FlowVals, myFlowVal, myPresVal) = 0 Then
                            ' Example: a table flow of 10 with multiplier 1.5 gives 15 on the
                            ' streams.
                            If FlowMultiplier.IsKnown Then myPresVal(0) = myPresVal(0) * FlowMultiplier.Value
                            ' All six flow values are erased on both streams so only the selected
                            ' basis is set below and the others are left for HYSYS to derive.
                            FeedStream.MolarFlow.Erase()
                            ProdStream.MolarFlow.Erase()
                            FeedStream.MassFlow.Erase()
                            ProdStream.MassFlow.Erase()
                            FeedStream.IdealLiquidVolumeFlow.Erase()
                            ProdStream.IdealLiquidVolumeFlow.Erase()
                            OPVals(0) = myPresVal(0)
                            OPVals(1) = myPresVal(0)
                            Select Case iFlowType
                                Case FTMOLE
                                    FeedStream.MolarFlow.Calculate(myPresVal(0))
                                    ProdStream.MolarFlow.Calculate(myPresVal(0))
                                    MoleFlowOP.SetBounds(2, 0, 0)
                                    MoleFlowOP.Values = OPVals
                                Case FTMASS
                                    FeedStream.MassFlow.Calculate(myPresVal(0))
                                    ProdStream.MassFlow.Calculate(myPresVal(0))
                                    MassFlowOP.SetBounds(2, 0, 0)
                                    MassFlowOP.Values = OPVals
                                Case FTIDV
                                    FeedStream.IdealLiquidVolumeFlow.Calculate(myPresVal(0))
                                    ProdStream.IdealLiquidVolumeFlow.Calculate(myPresVal(0))
                                    IVFlowOP.SetBounds(2, 0, 0)
                                    IVFlowOP.Values = OPVals
                            End Select
                            ' The range test uses the offset-adjusted pressure against the ends of
                            ' the sorted pressure column; outside it the flows are still written
                            ' but the extrapolation warning is raised instead of SolveComplete.
                            If myFlowVal(0) < PresVals(LBound(PresVals)) Or myFlowVal(0) > PresVals(UBound(PresVals)) Then
                                'Extrapolating
                                Errors(6).Current = True
                            Else
                                hyContainer.SolveComplete()
                            End If
                        Else
                            hyContainer.Trace("Interpolation Error")
                        End If
                        ' Set even when interpolation failed, so this pass is not repeated until a
                        ' forgetting pass.
                        CalcWHPFirst = True
                    ElseIf Not PressureSpecified Then
                        '----------------------------------------------------------------------------------------------------------
                        'Calc Backwards
                        Select Case iFlowType
                            Case FTMOLE
                                ' Feed flow is used when known, otherwise the product flow copied
                                ' earlier.
                                If FeedStream.MolarFlow.IsKnown Then myFlowVal(0) = FeedStream.MolarFlow.Value Else myFlowVal(0) = ProdStream.MolarFlow.Value
                                ' The plot point shows the stream flow before the multiplier is
                                ' divided out.
                                MoleFlowOP.SetBounds(2, 0, 0)
                                OPVals(0) = myFlowVal(0)
                                OPVals(1) = myFlowVal(0)
                                MoleFlowOP.Values = OPVals
                            Case FTMASS
                                If FeedStream.MassFlow.IsKnown Then myFlowVal(0) = FeedStream.MassFlow.Value Else myFlowVal(0) = ProdStream.MassFlow.Value
                                MassFlowOP.SetBounds(2, 0, 0)
                                OPVals(0) = myFlowVal(0)
                                OPVals(1) = myFlowVal(0)
                                MassFlowOP.Values = OPVals
                            Case FTIDV
                                If FeedStream.IdealLiquidVolumeFlow.IsKnown Then myFlowVal(0) = FeedStream.IdealLiquidVolumeFlow.Value Else myFlowVal(0) = ProdStream.IdealLiquidVolumeFlow.Value
                                IVFlowOP.SetBounds(2, 0, 0)
                                OPVals(0) = myFlowVal(0)
                                OPVals(1) = myFlowVal(0)
                                IVFlowOP.Values = OPVals
                        End Select
                        ' Example: stream flow 15 with multiplier 1.5 looks up 10 in the table;
                        ' VariableChanged erases a zero multiplier so this division never uses
                        ' zero.
                        If FlowMultiplier.IsKnown Then myFlowVal(0) = myFlowVal(0) / FlowMultiplier.Value
                        ' Backward lookup needs the flow column ascending as the X values, the
                        ' reverse of the forward sort.
                        Sort(FlowVals, PresVals)
                        If modInterpolate.Interpolate(FlowVals, PresVals, myFlowVal, myPresVal) = 0 Then
                            ProdStream.Pressure.Erase()
                            If PressureOffset.IsKnown Then
                                ' Example: a table pressure of 480 with offset 20 gives a product
                                ' pressure of 500, the inverse of the forward step.
                                myPresVal(0) = myPresVal(0) + PressureOffset.Value
                            End If
                            ProdStream.Pressure.Calculate(myPresVal(0))
                            PresOP.SetBounds(2, 0, 0)
                            ' A negative result is still written to the stream, but the plot point
                            ' is blanked rather than drawn below zero.
                            If myPresVal(0) >= 0 Then
                                OPVals(0) = myPresVal(0)
                                OPVals(1) = myPresVal(0)
                            Else
                                OPVals(0) = HEMPTY
                                OPVals(1) = HEMPTY
                            End If
                            PresOP.Values = OPVals
                            ' Range test is on the flow after dividing by the multiplier, against
                            ' the ends of the sorted flow column.
                            If myFlowVal(0) < FlowVals(LBound(FlowVals)) Or myFlowVal(0) > FlowVals(UBound(FlowVals)) Then
                                Errors(6).Current = True
                            Else
                                hyContainer.SolveComplete()
                            End If
                        Else
                            hyContainer.Trace("Interpolation Error")
                        End If
                        '----------------------------------------------------------------------------------------------------------
                        CalcWHPFirst = True
                    End If
                End If
            End If
            ' The balance runs whenever both streams are attached, including when a spec error was
            ' raised or CalcWHPFirst skipped the lookup.
            CalcObjectArray(0) = FeedStream
            CalcObjectArray(1) = ProdStream
            hyContainer.Balance(HYSYS.BalanceType_enum.btMoleBalance, 1, CalcObjectArray)
        End If

        ' Reached only when no error jumped to the handler, so a pass that completes clears an
        ' earlier unexpected error.
        Errors(8).Current = False

        Exit Sub
ErrorHandler:
        DealwithErrors()
    End Sub

    Public Sub VariableChanged(Variable As HYSYS.InternalVariableWrapper)
        On Error GoTo ErrorHandler
        ' Clearing the flag here lets the next Execute run after a user change, since Execute
        ' exits early while it is set.
        If Errors(8).Current Then Errors(8).Current = False

        Select Case Variable.Tag
            ' Table and display edits reload the working arrays, which rechecks completeness and
            ' redraws the best-fit and offset curves before solving.
            Case "PresDataRF", "MoleFlowDataRF", "MassFlowDataRF", "IVFlowDataRF", "ShowInterpolationLineEnum", "PressureOffset"
                SetupPQDataArrays()
                hyContainer.TriggerSolver()
            Case "FlowMultiplier"
                If FlowMultiplier.IsKnown Then
                    ' A zero multiplier would be a divisor in Execute's backward lookup, so it is
                    ' rejected and erased.
                    If FlowMultiplier.Value = 0 Then
                        hyContainer.Trace("Flow multiplier should not be zero")
                        FlowMultiplier.Erase()
                    End If
                End If
                SetupPQDataArrays()
                hyContainer.TriggerSolver()
            Case "AddRow"
                AddRow()
                SetupPQDataArrays()
                hyContainer.TriggerSolver()
            Case "DeleteRow"
                DeleteRow()
                SetupPQDataArrays()
                hyContainer.TriggerSolver()
            Case "FlowTypeEnum"
                ' Order matters: SwitchFlowType moves the FlowVals loaded under the old type,
                ' SetupPQDataArrays then reloads from the new column, and BuildPlot rebinds the X
                ' axis to the new basis.
                SwitchFlowType()
                SetupPQDataArrays()
                BuildPlot()
                hyContainer.TriggerSolver()
            Case "SortByFlow"
                ' Sorting only reorders the table rows; no solve is triggered because the pairs
                ' are unchanged.
                SortValues(1)
            Case "SortByPres"
                SortValues(2)
            Case "RegressBtn"
                RegressCoeffs()
            Case "GenerateBtn"
                GenerateData()
            Case "PolyDegree"
                If PolyDegree.IsKnown Then
                    ' Out-of-range orders are clamped, so 0 becomes 1 and 12 becomes 10, giving at
                    ' most 11 coefficients.
                    If PolyDegree.Value < 1 Then
                        PolyDegree.Value = 1
                        hyContainer.Trace("Polynomial Order should be at least 1")
                    End If
                    If PolyDegree.Value > 10 Then
                        PolyDegree.Value = 10
                        hyContainer.Trace("Polynomial Order should be less than 10")
                    End If
                Else
                    PolyDegree.Value = 3
                    hyContainer.Trace("Resetting Polynomial Order to default")
                End If
                ' Resizes the coefficient and name arrays to one slot per power, including the
                ' constant term.
                PolyCoeffs.SetBounds(PolyDegree.Value + 1, 0, 0)
                PolyCoeffsName.SetBounds(PolyDegree.Value + 1, 0, 0)
        End Select

        Exit Sub
ErrorHandler:
        DealwithErrors()
    End Sub

    Public Sub StatusQuery(ByRef hyStatus As HYSYS.ObjectStatus)
        Dim X As Short

        ' The ignored state is read from HYSYS on each query rather than stored, so Errors(7)
        ' always matches the current setting.
        If hyContainer.ExtensionInterface.IsIgnored = True Then
            Errors(7).Current = True
        Else
            Errors(7).Current = False
        End If

        ' Every flagged entry is reported with its own level and ID, so several conditions can
        ' show at once.
        For X = LBound(Errors) To UBound(Errors)
            With Errors(X)
                If .Current Then
                    hyStatus.AddStatusCondition(.Level, .ID, .Description)
                End If
            End With
        Next
    End Sub

    Public Sub Terminate()
        ' Uses the same name BuildPlot created the plot under.
        hyContainer.DeletePlot("ThePlot")
        hyExtnPlot = Nothing
        FeedStream = Nothing
        ProdStream = Nothing
        PresDataRF = Nothing
        PresDataBFRF = Nothing
        MoleFlowDataRF = Nothing
        MoleFlowDataBFRF = Nothing
        MassFlowDataRF = Nothing
        MassFlowDataBFRF = Nothing
        IVFlowDataRF = Nothing
        IVFlowDataBFRF = Nothing
        PresOP = Nothing
        MoleFlowOP = Nothing
        MassFlowOP = Nothing
        IVFlowOP = Nothing
        RowTrack = Nothing
        APlot = Nothing
        FlowTypeEnum = Nothing
        ShowInterpolationLineEnum = Nothing
        hyContainer = Nothing
        ' Forces collection after the references are dropped so the released HYSYS objects are
        ' finalized before the call returns.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Private Sub SetupErrorsArray()
        ' Indices 0 to 8 give nine conditions; the IDs assigned below differ from the indices and
        ' are what HYSYS reports.
        ReDim Errors(8)
        With Errors(0)
            .Description = "Feed Stream Required"
            .ID = 1
            .Level = 3
        End With
        With Errors(1)
            .Description = "Product Stream Required"
            .ID = 2
            .Level = 3
        End With
        With Errors(2)
            .Description = "Underspecified - Specify either Flow or Pressure"
            .ID = 3
            .Level = 2
        End With
        With Errors(3)
            .Description = "Overspecified - No Calculations performed"
            .ID = 4
            .Level = 2
        End With
        With Errors(4)
            .Description = "PQ data incomplete"
            .ID = 5
            .Level = 2
        End With
        With Errors(5)
            .Description = "PQ data needs at least 2 different Flow vals"
            .ID = 6
            .Level = 2
        End With
        With Errors(6)
            .Description = "Outside Data range - Extrapolating"
            .ID = 7
            .Level = 2
        End With
        With Errors(7)
            .Description = "Ignored"
            .ID = 50
            .Level = 2
        End With
        With Errors(8)
            .Description = "Unexpected Error - Set by Code"
            .ID = 40
            .Level = 2
        End With
        Dim X As Short
        ' All flags start clear; Initialize and later routines raise them as conditions are found.
        For X = LBound(Errors) To UBound(Errors)
            Errors(X).Current = False
        Next
    End Sub

    Private Sub SortValues(SortBy As Short)
        'SortBy 1 is Flow, 2 is Pressure
        Dim FlowVals() As Double = Nothing
        Dim PresVals() As Double = Nothing

        Select Case FlowTypeEnum.Value
            Case FTMOLE
                ' Read without the blank check, so rows holding the blank marker are sorted as
                ' ordinary numbers and stay paired with their partners.
                GetRFArrayVals(MoleFlowDataRF, FlowVals, False)
            Case FTMASS
                GetRFArrayVals(MassFlowDataRF, FlowVals, False)
            Case FTIDV
                GetRFArrayVals(IVFlowDataRF, FlowVals, False)
        End Select
        GetRFArrayVals(PresDataRF, PresVals, False)
        If SortBy = 1 Then
            Sort(FlowVals, PresVals)
        Else
            Sort(PresVals, FlowVals)
        End If
        ' The pressure column is written back in the same order as the flow column, keeping each
        ' row's pair together.
        PresDataRF.Values = PresVals
        Select Case FlowTypeEnum.Value
            Case FTMOLE
                MoleFlowDataRF.Values = FlowVals
            Case FTMASS
                MassFlowDataRF.Values = FlowVals
            Case FTIDV
                IVFlowDataRF.Values = FlowVals
        End Select
    End Sub

    Private Sub SetupPQDataArrays()
        Dim i, LB, UB, FlowChanges As Short
        Dim tempvals() As Double
        Dim tempval As Double

        Dim BadData As Short = 0
        ' Only the flow column for the current basis is loaded into FlowVals; the other two
        ' columns are ignored.
        Select Case FlowTypeEnum.Value
            Case FTMOLE
                BadData = GetRFArrayVals(MoleFlowDataRF, FlowVals, True)
            Case FTMASS
                BadData = GetRFArrayVals(MassFlowDataRF, FlowVals, True)
            Case FTIDV
                BadData = GetRFArrayVals(IVFlowDataRF, FlowVals, True)
        End Select
        ' BadData is 0 only when both columns have entries and no blank markers; either failure
        ' adds 1.
        BadData = BadData + GetRFArrayVals(PresDataRF, PresVals, True)

        ' Incomplete data erases every best-fit array so the plot shows no line for a half-filled
        ' table.
        If BadData Then
            Errors(4).Current = True
            PresDataBFRF.Erase()
            MoleFlowDataBFRF.Erase()
            MassFlowDataBFRF.Erase()
            IVFlowDataBFRF.Erase()
        Else
            Errors(4).Current = False
        End If

        Errors(5).Current = False
        ' The distinct-flow check runs only on complete data, so Errors(4) and Errors(5) are not
        ' both raised by the same missing rows.
        If BadData = 0 Then
            ' An upper bound below 1 means fewer than two rows, which is too few to interpolate.
            If UBound(FlowVals) < 1 Or UBound(PresVals) < 1 Then
                BadData = 1
            Else
                Sort(FlowVals, PresVals)
                FlowChanges = 0
                ' Counts steps between neighbours after sorting; flows 5, 5, 5 give 0 changes and
                ' raise Errors(5), while 5, 5, 7 give 1 and pass.
                For i = LBound(FlowVals) + 1 To UBound(FlowVals)
                    If FlowVals(i) <> FlowVals(i - 1) Then
                        FlowChanges = FlowChanges + 1
                    End If
                Next i
                If FlowChanges < 1 Then
                    BadData = 1
                End If
            End If

            If BadData Then
                Errors(5).Current = True
                PresDataBFRF.Erase()
                MoleFlowDataBFRF.Erase()
                MassFlowDataBFRF.Erase()
                IVFlowDataBFRF.Erase()
            Else
                Errors(5).Current = False
                ' Any nonzero line setting draws the best-fit line; CalcBestFitLine picks the mode
                ' from the same value.
                If ShowInterpolationLineEnum.Value Then
                    CalcBestFitLine()
                Else
                    PresDataBFRF.Erase()
                    MoleFlowDataBFRF.Erase()
                    MassFlowDataBFRF.Erase()
                    IVFlowDataBFRF.Erase()
                End If
            End If
        End If

        'Generate Curves with Offsets
        If PressureOffset.IsKnown Or FlowMultiplier.IsKnown Then
            ' The offset curve takes its length from the pressure column and the flow curve takes
            ' its own, read straight from the table variables rather than the sorted working
            ' arrays.
            PresOffsetCurve.SetBounds(UBound(PresDataRF.Values) + 1, 0, 0)
            LB = LBound(PresDataRF.Values)
            UB = UBound(PresDataRF.Values)
            tempvals = PresDataRF.Values
            If PressureOffset.IsKnown Then
                tempval = PressureOffset.Value
                For i = LB To UB
                    tempvals(i) = tempvals(i) + tempval
                    ' Shifted pressures are floored at zero: pressures 100 and 50 with offset -60
                    ' give 40 and 0.
                    If tempvals(i) < 0 Then tempvals(i) = 0
                Next
            End If
            PresOffsetCurve.Values = tempvals
            'Flow
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    ' Each flow is scaled by the multiplier; without a known multiplier the curve
                    ' is a plain copy of the column.
                    MoleFlowOffsetCurve.SetBounds(UBound(MoleFlowDataRF.Values) + 1, 0, 0)
                    LB = LBound(MoleFlowDataRF.Values)
                    UB = UBound(MoleFlowDataRF.Values)
                    tempvals = MoleFlowDataRF.Values
                    If FlowMultiplier.IsKnown Then
                        tempval = FlowMultiplier.Value
                        For i = LB To UB
                            tempvals(i) = tempvals(i) * tempval
                        Next
                    End If
                    MoleFlowOffsetCurve.Values = tempvals
                Case FTMASS
                    MassFlowOffsetCurve.SetBounds(UBound(MassFlowDataRF.Values) + 1, 0, 0)
                    LB = LBound(MassFlowDataRF.Values)
                    UB = UBound(MassFlowDataRF.Values)
                    tempvals = MassFlowDataRF.Values
                    If FlowMultiplier.IsKnown Then
                        tempval = FlowMultiplier.Value
                        For i = LB To UB
                            tempvals(i) = tempvals(i) * tempval
                        Next
                    End If
                    MassFlowOffsetCurve.Values = tempvals
                Case FTIDV
                    IVFlowOffsetCurve.SetBounds(UBound(IVFlowDataRF.Values) + 1, 0, 0)
                    LB = LBound(IVFlowDataRF.Values)
                    UB = UBound(IVFlowDataRF.Values)
                    tempvals = IVFlowDataRF.Values
                    If FlowMultiplier.IsKnown Then
                        tempval = FlowMultiplier.Value
                        For i = LB To UB
                            tempvals(i) = tempvals(i) * tempval
                        Next
                    End If
                    IVFlowOffsetCurve.Values = tempvals
            End Select
        Else
            ' With neither adjustment known the curves are cut to a single entry, leaving the
            ' plot's fourth data set effectively empty.
            PresOffsetCurve.SetBounds(1, 0, 0)
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowOffsetCurve.SetBounds(1, 0, 0)
                Case FTMASS
                    MassFlowOffsetCurve.SetBounds(1, 0, 0)
                Case FTIDV
                    IVFlowOffsetCurve.SetBounds(1, 0, 0)
            End Select
        End If
    End Sub

    Private Function CheckInputs() As Short
        Dim AllInputsOK As Boolean = True

        ' Each missing stream raises its own condition so StatusQuery can report both.
        If FeedStream Is Nothing Then
            Errors(0).Current = True
            AllInputsOK = False
        Else
            Errors(0).Current = False
        End If

        If ProdStream Is Nothing Then
            Errors(1).Current = True
            AllInputsOK = False
        Else
            Errors(1).Current = False
        End If

        ' With a stream missing no direction check can run, so the spec and extrapolation flags
        ' from an earlier pass are cleared to avoid reporting stale conditions.
        If Not AllInputsOK Then
            Errors(2).Current = False
            Errors(3).Current = False
            Errors(6).Current = False
        End If

        ' Returns 0 when both streams are attached, and Execute calculates only then.
        If Not AllInputsOK Then
            CheckInputs = 1
        Else
            CheckInputs = 0
        End If
    End Function

    Private Sub AddRow()
        ' Works on whichever flow column the current basis uses; the pressure column is shared by
        ' all three.
        Dim FlowDataRF As HYSYS.InternalRealFlexVariable = Nothing
        Select Case FlowTypeEnum.Value
            Case FTMOLE
                FlowDataRF = MoleFlowDataRF
            Case FTMASS
                FlowDataRF = MassFlowDataRF
            Case FTIDV
                FlowDataRF = IVFlowDataRF
        End Select

        Dim PresArray() As Double = PresDataRF.Values
        Dim FlowArray() As Double = FlowDataRF.Values
        Dim ArraySize As Short = UBound(PresArray)
        ' Converted to Short, so a blank RowTrack arrives here as the blank marker value and is
        ' treated as row 0 below.
        Dim mRowTrack As Short = RowTrack.Value

        If mRowTrack = HEMPTY Then
            mRowTrack = 0
        ElseIf mRowTrack > ArraySize Then
            ' A selection past the last row is pulled back to the last row, so the new row goes at
            ' the end.
            mRowTrack = ArraySize
        End If

        'need to add 1 row IMMEDIATELY after RowTrack
        Dim i As Short
        ' An empty table has upper bound -1 and gets a single first row.
        If ArraySize = -1 Then
            PresDataRF.SetBounds(1, 0, 0)
            FlowDataRF.SetBounds(1, 0, 0)
        ElseIf mRowTrack = ArraySize Then
            ' Inserting after the last row is just an append, done by growing both columns by one.
            PresDataRF.SetBounds(ArraySize + 2, 0, 0)
            FlowDataRF.SetBounds(ArraySize + 2, 0, 0)
        Else
            ' Otherwise both copies grow by one and later rows are shifted up to open a gap.
            ReDim Preserve PresArray(ArraySize + 1)
            ReDim Preserve FlowArray(ArraySize + 1)
            ' Example: rows 0 to 2 with RowTrack 0 move row 2 to 3 and row 1 to 2, then row 1 is
            ' blanked, giving four rows.
            For i = ArraySize To (mRowTrack + 1) Step -1
                PresArray(i + 1) = PresArray(i)
                FlowArray(i + 1) = FlowArray(i)
            Next i
            PresArray(mRowTrack + 1) = HEMPTY
            FlowArray(mRowTrack + 1) = HEMPTY
            PresDataRF.SetBounds(ArraySize + 2, 0, 0)
            FlowDataRF.SetBounds(ArraySize + 2, 0, 0)
            PresDataRF.Values = PresArray
            FlowDataRF.Values = FlowArray
        End If
    End Sub

    ''' <summary>
    ''' Moves the flow values last loaded into the FlowVals field into the column of the newly
    ''' selected flow type and erases the other two, so only one flow column holds data. The numbers
    ''' are copied unchanged, with no conversion between flow bases, and the column length follows
    ''' the pressure column. The working arrays may have been re-sorted since they were loaded, so
    ''' when the table is complete the pressures are written back beside their flows.
    ''' </summary>
    Private Sub SwitchFlowType()
        'This will erase the FlowTypeEnum RF and set current values
        Dim Size As Short = UBound(PresDataRF.Values)

        ' FlowVals still holds the column loaded under the previous flow type, because
        ' VariableChanged calls this before SetupPQDataArrays reloads from the new column.
        Select Case FlowTypeEnum.Value
            Case FTMOLE
                MoleFlowDataRF.SetBounds(Size + 1, 0, 0)
                MoleFlowDataRF.Values = FlowVals
                MassFlowDataRF.Erase()
                IVFlowDataRF.Erase()
            Case FTMASS
                MoleFlowDataRF.Erase()
                MassFlowDataRF.SetBounds(Size + 1, 0, 0)
                MassFlowDataRF.Values = FlowVals
                IVFlowDataRF.Erase()
            Case FTIDV
                MoleFlowDataRF.Erase()
                MassFlowDataRF.Erase()
                IVFlowDataRF.SetBounds(Size + 1, 0, 0)
                IVFlowDataRF.Values = FlowVals
        End Select
        If Not Errors(4).Current Then PresDataRF.Values = PresVals
    End Sub

    ''' <summary>
    ''' Copies an RF variable into RFVals, resized to the same length. Returns 1 when the variable
    ''' has no entries or, with CheckForEmpty set, when any entry is the -32767 blank marker;
    ''' blanks are copied too. With no entries RFVals is left as it was.
    ''' </summary>
    Private Function GetRFArrayVals(ByRef RFVar As HYSYS.InternalRealFlexVariable,
                                      ByRef RFVals() As Double, CheckForEmpty As Boolean) As Short
        Dim Incomplete As Short = 0
        ' The values are read once into a local array so the loop does not query the variable per
        ' entry.
        Dim Vals() As Double = RFVar.Values
        Dim X As Short

        Dim UB As Short = UBound(Vals)

        If UB = -1 Then
            Incomplete = 1
        Else
            ' ReDim replaces whatever array the caller passed, so the result always has exactly
            ' the variable's length.
            ReDim RFVals(UB)
            For X = 0 To UB
                ' The scan continues after a blank is found so the full column is still copied.
                If CheckForEmpty And Vals(X) = HEMPTY Then
                    Incomplete = 1
                End If
                RFVals(X) = Vals(X)
            Next X
        End If
        GetRFArrayVals = Incomplete
    End Function

    Private Sub DeleteRow()
        Dim FlowDataRF As HYSYS.InternalRealFlexVariable = Nothing
        Select Case FlowTypeEnum.Value
            Case FTMOLE
                FlowDataRF = MoleFlowDataRF
            Case FTMASS
                FlowDataRF = MassFlowDataRF
            Case FTIDV
                FlowDataRF = IVFlowDataRF
        End Select

        ' Like AddRow, only the current flow column and the shared pressure column are edited.
        Dim PresArray() As Double = PresDataRF.Values
        Dim FlowArray() As Double = FlowDataRF.Values
        Dim ArraySize As Short = UBound(PresArray)
        Dim mRowTrack As Short = RowTrack.Value

        Dim i As Short
        ' With one row or none the table is emptied, since removing the only row leaves nothing.
        If ArraySize <= 0 Then
            PresDataRF.SetBounds(0, 0, 0)
            FlowDataRF.SetBounds(0, 0, 0)
            'arrays left with ubound = -1
        Else
            ' Rows after RowTrack move down one place; example: four rows with RowTrack 1 copy row
            ' 2 to 1 and row 3 to 2, then the last row is trimmed.
            For i = 1 To ArraySize
                If i > mRowTrack Then
                    PresArray(i - 1) = PresArray(i)
                    FlowArray(i - 1) = FlowArray(i)
                End If
            Next i
            ' Dropping the top entry completes the removal after the shift.
            ReDim Preserve PresArray(ArraySize - 1)
            ReDim Preserve FlowArray(ArraySize - 1)
            PresDataRF.SetBounds(ArraySize, 0, 0)
            FlowDataRF.SetBounds(ArraySize, 0, 0)
            PresDataRF.Values = PresArray
            FlowDataRF.Values = FlowArray
        End If
    End Sub

    Private Sub BuildPlot()
        ' The plot is created once; later calls, such as after a flow type change, clear its data
        ' sets and rebuild them on the same plot.
        If hyExtnPlot Is Nothing Then
            hyContainer.BuildPlot2("ThePlot", hyExtnPlot, HYSYS.HPlotType_enum.hptTwoDimensionalPlot)
        Else
            hyExtnPlot.DestroyAllDataSets()
        End If
        ' BuildPlot2 may leave the reference as Nothing, in which case the plot is skipped
        ' entirely.
        If Not hyExtnPlot Is Nothing Then
            ' Same name Terminate passes to DeletePlot.
            APlot.Value = "ThePlot"
            With hyExtnPlot
                .CursorStyle = "ManRouteNew"
                .UseCursorStyle(True)
                .TitleData = "PQ Data"
                .TitleBackgroundVisible = False
                .TitleBorderVisible = False
                .SetTitleBase(440, 15)
                .SetAxisLabelData(HYSYS.HAxisType_enum.hatYAxis, "Pressure")
                .SetAxisLabelVisible(HYSYS.HAxisType_enum.hatXAxis, True)
                .SetAxisLabelVisible(HYSYS.HAxisType_enum.hatYAxis, True)
                .SetAxisFormat(HYSYS.HAxisType_enum.hatXAxis, "%4.1f")
                .SetAxisFormat(HYSYS.HAxisType_enum.hatYAxis, "%4.1f")
                .LegendDirection = HYSYS.HDirectionTypeEnum_enum.hdteVertical
                .SetLegendBase(50, 300)
                .LegendBackgroundVisible = False
                .LegendDynamicAlignment = True
                'Setup Original Data
                .CreateXYDataSet(1, "Data")
                ' Pressure is the Y value of every data set; the X values depend on the flow basis
                ' and are bound further down.
                .SetDataSetYData(1, PresDataRF)
                .SetDataSetColour(1, "Red")
                .SetDataSetLineStyle(1, HYSYS.HLineStyles_enum.hlsLineSolid)
                .SetDataSetSymbol(1, HYSYS.HPointSymbols_enum.hpsSquare)
                'Setup Interpolated Points
                .CreateXYDataSet(2, "Interpolated Points")
                ' Draws the dense best-fit arrays as a line without point symbols.
                .SetDataSetYData(2, PresDataBFRF)
                .SetDataSetColour(2, "Blue")
                .SetDataSetLineStyle(2, HYSYS.HLineStyles_enum.hlsLineSolid)
                .SetDataSetSymbol(2, HYSYS.HPointSymbols_enum.hpsCross)
                .SetDataSetPointSymbolShow(2, False)
                'Setup Operating Point
                .CreateXYDataSet(3, "Operating Point")
                .SetDataSetColour(3, "Red")
                .SetDataSetSymbol(3, HYSYS.HPointSymbols_enum.hpsSolidSquare)
                ' Draws the two-entry operating point arrays Execute fills.
                .SetDataSetYData(3, PresOP)
                'Setup Curve After Offsets & Multiplier
                .CreateXYDataSet(4, "Curve with Offset & Multiplier")
                ' Draws the curve built from the table with the offset and multiplier applied.
                .SetDataSetYData(4, PresOffsetCurve)
                .SetDataSetColour(4, "Green")
                .SetDataSetLineStyle(4, HYSYS.HLineStyles_enum.hlsLineSolid)
                .SetDataSetSymbol(4, HYSYS.HPointSymbols_enum.hpsCross)
                .SetDataSetPointSymbolShow(4, False)
                'Setup Correct Flow Rate Values
                Select Case FlowTypeEnum.Value
                    ' Each basis binds its own four flow arrays as X, so a change of FlowTypeEnum
                    ' needs this routine rerun.
                    Case FTMOLE
                        .SetAxisLabelData(HYSYS.HAxisType_enum.hatXAxis, "Mole Flow")
                        .SetDataSetXData(1, MoleFlowDataRF)
                        .SetDataSetXData(2, MoleFlowDataBFRF)
                        .SetDataSetXData(3, MoleFlowOP)
                        .SetDataSetXData(4, MoleFlowOffsetCurve)
                    Case FTMASS
                        .SetAxisLabelData(HYSYS.HAxisType_enum.hatXAxis, "Mass Flow")
                        .SetDataSetXData(1, MassFlowDataRF)
                        .SetDataSetXData(2, MassFlowDataBFRF)
                        .SetDataSetXData(3, MassFlowOP)
                        .SetDataSetXData(4, MassFlowOffsetCurve)
                    Case FTIDV
                        .SetAxisLabelData(HYSYS.HAxisType_enum.hatXAxis, "Liquid Volume Flow")
                        .SetDataSetXData(1, IVFlowDataRF)
                        .SetDataSetXData(2, IVFlowDataBFRF)
                        .SetDataSetXData(3, IVFlowOP)
                        .SetDataSetXData(4, IVFlowOffsetCurve)
                End Select
            End With
        End If
    End Sub

    Private Sub CalcBestFitLine()
        ' Called only from SetupPQDataArrays after the working arrays are complete, sorted by flow
        ' and hold at least two distinct flows.
        Dim ShowInterpolationLineType As Short = ShowInterpolationLineEnum.Value
        ' And binds tighter than Or, so this sorts by pressure for mode 2, or for mode 3 when
        ' RegressType is 1, the two cases whose grid runs over pressure.
        If ShowInterpolationLineType = 2 Or ShowInterpolationLineType = 3 And RegressType.Value = 1 Then
            Sort(PresVals, FlowVals)
        End If

        Dim LB, UB, num As Integer
        LB = LBound(FlowVals)
        UB = UBound(FlowVals)
        ' Five points per table row: a four-row table gives 20 points.
        num = ((UB - LB) + 1) * 5

        Dim iLine As Integer
        Dim MinVal, MaxVal, StepSize As Double
        Dim NewFlowVals(num - 1) As Double
        Dim NewPresVals(num - 1) As Double

        ' Mode 1, and mode 3 with RegressType 0, lay the grid over flow; every other case lays it
        ' over pressure.
        If ShowInterpolationLineType = 1 Or ShowInterpolationLineType = 3 And RegressType.Value = 0 Then
            MinVal = FlowVals(LB)
            MaxVal = FlowVals(UB)
        Else
            MinVal = PresVals(LB)
            MaxVal = PresVals(UB)
        End If
        ' Example: flows from 10 to 48 over 20 points give a step of 38 / 19 = 2, so the grid runs
        ' 10, 12, up to 48.
        StepSize = (MaxVal - MinVal) / (num - 1)
        If ShowInterpolationLineType = 1 Or ShowInterpolationLineType = 3 And RegressType.Value = 0 Then
            For iLine = 0 To num - 1
                NewFlowVals(iLine) = MinVal + (iLine * StepSize)
            Next
        Else
            For iLine = 0 To num - 1
                NewPresVals(iLine) = MinVal + (iLine * StepSize)
            Next
        End If

        ' All bases are erased so only the column for the current flow type is filled below.
        PresDataBFRF.Erase()
        MoleFlowDataBFRF.Erase()
        MassFlowDataBFRF.Erase()
        IVFlowDataBFRF.Erase()

        Dim InterpResult As Short
        ' Mode 1 interpolates pressures at the grid flows; mode 2 swaps the roles and interpolates
        ' flows at the grid pressures.
        If ShowInterpolationLineType = 1 Then
            InterpResult = modInterpolate.Interpolate(FlowVals, PresVals, NewFlowVals, NewPresVals) 'Returns nonzero if there are fewer than two distinct X
        ElseIf ShowInterpolationLineType = 2 Then
            InterpResult = modInterpolate.Interpolate(PresVals, FlowVals, NewPresVals, NewFlowVals)
        Else
            'ShowInterp = 3, so either probit or polynomial
            Dim iPt, iOrd As Integer
            Dim myPoint, myFlow As Double
            ' Evaluates the sum of PolyCoeffs(i) times flow to the power i at each grid flow,
            ' flooring the pressure at zero as GenerateData does.
            If RegressType.Value = 0 Then
                'PROBIT
                For iPt = 0 To num - 1
                    'Cycle through points
                    myFlow = NewFlowVals(iPt)
                    'Calculate Polynomial about myFlow
                    myPoint = 0
                    ' Runs from power 0 to PolyDegree, so PolyCoeffs must already hold PolyDegree
                    ' + 1 entries, which VariableChanged and Initialize keep.
                    For iOrd = 0 To PolyDegree.Value
                        myPoint = myPoint + PolyCoeffs.Values(iOrd) * Math.Pow(myFlow, iOrd)
                    Next
                    'Set myPoint to Pressure Vals(iPt)
                    If myPoint >= 0 Then
                        NewPresVals(iPt) = myPoint
                    Else
                        NewPresVals(iPt) = 0
                    End If
                Next
            Else
                'POLYNOMIAL
                For iPt = 0 To num - 1
                    'Cycle through points
                    myPoint = NewPresVals(iPt)
                    'Calculate Polynomial about myPoint
                    myFlow = 0
                    ' Here the polynomial gives flow from pressure and the result is not floored.
                    For iOrd = 0 To PolyDegree.Value
                        myFlow = myFlow + PolyCoeffs.Values(iOrd) * Math.Pow(myPoint, iOrd)
                    Next
                    'Set myFlow to Flow Vals(iPt)
                    NewFlowVals(iPt) = myFlow
                Next
            End If
            ' Polynomial evaluation has no failure code, so the result is always stored.
            InterpResult = 0
        End If
        ' Only a successful result replaces the erased arrays; on failure the line stays empty and
        ' a trace is written.
        If InterpResult = 0 Then
            PresDataBFRF.SetBounds(num, 0, 0)
            PresDataBFRF.Values = NewPresVals
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowDataBFRF.SetBounds(num, 0, 0)
                    MoleFlowDataBFRF.Values = NewFlowVals
                Case FTMASS
                    MassFlowDataBFRF.SetBounds(num, 0, 0)
                    MassFlowDataBFRF.Values = NewFlowVals
                Case FTIDV
                    IVFlowDataBFRF.SetBounds(num, 0, 0)
                    IVFlowDataBFRF.Values = NewFlowVals
            End Select
        Else
            hyContainer.Trace("Interpolation Error")
        End If

        ' Restores flow order after a pressure sort, so the working arrays leave this routine in
        ' the order SetupPQDataArrays set.
        If ShowInterpolationLineType = 2 Or ShowInterpolationLineType = 3 And RegressType.Value = 1 Then
            Sort(FlowVals, PresVals)
        End If

    End Sub

    ''' <summary>
    ''' Sorts KeyArray ascending and makes the same swap in OtherArray so pairs stay together;
    ''' example: keys 3, 1, 2 with others a, b, c end as keys 1, 2, 3 with others b, c, a.
    ''' </summary>
    Private Sub Sort(ByRef KeyArray() As Double, ByRef OtherArray() As Double)
        Dim M, N As Short
        Dim Temp As Double

        For M = LBound(KeyArray) To UBound(KeyArray) - 1
            For N = M + 1 To UBound(KeyArray)
                ' Strict less-than means equal keys are never swapped with each other.
                If KeyArray(N) < KeyArray(M) Then
                    Temp = KeyArray(N)
                    KeyArray(N) = KeyArray(M)
                    KeyArray(M) = Temp
                    Temp = OtherArray(N)
                    OtherArray(N) = OtherArray(M)
                    OtherArray(M) = Temp
                End If
            Next N
        Next M
    End Sub

    Private Sub DealwithErrors()
        ' The description is rewritten with the current Err number and text, so StatusQuery shows
        ' the latest failure until the flag is cleared.
        Errors(8).Current = True
        Errors(8).Description = "Unanticipated Error has occured. Error No: " &
                                    Err.Number & ", Description: " & Err.Description
    End Sub

    Private Sub GenerateData()
        Dim RowX, LB, UB As Short
        Dim tempPresVals() As Double
        Dim tempvals() As Double = Nothing
        Dim FlowVal, Range, minRange, thePressure As Double
        Dim PolyX As Short

        ' RegressType 0 samples the polynomial over the flow range to get pressures; RegressType 1
        ' samples it over the pressure range to get flows.
        If RegressType.Value = 0 Then
            'Need to perform PROBIT Regression
            LB = LBound(PresDataRF.Values)
            UB = UBound(PresDataRF.Values)
            'Determine Max and Min Values
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    tempvals = MoleFlowDataRF.Values
                Case FTMASS
                    tempvals = MassFlowDataRF.Values
                Case FTIDV
                    tempvals = IVFlowDataRF.Values
            End Select
            ' Walking down from the last row leaves Range and minRange both set from the
            ' lowest-index non-blank flow, seeding the search below.
            For RowX = UB To 0 Step -1
                If tempvals(RowX) <> HEMPTY Then
                    Range = tempvals(RowX)
                    minRange = tempvals(RowX)
                End If
            Next
            ' Widens the seed to the largest and smallest non-blank flows; blank rows are skipped.
            For RowX = 1 To UB
                If tempvals(RowX) <> HEMPTY Then
                    If tempvals(RowX) > Range Then
                        Range = tempvals(RowX)
                    End If
                    If tempvals(RowX) < minRange Then
                        minRange = tempvals(RowX)
                    End If
                End If
            Next
            LB = 0
            UB = 25     '25 values total
            ' The old rows are replaced by a fresh table, and the arrays are read back after
            ' resizing so they have the new length.
            PresDataRF.SetBounds(UB, 0, 0)
            tempPresVals = PresDataRF.Values
            'Now Set Temp Vals.
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = MoleFlowDataRF.Values    'Should have Flow Vals in before
                Case FTMASS
                    MassFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = MassFlowDataRF.Values    'Should have Flow Vals in before
                Case FTIDV
                    IVFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = IVFlowDataRF.Values    'Should have Flow Vals in before
            End Select
            For RowX = LB To UB - 1
                ' Evenly spaced flows include both ends: from 10 to 58 over 25 rows the step is 48
                ' / 24 = 2, giving 10, 12, up to 58.
                FlowVal = minRange + RowX * (Range - minRange) / (UB - 1)
                tempvals(RowX) = FlowVal
                thePressure = 0
                For PolyX = 0 To PolyDegree.Value
                    thePressure = thePressure + PolyCoeffs.Values(PolyX) * Math.Pow(FlowVal, PolyX)
                Next PolyX
                ' Negative polynomial results are stored as zero pressure, matching the floor in
                ' CalcBestFitLine.
                If thePressure >= 0 Then
                    tempPresVals(RowX) = thePressure
                Else
                    tempPresVals(RowX) = 0
                End If
            Next RowX
            PresDataRF.Values = tempPresVals
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowDataRF.Values = tempvals
                Case FTMASS
                    MassFlowDataRF.Values = tempvals
                Case FTIDV
                    IVFlowDataRF.Values = tempvals
            End Select
        Else
            'Need to perform POLYNOMIAL Regression
            LB = LBound(PresDataRF.Values)
            UB = UBound(PresDataRF.Values)
            tempPresVals = PresDataRF.Values
            ' Same seeding and range search as above, but over the pressure column.
            For RowX = UB To 0 Step -1
                If tempPresVals(RowX) <> HEMPTY Then
                    Range = tempPresVals(RowX)
                    minRange = tempPresVals(RowX)
                End If
            Next
            For RowX = 1 To UB
                If tempPresVals(RowX) <> HEMPTY Then
                    If tempPresVals(RowX) > Range Then
                        Range = tempPresVals(RowX)
                    End If
                    If tempPresVals(RowX) < minRange Then
                        minRange = tempPresVals(RowX)
                    End If
                End If
            Next
            LB = 0
            UB = 25     '25 values total
            PresDataRF.SetBounds(UB, 0, 0)
            tempPresVals = PresDataRF.Values
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = MoleFlowDataRF.Values   'Should have Flow Vals in before
                Case FTMASS
                    MassFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = MassFlowDataRF.Values   'Should have Flow Vals in before
                Case FTIDV
                    IVFlowDataRF.SetBounds(UB, 0, 0)
                    tempvals = IVFlowDataRF.Values   'Should have Flow Vals in before
            End Select
            For RowX = LB To UB - 1
                ' Pressures are spaced evenly from the smallest to the largest, and the polynomial
                ' gives each row's flow without any floor.
                thePressure = minRange + RowX * (Range - minRange) / (UB - 1)
                tempPresVals(RowX) = thePressure
                FlowVal = 0
                For PolyX = 0 To PolyDegree.Value
                    FlowVal = FlowVal + PolyCoeffs.Values(PolyX) * Math.Pow(thePressure, PolyX)
                Next PolyX
                tempvals(RowX) = FlowVal
            Next RowX
            PresDataRF.Values = tempPresVals
            Select Case FlowTypeEnum.Value
                Case FTMOLE
                    MoleFlowDataRF.Values = tempvals
                Case FTMASS
                    MassFlowDataRF.Values = tempvals
                Case FTIDV
                    IVFlowDataRF.Values = tempvals
            End Select
        End If

        ' Reloads the working arrays from the new table so completeness checks and curves reflect
        ' it before the solver runs.
        SetupPQDataArrays()

        hyContainer.TriggerSolver()
    End Sub
End Class
