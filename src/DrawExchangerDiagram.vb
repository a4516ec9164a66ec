Option Explicit On

Imports DORLAZADrawUtils

''' <summary>
''' InOut of the header and distributor routines: 1 inlet, 2 outlet.
''' </summary>
Public Enum FlowStream
    eShellInlet = 1
    eShellOutlet = 2
End Enum

''' <summary>
''' OutputUnits 2 labels the dimensions in inches.
''' </summary>
Public Enum eUnitOfMeasurement
    eInch = 2
End Enum

Public Enum CrossflowDirection
    eUpDown = 1
    eLeftToRight = 2
    eDownUp = 3
    eRightToLeft = 4
End Enum

''' <summary>
''' The side codes of the distributor setters: 10 puts the header on both sides.
''' </summary>
Public Enum eHeaderSide
    eSide0 = 0
    eBothSides = 10
End Enum

''' <summary>
''' An unset mode (0) draws the ordinary exchanger; OperatingMode draws the crossflow passes.
''' </summary>
Public Enum CalculationMode
    OperatingMode = 1
End Enum

Partial Friend Module DrawExchanger

    ''' <summary>
    ''' Readies the module state from Diagram and draws the exchanger, whole (m_Layer 0) or with
    ''' layer type m_Layer highlighted. With sFileName empty it draws on the screen and returns 0;
    ''' otherwise it draws into the file sFileName and returns the file's handle. Until the exchanger
    ''' has a width and a length it draws nothing and returns 0.
    ''' </summary>
    Public Function DrawExchangerDiagram(ByRef Drawing As EDRDraw, ByRef sFileName As String, ByRef Diagram As PlateFinExchangerDiagram, ByRef m_Layer As Short, ByRef gLeft As Single, ByRef gTop As Single, ByRef gXSize As Single, ByRef gYSize As Single) As Integer
        Dim iScan As Short
        eps = 0.00001
        With Diagram
            fExWidth = .EffectiveWidth + 2 * .SideBarWidth
            fExDepth = .ExchangerDepth
            fStartExLength = 0
            fExLength = .EffectiveLength + 2 * .StartOfEffLength
            fSpacingBetweenPasses = 0
            fTotalPasses = 0
            If .CalculationMode = CalculationMode.OperatingMode Then
                ' The passes stack from the start of the effective length, the length they leave
                ' shared out between them, with a side bar at each end.
                For iScan = 1 To .NumberOfCrossflowPasses
                    fTotalPasses = fTotalPasses + .PassLength(iScan)
                Next iScan
                If .NumberOfCrossflowPasses > 1 And .EffectiveLength > fTotalPasses Then
                    fSpacingBetweenPasses = (.EffectiveLength - fTotalPasses) / (.NumberOfCrossflowPasses - 1)
                End If
                fTotalPasses = fTotalPasses + (.NumberOfCrossflowPasses - 1) * fSpacingBetweenPasses
                fStartExLength = .StartOfEffLength - .SideBarWidth
                If .EffectiveLength < 0.00001 Then
                    fExLength = fTotalPasses + 2 * .SideBarWidth
                Else
                    fExLength = .EffectiveLength + 2 * .SideBarWidth
                End If
            End If
            If fExWidth < eps Or fExLength < eps Then Return 0

            NewPen = Drawing.StockObjectSelect(BLACK_PEN)
            BlackBrush = Drawing.StockObjectSelect(BLACK_BRUSH)
            WhiteBrush = Drawing.StockObjectSelect(WHITE_BRUSH)
            AnyFont = Drawing.StockObjectSelect(SYSTEM_FONT)

            Array.Clear(DrawStream, 0, DrawStream.Length)
            For iScan = 1 To .NumberOfStreams
                DrawStream(iScan) = True
                If .InletTemperature(iScan) > .OutletTemperature(iScan) Then
                    iHot(iScan) = 1
                ElseIf .InletTemperature(iScan) < .OutletTemperature(iScan) Then
                    iHot(iScan) = 0
                Else
                    iHot(iScan) = 2
                End If
            Next iScan
            ' DrawLayer(0) stays False, so the effective-area and pass boxes are drawn.
            Array.Clear(DrawLayer, 0, DrawLayer.Length)
            For iScan = 1 To .NumberOfLayerTypes
                DrawLayer(iScan) = True
            Next iScan
        End With

        If sFileName = vbNullString Then
            sb_DrawCompactExchanger(Drawing, Diagram, m_Layer, gLeft, gTop, gXSize, gYSize)
            Return 0
        End If
        Drawing.OpenFile(sFileName)
        sb_DrawCompactExchanger(Drawing, Diagram, m_Layer, gLeft, gTop, gXSize, gYSize)
        Return Drawing.CloseFile()
    End Function

    ''' <summary>
    ''' Draws the distributors, headers, nozzles and arrows of the elements of layer type n whose
    ''' stream is flagged in DrawStream. F is an element's far end from end A and FL its axial
    ''' length. Fins, end bars and the other crossflow elements have nothing of their own to draw.
    ''' </summary>
    Private Sub sb_DrawLayer(ByRef Drawing As EDRDraw, ByRef Diagram As PlateFinExchangerDiagram, ByRef n As Short, ByRef bSelected As Boolean)
        Dim m, iElement, iStre, iType, iSide, InOut, iFlow As Short
        Dim A, B, F, FL, FDist, FHead As Single
        Dim passLength, distanceToPassStart As Double
        Dim ReDist, Intermediate As Boolean
        With Diagram
            For m = 0 To .LayerNumberOfElements(n) - 1
                iElement = .LayerElementType(n, m)
                iStre = .LayerElementIdentifier(n, m)
                ReDist = False
                Intermediate = False
                Select Case iElement
                    Case eLayerElement.eInletDistributor, eLayerElement.eInletXFlow
                        InOut = FlowStream.eShellInlet
                        iSide = .InletDistributorPos(iStre)
                        iType = .InletDistributorType(iStre, iSide)
                        A = .InletDimensionA(iStre)
                        B = .InletDimensionB(iStre)
                    Case eLayerElement.eOutletDistributor, eLayerElement.eOutletXFlow, eLayerElement.eDrawOffDistributor
                        InOut = FlowStream.eShellOutlet
                        iSide = .OutletDistributorPos(iStre)
                        iType = .OutletDistributorType(iStre, iSide)
                        A = .OutletDimensionA(iStre)
                        B = .OutletDimensionB(iStre)
                    Case eLayerElement.eInRedistributor, eLayerElement.eOutRedistributor
                        InOut = FlowStream.eShellInlet
                        If iElement = eLayerElement.eOutRedistributor Then InOut = FlowStream.eShellOutlet
                        iSide = .RedistributorHeaderSide(iStre)
                        iType = .RedistributorType(iStre, iSide)
                        A = .ReDistributorLengthA(iStre)
                        B = .ReDistributorLengthB(iStre)
                        ReDist = True
                    Case eLayerElement.eInletIntermediateDistributor, eLayerElement.eOutletIntermediateDistributor
                        InOut = FlowStream.eShellInlet
                        If iElement = eLayerElement.eOutletIntermediateDistributor Then InOut = FlowStream.eShellOutlet
                        iType = .IntermediateDistributorType(iStre, 0)
                        ' The setter keeps no side: it folds -1 into the sign and 10 into + 10.
                        iSide = Math.Sign(iType)
                        If iType > 10 Then iSide = eHeaderSide.eBothSides
                        A = .IntermediateDistributorLengthA(iStre)
                        B = .IntermediateDistributorLengthB(iStre)
                        Intermediate = True
                    Case Else
                        Continue For
                End Select
                If Not DrawStream(iStre) Then Continue For

                F = .LayerElementDistance(n, m)
                FL = .LayerElementAxialLength(n, m)
                iFlow = Diagram(iStre)

                If .CalculationMode = CalculationMode.OperatingMode Then
                    ' The crossflow headers measure from the start of the effective length and
                    ' follow CrossflowDirection and the passes.
                    F = .StartOfEffLength
                    Select Case iElement
                        Case eLayerElement.eInletDistributor, eLayerElement.eOutletDistributor, eLayerElement.eInletXFlow, eLayerElement.eOutletXFlow
                            sb_CompactHeader(Drawing, Diagram, iStre, iType, iSide, InOut, fExLength, fExWidth, fExDepth, A, B, F, FL, iFlow, ReDist, Intermediate)
                    End Select
                    Continue For
                End If

                If iElement = eLayerElement.eInletXFlow Or iElement = eLayerElement.eOutletXFlow Then
                    ' The element spans its crossflow pass, which ends distanceToPassStart from
                    ' end A.
                    GetPassLength(InOut = FlowStream.eShellInlet, iStre, m, n, Diagram, passLength, distanceToPassStart)
                    A = passLength
                    FL = passLength
                    F = distanceToPassStart
                End If

                ' sb_CompactDistributor draws the side outline (types 4 to 7) of a redistributor, or
                ' of an element away from the end where its stream comes in, from F - FL and turned
                ' end for end, so the header of types 5 and 7 goes to its top. For a redistributor
                ' flowing +1 both routines measure from the other end of the outline.
                FDist = F
                FHead = F
                Select Case Math.Abs(iType) Mod 10
                    Case 4 To 7
                        If ReDist And iFlow = 1 Then
                            FDist = F + A
                            FHead = F - FL
                        ElseIf ReDist Or Not ((iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet)) Then
                            FHead = F - FL + A
                            If iType Mod 2 <> 0 Then FHead = FHead + A - B
                        End If
                End Select
                sb_CompactDistributor(Drawing, iStre, iType, InOut, fExLength, fExWidth, 0, A, B, FDist, FL, iFlow, ReDist)
                sb_CompactHeader(Drawing, Diagram, iStre, iType, iSide, InOut, fExLength, fExWidth, fExDepth, A, B, FHead, FL, iFlow, ReDist, Intermediate)
            Next m
        End With
    End Sub

End Module
