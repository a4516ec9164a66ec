Option Explicit On

Imports DORLAZADrawUtils

Partial Friend Module DrawExchanger

    ''' <summary>
    ''' Largest distance a header reaches beyond the core ends (length) or beyond its sides (width),
    ''' found as a running maximum over all streams in sb_DrawCompactExchanger; header and arrow
    ''' placement later offsets arrows by these so they sit outside the headers.
    ''' </summary>
    Private fAddToLength As Single
    Private fAddToWidth As Single
    ''' <summary>
    ''' Margins derived from g1 in sb_DrawCompactExchanger as g1/20, g1/8 and g1/4, so arrows,
    ''' stream numbers and dimension lines all scale with the view rather than with fixed sizes.
    ''' </summary>
    Private fAddForArrow As Single
    Private fAddForNumber As Single
    Private fAddForDimension As Single
    ''' <summary>
    ''' Core width, length and depth of the exchanger; every placement here is relative to them,
    ''' with x centred on 0 and the core running in y from fStartExLength to fStartExLength +
    ''' fExLength.
    ''' </summary>
    Private fExWidth As Single
    Private fExLength As Single
    Private fExDepth As Single
    Private fStartExLength As Single
    ''' <summary>
    ''' Gap added after each crossflow pass when pass positions are summed; fTotalPasses stands in
    ''' for the core length when EffectiveLength is effectively zero in the crossflow header code.
    ''' </summary>
    Private fSpacingBetweenPasses As Single
    Private fTotalPasses As Single
    ''' <summary>
    ''' Width of the mapped view, X2 - X1; arrow sizes (XSize/40 long, XSize/100 wide) and font
    ''' heights (XSize/30, XSize/40) are fractions of it so they stay in proportion at any scale.
    ''' </summary>
    Private XSize As Single
    ''' <summary>
    ''' Threshold below which EffectiveWidth or EffectiveLength is treated as absent, so no
    ''' dimension or effective-length box is drawn for it.
    ''' </summary>
    Private eps As Single

    ''' <summary>
    ''' Extent of the mapped view shared by all routines. Y1 is the top and Y2 the bottom, so title
    ''' text is placed from Y2 upward and dimension lines from Y1 downward; sb_CompactDistributor
    ''' declares locals with the same Y names that hide these.
    ''' </summary>
    Dim Y1, X1, X2, Y2 As Single
    Dim ifExDepth As Boolean

    ''' <summary>
    ''' Base pen selected once per drawing; every helper that creates a temporary pen selects NewPen
    ''' again before deleting its own, so the deleted pen is never the one selected.
    ''' </summary>
    Private NewPen As Integer
    ''' <summary>
    ''' Font handles created by Charsize for each drawing and deleted at the end of
    ''' sb_DrawCompactExchanger; hfont90 is rotated for vertical dimension labels.
    ''' </summary>
    Private hfont40, hfont30, hfont90 As Integer

    ''' <summary>
    ''' DXF layer index assigned before the dimension-line polygons are written in DXF output.
    ''' </summary>
    Private Const DXF_dimension_layer As Short = 8

    ''' <summary>
    ''' The element types that LayerElementType holds.
    ''' </summary>
    Private Enum eLayerElement
        ''' <summary>
        ''' Codes compared against LayerElementType; CheckDimensions and GetPassLengthMultiPass act
        ''' only on eFinXFlow, eMultiPassXFlow and eNumberPassesXFlow.
        ''' </summary>
        eInletDistributor = 1
        eOutletDistributor = 2
        eMainFin = 3
        eEndBar = 4
        eOutRedistributor = 5
        eInRedistributor = 6
        eDrawOffDistributor = 7
        eInletIntermediateDistributor = 8
        eOutletIntermediateDistributor = 9
        eHardwayFin = 10
        eInletXFlow = 11
        eOutletXFlow = 12
        eFinXFlow = 13
        eMultiPassXFlow = 14
        eNumberPassesXFlow = 15
        eUnspecified = 16
    End Enum
    ''' <summary>
    ''' Colour values filled by QBColor in sb_DrawCompactExchanger before each drawing pass; the hot
    ''' or cold pair is chosen per stream from iHot.
    ''' </summary>
    Dim iColHotArrow As Integer
    Dim iColColdArrow As Integer
    Dim iColHotDist As Integer
    Dim iColColdDist As Integer


    ''' <summary>
    ''' iGreyOut is the colour used for any stream whose iHot is neither 1 nor 0, and for the faded
    ''' base when a single layer is highlighted.
    ''' </summary>
    Dim iColDistributor As Integer
    Dim iColExchanger As Integer
    Dim iColNozzle As Integer
    Dim iColHeader As Integer
    Dim iGreyOut As Integer
    Dim iColText As Integer

    ''' <summary>
    ''' Indices passed to QBColor; only Black, Blue, White, LightRed and the literal 2 are used to
    ''' build colours.
    ''' </summary>
    Private Const Black As Short = 0
    Private Const Blue As Short = 1
    Private Const White As Short = 7
    Private Const LightGreen As Short = 10
    Private Const LightRed As Short = 12
    Private Const LightYellow As Short = 14
    ''' <summary>
    ''' PS_DOT is the pen style for the crossflow pass boxes; sb_arrow_lr passes the same value 2 as
    ''' a literal when it asks for a dotted arrow pen.
    ''' </summary>
    Private Const PS_DOT As Short = 2
    Private Const BLACK_BRUSH As Short = 4
    Private Const BLACK_PEN As Short = 7
    Private Const SYSTEM_FONT As Short = 13
    Private Const WHITE_BRUSH As Short = 0

    ''' <summary>
    ''' Brushes selected around dimension arrowheads so the heads are filled with BlackBrush and
    ''' WhiteBrush is restored afterwards.
    ''' </summary>
    Private WhiteBrush As Integer
    Private BlackBrush As Integer
    Private AnyFont As Integer

    ''' <summary>
    ''' These are the Windows GDI text-align flag values.
    ''' </summary>
    Private Const TA_RIGHT As Short = 2
    ''' <summary>
    ''' TA_LEFT and TA_TOP share the value 0, so passing either one asks for the default alignment
    ''' on that axis.
    ''' </summary>
    Private Const TA_LEFT As Short = 0
    Private Const TA_BASELINE As Short = 24
    Private Const TA_BOTTOM As Short = 8
    Private Const TA_CENTER As Short = 6
    Private Const TA_TOP As Short = 0

    ''' <summary>
    ''' Upper bounds of the per-stream and per-layer arrays; VB arrays include the upper bound, so
    ''' stream indices 0 to 20 and layer indices 0 to 25 are valid.
    ''' </summary>
    Private Const G_NUM_STREAMS As Short = 20
    Private Const G_NUM_LAYERS As Short = 25

    Private Const sTitle As String = "Contoso EDR"

    ''' <summary>
    ''' Per-stream colour class read by the pen code: 1 selects the hot colour, 0 the cold colour
    ''' and any other value the grey-out colour.
    ''' </summary>
    Private ReadOnly iHot(G_NUM_STREAMS) As Short
    Private ReadOnly DrawStream(G_NUM_STREAMS) As Boolean

    ''' <summary>
    ''' Count of labels stored in xGrid, yGrid and nGrid. It is incremented before each store, so
    ''' index 0 is never written and at most 80 labels fit before a reset; one more would raise an
    ''' index-out-of-range error.
    ''' </summary>
    Private NumGrid As Short

    ''' <summary>
    ''' Position (x and the possibly negated y used for text) and stream number of every arrow label
    ''' written since NumGrid was last reset.
    ''' </summary>
    Private ReadOnly xGrid(4 * G_NUM_STREAMS) As Single
    Private ReadOnly yGrid(4 * G_NUM_STREAMS) As Single
    Private ReadOnly nGrid(4 * G_NUM_STREAMS) As Short

    ''' <summary>
    ''' DrawLayer(0) set to True suppresses the pass or effective-length boxes in sb_DrawExchanger;
    ''' entries 1 to NumberOfLayerTypes choose which layers it draws.
    ''' </summary>
    Private ReadOnly StreamsInPasses(G_NUM_STREAMS) As Short
    Private ReadOnly DrawLayer(G_NUM_LAYERS) As Boolean

    ''' <summary>
    ''' Sizes the view for the whole diagram and draws it. gLeft, gTop, gXSize and gYSize are
    ''' returned in the same ×1000 units as the drawing calls. m_Layer 0 draws everything in full
    ''' colour; any other value draws a faded base, then that layer on top.
    ''' </summary>
    Private Sub sb_DrawCompactExchanger(ByRef Drawing As EDRDraw, ByRef Diagram As PlateFinExchangerDiagram, ByRef m_Layer As Short, ByRef gLeft As Single, ByRef gTop As Single, ByRef gXSize As Single, ByRef gYSize As Single)
        Dim iScan As Short
        Dim lDistributorType As Short
        Dim l2 As Short
        Dim gX1, gY2, gX2, gY1 As Single, g1 As Single
        With Diagram
            'determine the size of the exchanger
            fAddToLength = 0
            fAddToWidth = 0

            ' In operating (crossflow) mode, streams crossing up or down get semicircular side
            ' headers of radius half their inlet or outlet pass length, which widens the view; any
            ' other crossflow direction gets end headers needing up to fExWidth of extra length.
            If .CalculationMode = CalculationMode.OperatingMode Then
                'crossflow exchanger
                For iScan = 1 To .NumberOfStreams
                    If .CrossflowDirection(iScan) = CrossflowDirection.eUpDown Or .CrossflowDirection(iScan) = CrossflowDirection.eDownUp Then
                        If fAddToWidth < 0.5 * .PassLength(.InletPassNumber(iScan)) Then fAddToWidth = 0.5 * .PassLength(.InletPassNumber(iScan))
                        If fAddToWidth < 0.5 * .PassLength(.OutletPassNumber(iScan)) Then fAddToWidth = 0.5 * .PassLength(.OutletPassNumber(iScan))
                    Else
                        If fAddToLength < fExWidth Then fAddToLength = fExWidth
                    End If
                Next iScan
            Else
                ' In design mode each stream's inlet distributor (l2 = 1) and outlet distributor
                ' (l2 = 2) is examined and the largest extent needed at the ends or sides is kept.
                For iScan = 1 To .NumberOfStreams
                    For l2 = 1 To 2
                        Select Case l2
                            Case 1
                                ' The sign only says which side the header sits on and 11 to 20
                                ' only say it spans both sides, so Abs and the minus 10 fold every
                                ' code onto 1 to 10; for example -13 becomes 13, then 3.
                                lDistributorType = Math.Abs(.InletDistributorType(iScan, l2))
                            Case 2
                                lDistributorType = Math.Abs(.OutletDistributorType(iScan, l2))
                        End Select
                        If lDistributorType > 10 Then lDistributorType = CShort(lDistributorType - 10)
                        ' Type 1 grows the ends by fExWidth, types 2 and 3 grow the ends by
                        ' DimensionB, types 4 and 6 grow the sides by DimensionA, types 5 and 7
                        ' grow the sides by DimensionB; any other type adds nothing.
                        Select Case lDistributorType
                            Case 1
                                If fAddToLength < fExWidth Then fAddToLength = fExWidth
                            Case 2, 3
                                Select Case l2
                                    Case 1
                                        If fAddToLength < .InletDimensionB(iScan) Then fAddToLength = .InletDimensionB(iScan)
                                    Case 2
                                        If fAddToLength < .OutletDimensionB(iScan) Then fAddToLength = .OutletDimensionB(iScan)
                                End Select
                            Case 4, 6
                                Select Case l2
                                    Case 1
                                        If fAddToWidth < .InletDimensionA(iScan) Then fAddToWidth = .InletDimensionA(iScan)
                                    Case 2
                                        If fAddToWidth < .OutletDimensionA(iScan) Then fAddToWidth = .OutletDimensionA(iScan)
                                End Select
                            Case 5, 7
                                Select Case l2
                                    Case 1
                                        If fAddToWidth < .InletDimensionB(iScan) Then fAddToWidth = .InletDimensionB(iScan)
                                    Case 2
                                        If fAddToWidth < .OutletDimensionB(iScan) Then fAddToWidth = .OutletDimensionB(iScan)
                                End Select
                        End Select
                    Next l2
                    ' Only a redistributor of type 1, 4, 6 or 10 after folding adds space; type 1
                    ' affects the length, the others the width via RedistributorAxialLength.
                    lDistributorType = Math.Abs(.RedistributorType(iScan, 1))
                    If lDistributorType > 10 Then lDistributorType = CShort(lDistributorType - 10)
                    Select Case lDistributorType
                        Case 1
                            If fAddToLength < fExWidth Then fAddToLength = fExWidth
                        Case 4, 6, 10
                            If fAddToWidth < .RedistributorAxialLength(iScan) Then fAddToWidth = .RedistributorAxialLength(iScan)
                    End Select
                Next iScan
            End If
            ' Chooses the layout. If the core plus end headers is longer than it is wide plus side
            ' headers, the headers are at the ends and the view is built around the length;
            ' otherwise around the width. Both branches give a square view, since X2 - X1 equals
            ' Y1 - Y2.
            If fExLength + 2 * fAddToLength > fExWidth + 2 * fAddToWidth Then
                'the distributors are a the ends
                Y1 = fExLength + fAddToLength
                ' Example: fExLength 2, fExWidth 0.5, fAddToLength 0.5, fAddToWidth 0 gives Y1 =
                ' 2.5, Y2 = -0.5, X1 = -0.25 and X2 = -0.25 + 3 = 2.75, so the x span equals the 3
                ' m y span.
                Y2 = -fAddToLength
                X1 = -0.5 * fExWidth - 2 * fAddToWidth
                X2 = Math.Abs(Y2 - Y1) + X1
                'add space for the dimension lines
                g1 = 0.3 * (Y1 - Y2)
                'first chck if we should make the exchanger style mroe square
                X1 = X1 - g1 * (0.4 + fExLength / (10 * fExWidth))
                ' The margin g1 is split unevenly: the left side gets g1 × (0.4 + L/(10W)) and the
                ' right gets g1 × (1.6 - L/(10W)), always 2 × g1 together. Continuing the example,
                ' g1 = 0.9 and L/(10W) = 0.4, so X1 = -0.97, X2 = 3.83, Y1 = 3.4, Y2 = -1.4 and
                ' XSize = 4.8.
                X2 = X2 + g1 * (1.6 - fExLength / (10 * fExWidth))
                Y1 = Y1 + g1
                Y2 = Y2 - g1
                ' XSize fixes the scale of arrows and fonts for the rest of the drawing, so it
                ' must be set before Charsize and any arrow call.
                XSize = X2 - X1
                Define_Mapping(Drawing, X1, Y1, X2, Y2)
            Else
                'the distributors are at the side
                X1 = -0.5 * fExWidth - fAddToWidth
                ' Example for the side layout: fExWidth 1, fAddToWidth 0.5 and fAddToLength 0 give
                ' X1 = -1 and X2 = 1, so Y1 = 1.6 and Y2 = -0.4, putting 80 % of the span above y
                ' = 0.
                X2 = 0.5 * fExWidth + fAddToWidth
                'determine the mapping function
                Y1 = 0.8 * (X2 - X1)
                Y2 = -0.2 * (X2 - X1)
                'add space for the dimension lines
                g1 = 0.3 * Math.Abs(X1 - X2)
                ' With g1 = 0.3 × 2 = 0.6 each edge moves out by 0.6, giving X -1.6 to 1.6 and Y
                ' -1.0 to 2.2, so XSize = 3.2 and the view stays square.
                X1 = X1 - g1
                X2 = X2 + g1
                Y1 = Y1 + g1
                Y2 = Y2 - g1
                XSize = X2 - X1
                Define_Mapping(Drawing, X1, Y1, X2, Y2)
            End If

            ' The view extent is copied here because gY1 and gY2 come from the bottom (Y2) and top
            ' (Y1); the returned values are scaled by 1000 at the end.
            gX1 = X1
            gX2 = X2
            gY1 = Y2
            gY2 = Y1

            ' With g1 = 0.9 these are 0.045 for arrow offsets, 0.1125 for number offsets and 0.225
            ' for the inset of dimension lines from the view edge.
            fAddForArrow = g1 / 20
            fAddForNumber = g1 / 8
            fAddForDimension = g1 / 4

            ' NewPen is selected before anything is drawn because every helper reselects it after
            ' deleting its own pen.
            Drawing.ObjectSelect(NewPen)

            If Drawing.DXF Then
                Drawing.DXFTextHeight = 100

                'for DXF draw do only half text sizes
                Drawing.DXFTextHeight = Drawing.DXFTextHeight * 0.5
                ' For DXF output the text height is set to 100 and halved to 50 with no rotation,
                ' and Charsize is not called, so no font handles are made for DXF.
                Drawing.DXFTextRot = 0
            Else
                ' Font heights are fractions of the view width; for example XSize 4.8 gives 0.16,
                ' which Charsize passes on as 160 after scaling by 1000. hfont90 uses the larger
                ' height turned by -90 for vertical dimension labels.
                hfont30 = Charsize(Drawing, XSize / 30, 0)
                hfont40 = Charsize(Drawing, XSize / 40, 0)
                hfont90 = Charsize(Drawing, XSize / 30, -90)
            End If
            ' This test matches the space check in sb_DrawExchanger (the side sketch's right edge
            ' plus a number margin against X2 - fAddForDimension), so the "End A" marker is drawn
            ' in the branch where the side sketch is not moved right.
            If 0.5 * fExWidth + fAddToWidth + fAddForArrow + 2 * fAddForNumber + fExDepth >= X2 - fAddForDimension Then
                'draw sketch for other end at the side
                DrawLine(Drawing, fExWidth / 2 + fAddForNumber, 0, CSng(fExWidth / 2 + fAddForNumber + (X2 / 2.7 - X2 / 4)), 0)
                ' In this branch the marker line starts a number margin beyond the core's right
                ' edge and runs X2/2.7 - X2/4 long, the same gap sb_DrawExchanger uses to place
                ' the side sketch after it.
                Drawing.ObjectSelect(hfont40)
                WriteTextAlign(Drawing, TA_LEFT, TA_BASELINE, fExWidth / 2 + fAddForNumber + fAddToWidth, 0, fExWidth / 2 + fAddForNumber + fAddToWidth, 0, "End A")
            Else
                ' Otherwise the marker spans a fixed fraction of the view width; with X2 = 3.83 it
                ' runs from about 0.96 to 1.42.
                DrawLine(Drawing, X2 / 4, 0, X2 / 2.7, 0)
                Drawing.ObjectSelect(hfont40)
                WriteTextAlign(Drawing, TA_LEFT, TA_BASELINE, X2 / 4, 0, X2 / 4, 0, "End A")
            End If

            ' m_Layer 0 draws the whole diagram once in full colour. Any other value first draws
            ' the diagram in the grey-out colour, then restores the arrow, nozzle, header and text
            ' colours and draws only layer m_Layer over it, so that layer stands out.
            Select Case m_Layer

            Case 0
                ' Only this branch sets iColHotDist and iColColdDist; the other branch leaves them
                ' as they are.
                iGreyOut = QBColor(White)

                'hot and cold arrows + text with arrows always red and blue !
                iColHotArrow = QBColor(LightRed)
                iColColdArrow = QBColor(Blue)
                iColDistributor = QBColor(LightRed)
                iColHotDist = QBColor(LightRed)
                iColColdDist = QBColor(Blue)

                iColExchanger = QBColor(Black)
                iColNozzle = QBColor(Black)
                iColHeader = QBColor(Black)
                iColText = QBColor(Black)

                'call the draw function for the diagram
                sb_DrawExchanger(Drawing, Diagram)

            Case Else
                'set diagram base layer and all colours to light grey
                iGreyOut = QBColor(White)
                ' Arrows, nozzles, headers and text are faded for the base pass, while the
                ' distributor and exchanger outline keep their normal colours.
                iColHotArrow = QBColor(White)
                iColColdArrow = QBColor(White)
                iColDistributor = QBColor(LightRed)
                iColExchanger = QBColor(Black)
                iColNozzle = QBColor(White)
                iColHeader = QBColor(White)
                iColText = QBColor(White)

                'call the draw function for the diagram base layer
                sb_DrawExchanger(Drawing, Diagram)

                'change colours to correct values
                iColHotArrow = QBColor(LightRed)
                ' Colours are put back before the layer pass so the highlighted layer uses the
                ' full scheme.
                iColColdArrow = QBColor(Blue)
                iColNozzle = QBColor(Black)
                iColHeader = QBColor(Black)
                iColText = QBColor(Black)

                ' sb_DrawExchanger resets NumGrid on entry; resetting again here leaves the label
                ' grid holding only the highlighted layer's labels.
                NumGrid = 0
                'call the draw function for the selected layer
                sb_DrawLayer(Drawing, Diagram, m_Layer, True)
                ' Text colour is set back to black so later text on this drawing does not inherit
                ' a stream colour.
                SetTextColor(Drawing, QBColor(2))
                SetTextColor(Drawing, QBColor(Black))

            End Select

            'drawing has finished so we can delete the pens and fonts that have been created
            Drawing.ObjectDelete(hfont30)
            ' Only the three fonts are deleted here; NewPen is left as it is.
            Drawing.ObjectDelete(hfont40)
            Drawing.ObjectDelete(hfont90)

            ' Example from the end layout: gLeft = -970, gTop = 3400, gXSize = 4800 and gYSize =
            ' -4800, the negative size matching a top-left origin with y decreasing downward.
            gLeft = gX1 * 1000
            gTop = gY2 * 1000
            gXSize = Math.Abs(gX2 - gX1) * 1000
            gYSize = -Math.Abs(gY2 - gY1) * 1000
        End With
    End Sub

    ''' <summary>
    ''' Draws the body of one distributor or redistributor for stream iStre: a box spanning the core
    ''' at axial position F with axial length FL, plus diagonal lines that mark its style. A and B
    ''' are the header dimensions. The sign and tens of iDistributorType select the side or sides,
    ''' iFlow the flow direction and ReDist a redistributor.
    ''' </summary>
    Private Sub sb_CompactDistributor(ByRef Drawing As EDRDraw, ByRef iStre As Short, ByVal iDistributorType As Short, ByRef InOut As Short, ByRef fExLength As Object, ByRef fExWidth As Object, ByRef D As Object, ByRef A As Object, ByRef B As Object, ByRef F As Object, ByRef FL As Object, ByRef iFlow As Object, ByRef ReDist As Boolean)
        Dim SPlace, lSign, lSignOther As Short
        Dim Y1, Y2, Y3 As Single
        Dim iPen As Integer
        Dim WhichHotDist As Short
        Dim iColorOfDist As Integer
        Dim jScan As Short
        Dim XLeft, YMid As Single
        ' The pen colour follows iHot. For DXF no pen is made, and iPen and iColorOfDist stay 0.
        If Not Drawing.DXF Then
            ' For DXF output iPen stays 0 and iColorOfDist stays 0.
            If iHot(iStre) = 1 Then
                iPen = Drawing.PenCreate(0, 0, iColHotDist)
                Drawing.ObjectSelect(iPen)
                iColorOfDist = iColHotDist
            ElseIf iHot(iStre) = 0 Then
                iPen = Drawing.PenCreate(0, 0, iColColdDist)
                Drawing.ObjectSelect(iPen)
                iColorOfDist = iColColdDist
            Else
                iPen = Drawing.PenCreate(0, 0, iGreyOut)
                Drawing.ObjectSelect(iPen)
                iColorOfDist = iGreyOut
            End If
        End If
        'set lsign and lSignOther to deal with the shuffle chamber conditions
        lSign = -1 : lSignOther = 1
        ' These bounds drive the For SPlace loops with Step 2: types 1 to 9 give 1 To 1 (right
        ' side only), negative types give -1 To -1 (left side only), and 10 to 20 give -1 To 1, so
        ' both sides are drawn, mirrored by the sign of SPlace.
        If iDistributorType > 0 And iDistributorType < 10 Then lSign = 1
        If iDistributorType < 0 Then lSignOther = -1
        ' WhichHotDist is 0 for the end the flow meets first (inlet with iFlow 1 or outlet with
        ' iFlow -1) when this is not a redistributor, and 1 otherwise; it decides whether the box
        ' grows from F or is anchored to F - FL.
        WhichHotDist = 1
        If (InOut = FlowStream.eShellInlet) And (iFlow = 1) And (ReDist = False) Then WhichHotDist = 0
        If (InOut = FlowStream.eShellOutlet) And (iFlow = -1) And (ReDist = False) Then WhichHotDist = 0
        ' jScan -1 for a redistributor with forward flow flips the direction in which the A offset
        ' is applied in the side-header formulas below.
        If (ReDist = True) And (iFlow = 1) Then
            jScan = -1
        Else
            jScan = 1
        End If

        Select Case iDistributorType
            ' Type 1 is one end box of depth A across the full width. At the first-met end it
            ' spans F - A to F; otherwise Y2 = F + A - FL, so the box spans F - FL to F - FL + A.
            Case -1, 1, 11
                If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                    Y2 = F
                    Y1 = Y2 - A
                Else
                    Y2 = F + A - FL
                    Y1 = Y2 - A
                End If
                'draw the header
                DrawBox(Drawing, -fExWidth / 2, Y2, fExWidth / 2, Y1)
            Case -2, 2, 12
                ' Type 2 repeats per side. Each pass draws the full-width box, then a diagonal to
                ' x = ∓(fExWidth/2 - B); its direction flips with WhichHotDist so the chevron
                ' points the same way as the flow.
                For SPlace = lSign To lSignOther Step 2
                    If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                        Y2 = F
                        Y1 = Y2 - A
                    Else
                        Y2 = F + A - FL
                        Y1 = Y2 - A
                    End If
                    'draw the double header
                    DrawBox(Drawing, SPlace * -fExWidth / 2, Y2, SPlace * fExWidth / 2, Y1)

                    If WhichHotDist = 1 Then
                        DrawLine(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * (-fExWidth / 2 + B), Y2)
                    Else
                        DrawLine(Drawing, SPlace * -fExWidth / 2, Y2, SPlace * (-fExWidth / 2 + B), Y1)
                    End If
                    'if distributor has the seperate inlet header in red then separate the headers
                    If iDistributorType = 12 Then
                        ' Type 12 ends the second stroke at x = 0, splitting the header into two
                        ' halves; types 2 and -2 carry it on to the opposite edge.
                        If WhichHotDist = 1 Then
                            DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y2, 0, Y1)
                        Else
                            DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y1, 0, Y2)
                        End If
                    Else
                        If WhichHotDist = 1 Then
                            DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y2, SPlace * fExWidth / 2, Y1)
                        Else
                            DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y1, SPlace * fExWidth / 2, Y2)
                        End If
                    End If
                Next SPlace
            ' Type 3 has no side loop: one full-width box with two V shapes meeting at x = ±B/2 on
            ' one edge and at x = 0 on the other. At the first-met end Y1 = F and Y2 = F - A, so
            ' the points sit on F - A and the feet on F.
            Case -3, 3, 13
                If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                    Y1 = F
                    Y2 = Y1 - A
                Else
                    Y2 = F + A - FL
                    Y1 = Y2 - A
                End If
                'draw the header
                DrawBox(Drawing, -fExWidth / 2, Y2, fExWidth / 2, Y1)

                'draw the extra lines for the header
                DrawLine(Drawing, -fExWidth / 2, Y1, -B / 2, Y2)
                DrawLine(Drawing, -B / 2, Y2, 0, Y1)
                DrawLine(Drawing, fExWidth / 2, Y1, B / 2, Y2)
                DrawLine(Drawing, B / 2, Y2, 0, Y1)

            Case -4, 4, 14
                ' Side headers of types 4 to 7 share one box formula. With WhichHotDist 1 and
                ' jScan 1, Y1 = F + A - FL and Y3 = F - FL; for example F 1.0, A 0.3, FL 0.5 give
                ' a box from 0.5 to 0.8. With WhichHotDist 0 the box spans F - jScan × A to F.
                For SPlace = lSign To lSignOther Step 2
                    If WhichHotDist = 0 Then
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A + FL * WhichHotDist
                        Y3 = F + FL * WhichHotDist
                    Else
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A - FL * WhichHotDist
                        Y3 = F - FL * WhichHotDist
                    End If
                    'draw the header
                    DrawBox(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * fExWidth / 2, Y3)

                    ' Type 14 ends its diagonal at x = 0 (Y2 is reused as that x value) so each
                    ' side's stroke stops at the centre line; other type-4 codes run to the
                    ' opposite edge.
                    If iDistributorType = 14 Then
                        Y2 = 0
                        DrawLine(Drawing, SPlace * -fExWidth / 2, Y1, Y2, Y3)
                    Else
                        DrawLine(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * fExWidth / 2, Y3)
                    End If
                Next SPlace

            Case -5, 5, 15
                For SPlace = lSign To lSignOther Step 2
                    If WhichHotDist = 0 Then
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A + FL * WhichHotDist
                        Y3 = F + FL * WhichHotDist
                    Else
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A - FL * WhichHotDist
                        Y3 = F - FL * WhichHotDist
                    End If
                    ' YMid is the start of the type-5 diagonal, A - B inward from F. With
                    ' WhichHotDist 1, F 1.0, A 0.3, B 0.1 and FL 0.5 it is 0.6 while Y1 is 0.8, so
                    ' the stroke rises across the upper B-high band of the box.
                    YMid = F - (1 - WhichHotDist * 2) * (A - B) - FL * WhichHotDist

                    'draw the header
                    DrawBox(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * fExWidth / 2, Y3)

                    If iDistributorType = 15 Then
                        Y2 = 0
                        DrawLine(Drawing, SPlace * -fExWidth / 2, YMid, Y2, Y1)
                    Else
                        DrawLine(Drawing, SPlace * -fExWidth / 2, YMid, SPlace * fExWidth / 2, Y1)
                    End If
                Next SPlace

            Case -6, 6, 16
                For SPlace = lSign To lSignOther Step 2
                    If WhichHotDist = 0 Then
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A + FL * WhichHotDist
                        Y3 = F + FL * WhichHotDist
                    Else
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A - FL * WhichHotDist
                        Y3 = F - FL * WhichHotDist
                    End If
                    'draw the header
                    DrawBox(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * fExWidth / 2, Y3)

                    ' Type 6 draws a diagonal from the box's Y3 edge at the outer side to B inward
                    ' on the Y1 edge; type 16 then carries it to the centre line, the other codes
                    ' to the far edge.
                    DrawLine(Drawing, SPlace * -fExWidth / 2, Y3, SPlace * (-fExWidth / 2 + B), Y1)
                    If iDistributorType = 16 Then
                        DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y1, 0, Y3)
                    Else
                        DrawLine(Drawing, SPlace * (-fExWidth / 2 + B), Y1, SPlace * fExWidth / 2, Y3)
                    End If
                Next SPlace

            ' Type 7 draws only the side-header box.
            Case -7, 7, 17
                For SPlace = lSign To lSignOther Step 2
                    If WhichHotDist = 0 Then
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A + FL * WhichHotDist
                        Y3 = F + FL * WhichHotDist
                    Else
                        Y1 = F - jScan * (1 - WhichHotDist * 2) * A - FL * WhichHotDist
                        Y3 = F - FL * WhichHotDist
                    End If
                    'draw the header
                    DrawBox(Drawing, SPlace * -fExWidth / 2, Y1, SPlace * fExWidth / 2, Y3)
                Next SPlace

            Case -9, 9, 19
                ' Type 9 adds only a divider line across the core at F - FL × WhichHotDist,
                ' skipped when the element starts at the core start (F < 0.01) or ends at
                ' fExLength within 0.01, where the core outline already gives that edge.
                If Not (F < 0.01 Or Math.Abs(F + FL - fExLength) < 0.01) Then
                    XLeft = -fExWidth / 2
                    Y2 = F - FL * WhichHotDist
                    DrawLine(Drawing, XLeft, Y2, Math.Abs(XLeft), Y2)
                End If
            ' Type 10 draws a box from F - FL to F, the full axial extent of the redistributor,
            ' and labels it.
            Case -10, 10, 20
                Y1 = F
                Y3 = F - FL
                DrawBox(Drawing, -fExWidth / 2, Y1, fExWidth / 2, Y3)
                Drawing.ObjectSelect(hfont40)
                SetTextColor(Drawing, iColorOfDist)
                ' The label is centred in the redistributor box (TA_CENTER) in the stream's colour.
                WriteTextAlign(Drawing, TA_CENTER, TA_BASELINE, 0, (Y1 + Y3) / 2, 0, (Y1 + Y3) / 2, "redist.")
            Case Else
                ' Unlisted types draw a single divider half of A in from F, with the same
                ' end-of-core skip as type 9.
                If Not (F < 0.01 Or Math.Abs(F + FL - fExLength) < 0.01) Then
                    XLeft = -fExWidth / 2
                    Y2 = F - (1 - WhichHotDist * 2) * A / 2 + FL * WhichHotDist
                    DrawLine(Drawing, XLeft, Y2, Math.Abs(XLeft), Y2)
                End If
        End Select

        ' NewPen is reselected first so the stream pen is not selected when it is deleted.
        Drawing.ObjectSelect(NewPen)
        Drawing.ObjectDelete(iPen)
    End Sub
    ''' <summary>
    ''' Draws the header shapes, nozzle stubs and flow arrows for one inlet or outlet of stream
    ''' iStre. Operating mode uses crossflow semicircles and quadrants; design mode picks shapes per
    ''' distributor type, using the same sign and side rules as sb_CompactDistributor. Arrows report
    ''' their labels to the grid arrays.
    ''' </summary>
    Private Sub sb_CompactHeader(ByRef Drawing As EDRDraw, ByRef Diagram As PlateFinExchangerDiagram, ByRef iStre As Short, ByVal iDistributorType As Short, ByRef iDistributorSide As Short, ByRef InOut As Short, ByRef fExLength As Single, ByRef fExWidth As Single, ByRef fExDepth As Single, ByRef A As Single, ByRef B As Single, ByRef F As Single, ByRef FL As Single, ByRef iFlow As Short, ByRef ReDist As Boolean, ByRef Intermediate As Boolean)
        Dim SPlace As Short
        Dim iPen As Integer
        Dim lSpacing As Short
        Dim XPos, YPos, Radius As Single
        Dim lSign, lSignOther, WhichHotDist, jScan As Short
        Dim NozzleDiam As Single
        With Diagram

            ' NozzleDiam is only used for the thermosyphon test below; the drawing calls read the
            ' diameters again from the diagram.
            If InOut = FlowStream.eShellInlet Then
                NozzleDiam = .InletNozzleDiameter(iStre)
            Else
                NozzleDiam = .OutletNozzleDiameter(iStre)
            End If

            'If Internal Thermosyphon Headers without nozzles are present then no nozzles are drawn
            If Not (.InternalThermosyphon And iStre = FlowStream.eShellInlet And NozzleDiam < 0.0001) Then

                ' Text for the arrow labels uses hfont30, selected once here for every arrow this
                ' call draws.
                If Not Drawing.DXF Then
                    iPen = Drawing.PenCreate(0, 0, iColHeader)
                End If
                If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)

                Drawing.ObjectSelect(hfont30)

                If InOut = FlowStream.eShellOutlet Then jScan = -iFlow
                ' Same side and end selection as sb_CompactDistributor: lSign to lSignOther
                ' chooses right, left or both sides by the type's sign and tens.
                lSign = -1 : lSignOther = 1
                If iDistributorType > 0 And iDistributorType < 10 Then lSign = 1
                If iDistributorType < 0 Then lSignOther = -1
                WhichHotDist = 1
                If InOut = FlowStream.eShellInlet And iFlow = 1 And ReDist = False Then WhichHotDist = 0
                If InOut = FlowStream.eShellOutlet And iFlow = -1 And ReDist = False Then WhichHotDist = 0
                WhichHotDist = 0
                If ReDist = True And iFlow = 1 Then
                    jScan = -1
                Else
                    jScan = 1
                End If

                If .CalculationMode = CalculationMode.OperatingMode Then
                    ' Left-right crossflow: a dome of two quadrants with radius EffectiveWidth/2
                    ' at the bottom of the core (F - SideBarWidth) for the entry side, or at the
                    ' top (F + SideBarWidth + EffectiveLength) for the exit side.
                    If .CrossflowDirection(iStre) = CrossflowDirection.eLeftToRight Or .CrossflowDirection(iStre) = CrossflowDirection.eRightToLeft Then
                        Radius = .EffectiveWidth / 2
                        XPos = 0
                        If (.CrossflowDirection(iStre) = CrossflowDirection.eLeftToRight And InOut = FlowStream.eShellInlet) Or (.CrossflowDirection(iStre) = CrossflowDirection.eRightToLeft And InOut = FlowStream.eShellOutlet) Then
                            YPos = F - .SideBarWidth
                            DrawQuadrant(Drawing, XPos, YPos, Radius, 0)
                            DrawQuadrant(Drawing, -XPos, YPos, Radius, 1)
                            If InOut = FlowStream.eShellInlet Then
                                SPlace = 1
                            Else
                                SPlace = -1
                            End If
                            ' SPlace sets the arrow direction (1 points up, -1 down); the arrow
                            ' sits a radius plus four arrow margins below the dome, pointing into
                            ' the core at an inlet and away at an outlet.
                            sb_arrow_ud(Drawing, XPos, YPos - (Radius + 4 * fAddForArrow), SPlace, iStre)
                        ElseIf (.CrossflowDirection(iStre) = CrossflowDirection.eRightToLeft And InOut = FlowStream.eShellInlet) Or (.CrossflowDirection(iStre) = CrossflowDirection.eLeftToRight And InOut = FlowStream.eShellOutlet) Then
                            If .EffectiveLength < 0.00001 Then
                                YPos = F + .SideBarWidth + fTotalPasses
                            Else
                                YPos = F + .SideBarWidth + .EffectiveLength
                            End If
                            DrawQuadrant(Drawing, XPos, YPos, Radius, 3)
                            DrawQuadrant(Drawing, -XPos, YPos, Radius, 2)
                            If InOut = FlowStream.eShellInlet Then
                                SPlace = -1
                            Else
                                SPlace = 1
                            End If
                            sb_arrow_ud(Drawing, XPos, YPos + (Radius + 4 * fAddForArrow), SPlace, iStre)
                        End If

                    Else
                        ' Up-down crossflow: a semicircle on the side of the core, centred on the
                        ' inlet or outlet pass.
                        XPos = .EffectiveWidth / 2 + .SideBarWidth
                        YPos = .StartOfEffLength
                        ' YPos sums each pass length plus spacing up to the target pass, then
                        ' steps back half that pass and one spacing. Example: StartOfEffLength
                        ' 0.1, pass lengths 0.4 and 0.6, spacing 0.05, pass 2 gives 1.2 - 0.3 -
                        ' 0.05 = 0.85, the middle of pass 2 at 0.55 to 1.15.
                        If InOut = FlowStream.eShellInlet Then
                            For SPlace = 1 To .InletPassNumber(iStre)
                                YPos = YPos + .PassLength(SPlace) + fSpacingBetweenPasses
                            Next SPlace
                            YPos = CSng(YPos - 0.5 * .PassLength(.InletPassNumber(iStre)) - fSpacingBetweenPasses)
                            Radius = .PassLength(.InletPassNumber(iStre)) / 2
                        Else
                            For SPlace = 1 To .OutletPassNumber(iStre)
                                YPos = YPos + .PassLength(SPlace) + fSpacingBetweenPasses
                            Next SPlace
                            YPos = CSng(YPos - 0.5 * .PassLength(.OutletPassNumber(iStre)) - fSpacingBetweenPasses)
                            Radius = .PassLength(.OutletPassNumber(iStre)) / 2
                            ' lSpacing is 0 when inlet and outlet passes differ by an odd count
                            ' and -1 when even; in the conditions below -1 acts as True and 0 as
                            ' False, and And binds tighter than Or.
                            If Math.Abs(.OutletPassNumber(iStre) - .InletPassNumber(iStre)) Mod 2 <> 0 Then
                                lSpacing = 0
                            Else
                                lSpacing = -1
                            End If
                        End If

                        If (.CrossflowDirection(iStre) = CrossflowDirection.eUpDown And InOut = FlowStream.eShellInlet) Or (.CrossflowDirection(iStre) = CrossflowDirection.eDownUp And InOut = FlowStream.eShellOutlet) And lSpacing Or (.CrossflowDirection(iStre) = CrossflowDirection.eUpDown And InOut = FlowStream.eShellOutlet) And Not lSpacing Then
                            ' The semicircle is drawn at +XPos and the arrow a width margin plus
                            ' half a radius to its right, pointing left (-1) into the core at an
                            ' inlet and right at an outlet.
                            DrawSemiCircle(Drawing, XPos, YPos, Radius, 0)
                            If InOut = FlowStream.eShellInlet Then SPlace = -1 Else SPlace = 1
                            sb_arrow_lr(Drawing, XPos + (fAddToWidth + fAddForArrow) + 0.5 * Radius, YPos, SPlace, iStre, False, ReDist, Intermediate)
                        ElseIf (.CrossflowDirection(iStre) = CrossflowDirection.eDownUp And InOut = FlowStream.eShellInlet) Or (.CrossflowDirection(iStre) = CrossflowDirection.eUpDown And InOut = FlowStream.eShellOutlet) And lSpacing Or (.CrossflowDirection(iStre) = CrossflowDirection.eDownUp And InOut = FlowStream.eShellOutlet) And Not lSpacing Then
                            DrawSemiCircle(Drawing, -XPos, YPos, Radius, 2)
                            If InOut = FlowStream.eShellInlet Then SPlace = 1 Else SPlace = -1
                            sb_arrow_lr(Drawing, -XPos - (fAddToWidth + fAddForArrow) - 0.5 * Radius, YPos, SPlace, iStre, False, ReDist, Intermediate)
                        End If
                    End If
                Else
                    ' Design mode: one shape per folded distributor type, with the sign and tens
                    ' choosing sides exactly as in sb_CompactDistributor.
                    Select Case iDistributorType
                        ' Type 1 is an end dome at the start of the core for the first-met end,
                        ' otherwise at its far end.
                        Case -1, 1, 11
                            If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                                YPos = fStartExLength
                            Else
                                YPos = fStartExLength + fExLength
                            End If

                            Radius = fExWidth / 2

                            ' A core shallower than it is wide gets quadrants of radius fExDepth/2
                            ' joined by a straight line, so the dome stays within the depth
                            ' instead of rising fExWidth/2.
                            If fExDepth < fExWidth Then
                                Radius = fExDepth / 2
                                If YPos > fStartExLength Then
                                    DrawLine(Drawing, -fExWidth / 2 + Radius, YPos + Radius, fExWidth / 2 - Radius, YPos + Radius)
                                Else
                                    DrawLine(Drawing, -fExWidth / 2 + Radius, YPos - Radius, fExWidth / 2 - Radius, YPos - Radius)
                                End If
                            End If

                            ' The quadrant centres sit one radius in from each effective-width
                            ' edge so the arcs meet those edges.
                            XPos = .EffectiveWidth / 2 - Radius

                            If YPos > fStartExLength Then

                                DrawQuadrant(Drawing, XPos, YPos, Radius, 3)
                                DrawQuadrant(Drawing, -XPos, YPos, Radius, 2)

                                DrawLine(Drawing, -fExWidth / 2, YPos, fExWidth / 2, YPos)

                                If InOut = FlowStream.eShellInlet Then
                                    ' SPlace has not been given a value in this branch, so it is 0
                                    ' and the nozzle is drawn on the centre line x = 0; the first
                                    ' argument 1 points the stub up, -1 below points it down.
                                    sb_CompactNozzle_ud(Drawing, 1, SPlace * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_ud(Drawing, 1, SPlace * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If
                            Else
                                DrawQuadrant(Drawing, XPos, YPos, Radius, 0)
                                DrawQuadrant(Drawing, -XPos, YPos, Radius, 1)

                                DrawLine(Drawing, -fExWidth / 2, YPos, fExWidth / 2, YPos)

                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_ud(Drawing, -1, SPlace * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_ud(Drawing, -1, SPlace * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If
                            End If

                            'print an arrow to indicate flow direction
                            XPos = 0
                            ' The arrow is placed fAddToLength plus an arrow margin beyond the
                            ' core end and points along iFlow.
                            If YPos > fStartExLength Then
                                sb_arrow_ud(Drawing, XPos, YPos + (fAddToLength + fAddForArrow), iFlow, iStre)
                            Else
                                sb_arrow_ud(Drawing, XPos, YPos - (fAddToLength + fAddForArrow), iFlow, iStre)
                            End If

                        ' Type 2 draws one semicircle per side, mirrored by -SPlace, each with its
                        ' own nozzle and arrow.
                        Case -2, 2, 12
                            For SPlace = lSign To lSignOther Step 2
                                ' The centre sits at (EffectiveWidth - B)/2 from the axis so a
                                ' radius of B/2 reaches the edge; for example EffectiveWidth 0.8
                                ' and B 0.2 give a centre at 0.3 and an arc from 0.2 to 0.4.
                                XPos = (-.EffectiveWidth + B) / 2
                                XPos = Math.Abs(XPos)
                                If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                                    YPos = fStartExLength
                                Else
                                    YPos = fStartExLength + fExLength
                                End If
                                Radius = B / 2
                                If YPos > fStartExLength Then

                                    DrawSemiCircle(Drawing, (-SPlace) * XPos, YPos, Radius, 3)

                                    DrawLine(Drawing, -fExWidth / 2, YPos, fExWidth / 2, YPos)

                                    If InOut = FlowStream.eShellInlet Then
                                        sb_CompactNozzle_ud(Drawing, 1, (-SPlace) * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    Else
                                        sb_CompactNozzle_ud(Drawing, 1, (-SPlace) * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    End If

                                    sb_arrow_ud(Drawing, (-SPlace) * XPos, YPos + (fAddToLength + fAddForArrow), iFlow, iStre)
                                Else

                                    DrawSemiCircle(Drawing, (-SPlace) * XPos, YPos, Radius, 1)

                                    DrawLine(Drawing, -fExWidth / 2, YPos, fExWidth / 2, YPos)

                                    If InOut = FlowStream.eShellInlet Then
                                        sb_CompactNozzle_ud(Drawing, -1, (-SPlace) * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    Else
                                        sb_CompactNozzle_ud(Drawing, -1, (-SPlace) * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    End If

                                    sb_arrow_ud(Drawing, (-SPlace) * XPos, YPos - (fAddToLength + fAddForArrow), iFlow, iStre)
                                End If
                            Next SPlace

                        ' Type 3 is a single central semicircle of radius B/2 at x = 0; SPlace
                        ' only multiplies XPos, which is 0.
                        Case -3, 3, 13
                            XPos = 0
                            If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                                YPos = fStartExLength
                            Else
                                YPos = fStartExLength + fExLength
                            End If
                            Radius = B / 2
                            If YPos > fStartExLength Then

                                DrawSemiCircle(Drawing, (-SPlace) * XPos, YPos, Radius, 3)

                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_ud(Drawing, 1, SPlace * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_ud(Drawing, 1, SPlace * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If

                                sb_arrow_ud(Drawing, SPlace * XPos, YPos + (fAddToLength + fAddForArrow), iFlow, iStre)
                            Else

                                DrawSemiCircle(Drawing, (-SPlace) * XPos, YPos, Radius, 1)

                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_ud(Drawing, -1, SPlace * XPos, YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_ud(Drawing, -1, SPlace * XPos, YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If

                                sb_arrow_ud(Drawing, SPlace * XPos, YPos - (fAddToLength + fAddForArrow), iFlow, iStre)
                            End If

                        ' Types 4 and 6 are side domes of radius A/2 centred on the core edge,
                        ' mirrored by SPlace; Pos 1 + SPlace gives 0 or 2 so each semicircle opens
                        ' toward the core.
                        Case -4, 4, 14
                            For SPlace = lSign To lSignOther Step 2
                                XPos = -fExWidth / 2
                                ' WhichHotDist is 0 here, so the centre is F - jScan × A/2, half a
                                ' header length from F on the side jScan selects.
                                YPos = F - jScan * (1 - WhichHotDist * 2) * A / 2 + FL * WhichHotDist
                                Radius = A / 2

                                DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)
                                'draw nozzles only if fully drawn in hot
                                If ReDist = False Then
                                    If InOut = FlowStream.eShellInlet Then
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    Else
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    End If
                                End If
                                ' The arrow sits one width margin plus an arrow margin outside the
                                ' dome; its direction combines -SPlace with InOut so mirrored
                                ' sides point the same way relative to the core.
                                sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, False, ReDist, Intermediate)
                            Next SPlace

                        ' Types 5 and 7 use a smaller dome of radius B/2 centred A - B/2 from F,
                        ' so the dome touches the far end of the A-long header.
                        Case -5, 5, 15
                            For SPlace = lSign To lSignOther Step 2
                                XPos = -fExWidth / 2
                                YPos = F - jScan * (1 - WhichHotDist * 2) * (A - B / 2) + FL * WhichHotDist
                                Radius = B / 2

                                DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)
                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If
                                sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, False, ReDist, Intermediate)
                            Next SPlace

                        Case -6, 6, 16
                            For SPlace = lSign To lSignOther Step 2
                                XPos = -fExWidth / 2
                                YPos = F - jScan * (1 - WhichHotDist * 2) * A / 2 + FL * WhichHotDist
                                Radius = A / 2

                                DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)
                                'draw nozzles only if fully drawn in hot
                                If ReDist = False Then
                                    If InOut = FlowStream.eShellInlet Then
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    Else
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    End If
                                End If
                                sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, False, ReDist, Intermediate)
                            Next SPlace

                        Case -7, 7, 17
                            For SPlace = lSign To lSignOther Step 2
                                XPos = -fExWidth / 2
                                YPos = F - jScan * (1 - WhichHotDist * 2) * (A - B / 2) + FL * WhichHotDist
                                Radius = B / 2

                                DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)
                                'draw nozzles only if fully drawn in hot
                                If ReDist = False Then
                                    If InOut = FlowStream.eShellInlet Then
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    Else
                                        sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                    End If
                                End If
                                sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, False, ReDist, Intermediate)
                            Next SPlace

                        ' Types 10 and 20 are redistributor side domes. The side comes from the
                        ' sign of iDistributorSide, and YPos ends up at F - FL/2, the middle of
                        ' the redistributor.
                        Case -10, 10, 20
                            If iDistributorSide < 0 Then
                                SPlace = -1
                            Else
                                SPlace = 1
                            End If
                            XPos = -fExWidth / 2
                            YPos = F - (WhichHotDist * 2 - 1) * (A / 2) + FL * WhichHotDist
                            YPos = F - jScan * (1 - WhichHotDist * 2) * (A / 2) + FL * WhichHotDist
                            YPos = F - FL / 2
                            Radius = A / 2

                            DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)

                            If ReDist = False Then
                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If
                            End If
                            ' PartialDrawOff is True for these arrows, which makes sb_arrow_lr use
                            ' a dotted pen.
                            sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, True, ReDist, Intermediate)

                            ' Type 20 repeats the dome, nozzle and arrow on the opposite side;
                            ' this second nozzle is drawn whatever ReDist is.
                            If iDistributorType = 20 Then
                                SPlace = -SPlace
                                DrawSemiCircle(Drawing, SPlace * XPos, YPos, Radius, 1 + SPlace)
                                If InOut = FlowStream.eShellInlet Then
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .InletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.InletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                Else
                                    sb_CompactNozzle_lr(Drawing, (-SPlace), (SPlace * XPos), YPos, .OutletNozzleDiameter(iStre), CSng(Radius + 0.03), CSng(.OutletNozzleDiameter(iStre) + 0.02), 0.01, Radius, Intermediate)
                                End If
                                sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, True, ReDist, Intermediate)
                            End If
                        Case Else
                            ' Other types are drawn on one side only, chosen by iDistributorSide.
                            If iDistributorSide > 0 Then
                                lSign = 1 : lSignOther = 1
                            Else
                                lSign = -1 : lSignOther = -1
                            End If
                            'if the distributor length x is located within the exchanger length then add the distributor headers automatically - fix for REQ-4162
                            If (F < .StartOfEffLength + 0.001 Or Math.Abs((F + FL - fExLength)) < .StartOfEffLength + 0.001) And (iDistributorSide = eHeaderSide.eBothSides Or iDistributorSide = eHeaderSide.eSide0) Then
                                For SPlace = lSign To lSignOther Step 2
                                    ' End arrows sit over the centre of a B-wide header; B under
                                    ' 0.001 puts the arrow on the centre line instead of the core
                                    ' edge.
                                    XPos = (-fExWidth + B) / 2
                                    If B < 0.001 Then XPos = 0
                                    XPos = Math.Abs(XPos)
                                    If (iFlow = 1 And InOut = FlowStream.eShellInlet) Or (iFlow = -1 And InOut = FlowStream.eShellOutlet) Then
                                        YPos = fStartExLength
                                    Else
                                        YPos = fStartExLength + fExLength
                                    End If
                                    Radius = B / 2
                                    If YPos > fStartExLength Then
                                        sb_arrow_ud(Drawing, (-SPlace) * XPos, YPos + (fAddToLength + fAddForArrow), iFlow, iStre)
                                    Else
                                        sb_arrow_ud(Drawing, (-SPlace) * XPos, YPos - (fAddToLength + fAddForArrow), iFlow, iStre)
                                    End If
                                Next SPlace
                            Else
                                ' Otherwise only a side arrow is drawn, half of A from F, with no
                                ' dome or nozzle.
                                For SPlace = lSign To lSignOther Step 2
                                    XPos = -fExWidth / 2
                                    YPos = F - (1 - WhichHotDist * 2) * A / 2 + FL * WhichHotDist
                                    Radius = A / 2

                                    sb_arrow_lr(Drawing, SPlace * (XPos - (fAddToWidth + fAddForArrow)), YPos, (-SPlace) * (2 * InOut - 3), iStre, False, ReDist, Intermediate)
                                Next SPlace
                            End If
                    End Select
                End If

                ' NewPen goes back before the header pen is deleted; in DXF output iPen is 0.
                Drawing.ObjectSelect(NewPen)
                Drawing.ObjectDelete(iPen)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Draws a horizontal nozzle stub leaving a side dome of radius rHeaderRadius centred at (X,
    ''' Y): an end line at 1.4 × radius and two walls from the dome's arc outward. iPos chooses the
    ''' direction (+1 right, -1 left). Intermediate True draws nothing.
    ''' </summary>
    Private Sub sb_CompactNozzle_lr(ByRef Drawing As EDRDraw, ByRef iPos As Short, ByRef X As Object, ByRef Y As Object, ByVal rNozzleDiam As Single, ByRef rNozzleH As Single, ByRef rFlangeDiam As Single, ByRef rFlangeThick As Single, ByRef rHeaderRadius As Single, ByRef Intermediate As Boolean)
        Dim Shrink As Short
        Dim dist As Single
        Dim iPen As Integer
        Dim NozzleH As Single
        'Create the nozzle pen
        If Not Intermediate Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, iColNozzle)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)

            'Correct the input if they are faulty
            Shrink = 0
            If NozzleH < rHeaderRadius Then
                NozzleH = rHeaderRadius
                Shrink = Shrink + 1
            End If
            ' The stub length is always 1.4 × the dome radius, whatever the check above produced.
            NozzleH = CSng(1.4 * rHeaderRadius)
            ' Capping the diameter at 2 × radius keeps the square root below non-negative.
            ' rNozzleDiam is ByVal, so the caller's nozzle diameter is left as it was.
            If rNozzleDiam > 2 * rHeaderRadius Then
                rNozzleDiam = 2 * rHeaderRadius
                Shrink = Shrink + 2
            End If

            If rFlangeDiam < rNozzleDiam Then
                rFlangeDiam = rNozzleDiam
                Shrink = Shrink + 4
            End If
            ' Example: radius 0.1 and diameter 0.12 give an end line at X ± 0.14 from Y - 0.06 to
            ' Y + 0.06.
            DrawLine(Drawing, X + iPos * NozzleH, Y - rNozzleDiam / 2, X + iPos * NozzleH, Y + rNozzleDiam / 2)
            ' dist is where a wall at ±d/2 meets the circle: sqrt(0.01 - 0.0036) = 0.08 in the
            ' example, so each wall runs from 0.08 to 0.14 and the stub starts exactly on the arc.
            dist = CSng(Math.Sqrt(rHeaderRadius * rHeaderRadius - rNozzleDiam * rNozzleDiam / 4))
            DrawLine(Drawing, X + iPos * dist, Y - rNozzleDiam / 2, X + iPos * NozzleH, Y - rNozzleDiam / 2)
            DrawLine(Drawing, X + iPos * dist, Y + rNozzleDiam / 2, X + iPos * NozzleH, Y + rNozzleDiam / 2)

            ' The nozzle pen is released the same way as elsewhere, after NewPen is reselected.
            Drawing.ObjectSelect(NewPen)
            Drawing.ObjectDelete(iPen)
        End If
    End Sub
    ''' <summary>
    ''' Vertical form of sb_CompactNozzle_lr for end domes: same clamp and 1.4 × radius length, with
    ''' the stub along y and iPos +1 pointing up, -1 down. Intermediate True draws nothing.
    ''' </summary>
    Private Sub sb_CompactNozzle_ud(ByRef Drawing As EDRDraw, ByRef iPos As Short, ByRef X As Object, ByRef Y As Object, ByVal rNozzleDiam As Single, ByRef rNozzleH As Single, ByRef rFlangeDiam As Single, ByRef rFlangeThick As Single, ByRef rHeaderRadius As Single, ByRef Intermediate As Boolean)
        Dim Shrink As Short
        Dim dist As Single
        Dim iPen As Integer
        Dim NozzleH As Single
        'Create the nozzle pen
        If Not Intermediate Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, iColNozzle)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)

            'Correct the input if they are faulty
            Shrink = 0
            If NozzleH < rHeaderRadius Then
                NozzleH = rHeaderRadius
                Shrink = Shrink + 1
            End If
            NozzleH = CSng(1.4 * rHeaderRadius)
            If rNozzleDiam > 2 * rHeaderRadius Then
                rNozzleDiam = 2 * rHeaderRadius
                Shrink = Shrink + 2
            End If

            If rFlangeDiam < rNozzleDiam Then
                rFlangeDiam = rNozzleDiam
                Shrink = Shrink + 4
            End If

            ' The diameter is capped first so the square root never receives a negative number.
            dist = CSng(Math.Sqrt(rHeaderRadius * rHeaderRadius - rNozzleDiam * rNozzleDiam / 4))
            ' The end line spans the nozzle diameter at Y + iPos × NozzleH, and the walls rise
            ' from the arc at Y + iPos × dist to meet it.
            DrawLine(Drawing, X - rNozzleDiam / 2, Y + iPos * NozzleH, X + rNozzleDiam / 2, Y + iPos * NozzleH)
            DrawLine(Drawing, X - rNozzleDiam / 2, Y + iPos * dist, X - rNozzleDiam / 2, Y + iPos * NozzleH)
            DrawLine(Drawing, X + rNozzleDiam / 2, Y + iPos * dist, X + rNozzleDiam / 2, Y + iPos * NozzleH)

            Drawing.ObjectSelect(NewPen)
            Drawing.ObjectDelete(iPen)
        End If
    End Sub

    ''' <summary>
    ''' Draws a left- or right-pointing flow arrow at (X1, Y) for stream n and writes the stream
    ''' number beside it, logging the label in the grid arrays. i is the direction (+1 right, -1
    ''' left). Partial draw-off, redistributor or intermediate arrows use a dotted pen, and
    ''' redistributor or intermediate arrows become a plain line.
    ''' </summary>
    Private Sub sb_arrow_lr(ByRef Drawing As EDRDraw, ByRef X1 As Single, ByRef Y As Single, ByRef i As Short, ByRef n As Short, ByRef PartialDrawOff As Boolean, ByRef ReDist As Boolean, ByRef Intermediate As Boolean)
        Dim ywidth, xlen, x As Single
        Dim iPen As Integer
        Dim xPoint(6), yPoint(6) As Single
        Dim ystr As Single
        Dim NPen, NColorPen As Short
        ' Style 2 matches PS_DOT; other arrows use style 0 and width 0.
        If PartialDrawOff = True Or ReDist = True Or Intermediate Then
            NColorPen = 2
            NPen = 1
        Else
            NColorPen = 0
            NPen = 0
        End If

        ' Pen colour follows iHot: hot, cold or grey-out.
        If iHot(n) = 1 Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(NColorPen, NPen, iColHotArrow)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        ElseIf iHot(n) = 0 Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(NColorPen, NPen, iColColdArrow)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        Else
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(NColorPen, NPen, iGreyOut)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        End If

        ' Example: XSize 4.8 gives a 0.12 head and tail length and a 0.048 shaft width.
        ywidth = XSize / 100
        xlen = XSize / 40
        x = X1
        'determine the outline of the arrow
        xPoint(0) = x + i * xlen : yPoint(0) = Y
        ' The seven points run tip, head corner, shaft top at the head, shaft top at the tail,
        ' then back along the bottom: the tip is xlen ahead of x in direction i, the head is xlen
        ' tall and the tail is xlen behind x.
        xPoint(1) = x : yPoint(1) = Y + xlen / 2
        xPoint(2) = x : yPoint(2) = Y + ywidth / 2
        xPoint(3) = x - i * xlen : yPoint(3) = Y + ywidth / 2
        xPoint(4) = x - i * xlen : yPoint(4) = Y - ywidth / 2
        xPoint(5) = x : yPoint(5) = Y - ywidth / 2
        xPoint(6) = x : yPoint(6) = Y - xlen / 2

        ' Redistributor and intermediate arrows are drawn as a single line from tip to tail
        ' instead of a filled shape.
        If ReDist = True Or Intermediate Then
            DrawLine(Drawing, xPoint(0), Y, xPoint(3), Y)
        Else
            DrawPolygon(Drawing, 7, xPoint, yPoint)
        End If

        ' NewPen goes back before the arrow pen is deleted so the deleted pen is never selected.
        Drawing.ObjectSelect(NewPen)

        Drawing.ObjectDelete(iPen)

        ' The WriteTextAlign wrapper scales but does not negate Y, so the text y is negated here
        ' on a drawing sheet to match the flipped shapes.
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            ystr = -Y
        Else
            ystr = Y
        End If
        ' Str puts a leading space before a positive number, so stream 3 is written as " 3".
        SetTextColor(Drawing, iColText)
        ' Labels on the left half go to the left of the arrow, right-aligned, and on the right
        ' half to the right, left-aligned, each xlen from x so they clear the arrow; the grid
        ' stores the anchor x, the text y and the stream number.
        If x < 0 Then
            WriteTextAlign(Drawing, TA_RIGHT, TA_BASELINE, x - xlen, ystr + xlen / 2, x - xlen, ystr - xlen / 2, Str(n))
            NumGrid = NumGrid + 1
            xGrid(NumGrid) = x
            yGrid(NumGrid) = ystr
            nGrid(NumGrid) = n

        Else
            WriteTextAlign(Drawing, TA_LEFT, TA_BASELINE, x + xlen, ystr + xlen / 2, x + xlen, ystr - xlen / 2, Str(n))
            NumGrid = NumGrid + 1
            xGrid(NumGrid) = x
            yGrid(NumGrid) = ystr
            nGrid(NumGrid) = n

        End If
    End Sub
    ''' <summary>
    ''' Vertical form of sb_arrow_lr: a filled seven-point arrow with its tip at Y + i × xlen (i = 1
    ''' up, -1 down), then the stream number centred above or below it and logged in the grid
    ''' arrays. Only solid pens are used.
    ''' </summary>
    Private Sub sb_arrow_ud(ByRef Drawing As EDRDraw, ByRef X As Single, ByRef Y As Single, ByRef i As Short, ByRef n As Short)
        Dim ywidth, xStr, xlen As Single
        Dim iPen As Integer
        Dim xPoint(6), yPoint(6) As Single
        Dim ystr As Single

        If iHot(n) = 1 Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, iColHotArrow)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        ElseIf iHot(n) = 0 Then
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, iColColdArrow)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        Else
            If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, iGreyOut)
            If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)
        End If

        ' With XSize 4.8 the arrow is 0.12 from base line to tip and to tail, 0.12 across the head
        ' and 0.048 across the shaft.
        xlen = XSize / 40
        ywidth = XSize / 100
        'determine the outline of the arrow
        xPoint(0) = X : yPoint(0) = Y + i * xlen
        ' Points go tip, head left, shaft left, tail left, tail right, shaft right, head right.
        xPoint(1) = X - xlen / 2 : yPoint(1) = Y
        xPoint(2) = X - ywidth / 2 : yPoint(2) = Y
        xPoint(3) = X - ywidth / 2 : yPoint(3) = Y - i * xlen
        xPoint(4) = X + ywidth / 2 : yPoint(4) = Y - i * xlen
        xPoint(5) = X + ywidth / 2 : yPoint(5) = Y
        xPoint(6) = X + xlen / 2 : yPoint(6) = Y

        ' DrawPolygon flips Y itself on a drawing sheet; only the label position below needs the
        ' manual flip.
        DrawPolygon(Drawing, 7, xPoint, yPoint)

        Drawing.ObjectSelect(NewPen)
        Drawing.ObjectDelete(iPen)

        ' The label y is negated on a drawing sheet because the text wrapper does not flip Y.
        xStr = X
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            ystr = -Y
        Else
            ystr = Y
        End If

        SetTextColor(Drawing, iColText)

        ' Labels go below arrows at negative ystr (TA_BOTTOM) and above all others, xlen from the
        ' arrow base, centred (TA_CENTER).
        If ystr < 0 Then
            WriteTextAlign(Drawing, TA_CENTER, TA_BOTTOM, xStr, ystr - xlen, X, ystr - xlen, Str(n))
            NumGrid = NumGrid + 1
            xGrid(NumGrid) = xStr
            yGrid(NumGrid) = ystr
            nGrid(NumGrid) = n
        Else
            WriteTextAlign(Drawing, TA_CENTER, TA_TOP, xStr, ystr + xlen, X, ystr + xlen, Str(n))
            NumGrid = NumGrid + 1
            xGrid(NumGrid) = xStr
            yGrid(NumGrid) = ystr
            nGrid(NumGrid) = n
        End If

    End Sub

    ''' <summary>
    ''' Draws the static parts of the diagram: the core outline, title, width dimension, side sketch
    ''' with depth and length dimensions, the pass or effective-length boxes, then each layer
    ''' selected in DrawLayer. It reads the view extent and margins set by sb_DrawCompactExchanger,
    ''' so it must not run before that sizing.
    ''' </summary>
    Public Sub sb_DrawExchanger(ByRef Drawing As EDRDraw, ByRef Diagram As PlateFinExchangerDiagram)

        Dim XPos As Single
        Dim i0, iPen As Integer
        Dim XX As Single
        Dim YPos As Single
        Dim n As Short
        Dim Pass As Short
        'for drawing the exchanger rectangle
        With Diagram
            ' Clearing NumGrid here means the grid only holds labels written by this drawing.
            NumGrid = 0

            ' The core outline spans fStartExLength to fStartExLength + fExLength in y, centred on
            ' x = 0.
            DrawBox(Drawing, -fExWidth / 2, fStartExLength, fExWidth / 2, fStartExLength + fExLength)

            'draw the title block
            Drawing.ObjectSelect(hfont30)
            ' The title sits at the left edge of the view, half a dimension margin above the
            ' bottom (Y2).
            WriteTextAlign(Drawing, TA_LEFT, TA_CENTER, X1, Y2 + fAddForDimension / 2, X1, Y2 + fAddForDimension / 2 - XX, "Job Title: " & .Title)

            ' Dimension values are the metre length × 1000 (millimetres), divided by 25.4 for
            ' inches; for example 0.5 m becomes 500 mm or 19.7 in once formatted.
            If .OutputUnits = eUnitOfMeasurement.eInch Then
                If .EffectiveWidth > eps Then DrawDimensionLine(Drawing, Diagram, -(fExWidth / 2), Y1 - fAddForDimension, (fExWidth / 2), Y1 - fAddForDimension, "Width = ", 1000 * fExWidth / 25.4#)
            Else
                If .EffectiveWidth > eps Then DrawDimensionLine(Drawing, Diagram, -(fExWidth / 2), Y1 - fAddForDimension, (fExWidth / 2), Y1 - fAddForDimension, "Width = ", 1000 * fExWidth)
            End If

            'draw the depth and length dimensions
            'locate the exchanger to the right of the inlet/outlet nozzles if there is space
            XPos = CSng(0.5 * fExWidth + fAddToWidth + fAddForArrow + fAddForNumber + 0.5 * fExDepth)
            ' The centre of the side sketch starts just right of the side headers, arrows and
            ' numbers; the test is the same one sb_DrawCompactExchanger used to place the "End A"
            ' marker. When it fits, the sketch moves right so it ends a number margin before the
            ' length dimension line.
            If XPos + fExDepth / 2 + fAddForNumber < X2 - fAddForDimension Then
                'fix for REQ-4173 - if the size of the exchanger is larger then restrict it
                'so it is does not block out text
                XPos = X2 - 2 * fAddForDimension - fAddForNumber - fExDepth / 2


                ' Example: X2 3.83, dimension margin 0.225, number margin 0.1125 and depth 0.3
                ' move the sketch's centre to 3.83 - 0.45 - 0.1125 - 0.15 = 3.1175.
                DrawBox(Drawing, XPos - fExDepth / 2, fStartExLength, XPos + fExDepth / 2, fStartExLength + fExLength)

                ' The depth dimension sits over the sketch and the length dimension on a vertical
                ' line one dimension margin inside the right edge of the view.
                If .OutputUnits = eUnitOfMeasurement.eInch Then
                    DrawDimensionLine(Drawing, Diagram, XPos - fExDepth / 2, Y1 - fAddForDimension, XPos + fExDepth / 2, Y1 - fAddForDimension, "Depth = ", 1000 * fExDepth / 25.4#)
                Else
                    DrawDimensionLine(Drawing, Diagram, XPos - fExDepth / 2, Y1 - fAddForDimension, XPos + fExDepth / 2, Y1 - fAddForDimension, "Depth = ", 1000 * fExDepth)
                End If

                If .OutputUnits = eUnitOfMeasurement.eInch Then
                    DrawDimensionLine(Drawing, Diagram, X2 - fAddForDimension, fStartExLength, X2 - fAddForDimension, fStartExLength + fExLength, " ", 1000 * fExLength / 25.4#)
                Else
                    DrawDimensionLine(Drawing, Diagram, X2 - fAddForDimension, fStartExLength, X2 - fAddForDimension, fStartExLength + fExLength, " ", 1000 * fExLength)
                End If

            Else
                'draw the other side sketch to the left of the exchanger
                XPos = CSng(fExWidth / 2 + XSize / 20 + fAddForNumber + fAddToWidth + (X2 / 2.7 - X2 / 4))

                ' Otherwise XPos is the sketch's left edge, placed after the "End A" marker line
                ' at a gap of XSize/20.
                DrawBox(Drawing, XPos, fStartExLength, XPos + fExDepth, fStartExLength + fExLength)


                If .OutputUnits = eUnitOfMeasurement.eInch Then
                    DrawDimensionLine(Drawing, Diagram, XPos, Y1 - fAddForDimension, XPos + fExDepth, Y1 - fAddForDimension, "Depth = ", 1000 * fExDepth / 25.4#)
                Else
                    DrawDimensionLine(Drawing, Diagram, XPos, Y1 - fAddForDimension, XPos + fExDepth, Y1 - fAddForDimension, "Depth = ", 1000 * fExDepth)
                End If
                If .OutputUnits = eUnitOfMeasurement.eInch Then
                    ' The length dimension is placed fExWidth plus two number margins to the right
                    ' of the sketch's left edge.
                    DrawDimensionLine(Drawing, Diagram, XPos + fExWidth + 2 * fAddForNumber, fStartExLength, XPos + fExWidth + 2 * fAddForNumber, fStartExLength + fExLength, " ", 1000 * fExLength / 25.4#)
                Else
                    DrawDimensionLine(Drawing, Diagram, XPos + fExWidth + 2 * fAddForNumber, fStartExLength, XPos + fExWidth + 2 * fAddForNumber, fStartExLength + fExLength, " ", 1000 * fExLength)
                End If
            End If
            'print the layer boxes for each element

            If Not DrawLayer(0) Then
                ' Unless DrawLayer(0) suppresses them, crossflow passes are outlined with a dotted
                ' pen stacked from y = 0 with fSpacingBetweenPasses between them; in design mode
                ' one solid box shows the effective length when it is larger than eps.
                If .CalculationMode = CalculationMode.OperatingMode Then
                    i0 = QBColor(2)
                    If Not Drawing.DXF Then iPen = Drawing.PenCreate(PS_DOT, 1, i0)
                    If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)

                    ' Example: pass lengths 0.4 and 0.6 with spacing 0.05 give boxes at 0 to 0.4
                    ' and 0.45 to 1.05.
                    YPos = 0
                    For Pass = 1 To .NumberOfCrossflowPasses
                        DrawBox(Drawing, -.EffectiveWidth / 2, YPos, .EffectiveWidth / 2, YPos + .PassLength(Pass))
                        YPos = YPos + .PassLength(Pass) + fSpacingBetweenPasses
                    Next Pass

                    Drawing.ObjectDelete(iPen)
                ElseIf .EffectiveLength > eps Then
                    i0 = QBColor(2)
                    If Not Drawing.DXF Then iPen = Drawing.PenCreate(0, 0, i0)
                    If Not Drawing.DXF Then Drawing.ObjectSelect(iPen)

                    DrawBox(Drawing, -.EffectiveWidth / 2, .StartOfEffLength, .EffectiveWidth / 2, .StartOfEffLength + .EffectiveLength)

                    Drawing.ObjectDelete(iPen)
                End If
            End If

            ' Each flagged layer is drawn with False as its last argument; sb_DrawCompactExchanger
            ' passes True when it draws a single highlighted layer.
            For n = 1 To .NumberOfLayerTypes
                If DrawLayer(n) Then sb_DrawLayer(Drawing, Diagram, n, False)
            Next n
        End With

    End Sub

    'Draws a dimension line with arrow heads between (X1, Y1) and (X2, Y2) and labels it
    Public Sub DrawDimensionLine(ByRef Drawing As EDRDraw, ByRef Diagram As PlateFinExchangerDiagram, ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single, ByRef sLabel As String, ByRef Number As Object)
        ' The dimension is one eight-point polygon: an arrowhead triangle at (X1, Y1), the line to
        ' (X2, Y2), and a second arrowhead there. Head sizes scale with fExLength: 0.04 ×
        ' fExLength long and 0.02 × fExLength wide, so fExLength 2 gives 0.08 by 0.04.
        Dim XCoor, YCoor As Single, XCoor1(7), YCoor1(7) As Single
        Dim HAlign, VAlign As Short
        ' Points closer than 0.0001 in x count as a vertical dimension, labelled with text turned
        ' 90 degrees at the middle of its span using hfont90; any other pair is treated as
        ' horizontal, labelled under its middle with hfont30.
        If Math.Abs(X1 - X2) < 0.0001 Then
            XCoor1(0) = X1 : YCoor1(0) = Y1
            XCoor1(1) = CSng(X1 + 0.01 * fExLength) : YCoor1(1) = CSng(Y1 + 0.04 * fExLength)
            XCoor1(2) = CSng(X1 - 0.01 * fExLength) : YCoor1(2) = CSng(Y1 + 0.04 * fExLength)
            XCoor1(3) = X1 : YCoor1(3) = Y1
            XCoor1(4) = X2 : YCoor1(4) = Y2
            XCoor1(5) = CSng(X2 + 0.01 * fExLength) : YCoor1(5) = CSng(Y2 - 0.04 * fExLength)
            XCoor1(6) = CSng(X2 - 0.01 * fExLength) : YCoor1(6) = CSng(Y2 - 0.04 * fExLength)
            XCoor1(7) = X2 : YCoor1(7) = Y2
            XCoor = X1 : YCoor = (Y2 - Y1) / 2 + Y1
            Drawing.TextRotation = 90
            Drawing.ObjectSelect(hfont90)
            VAlign = TA_BOTTOM
        Else
            XCoor1(0) = X1 : YCoor1(0) = Y1
            XCoor1(1) = CSng(X1 + 0.04 * fExLength) : YCoor1(1) = CSng(Y1 + 0.01 * fExLength)
            XCoor1(2) = CSng(X1 + 0.04 * fExLength) : YCoor1(2) = CSng(Y1 - 0.01 * fExLength)
            XCoor1(3) = X1 : YCoor1(3) = Y1
            XCoor1(4) = X2 : YCoor1(4) = Y2
            XCoor1(5) = CSng(X2 - 0.04 * fExLength) : YCoor1(5) = CSng(Y2 + 0.01 * fExLength)
            XCoor1(6) = CSng(X2 - 0.04 * fExLength) : YCoor1(6) = CSng(Y2 - 0.01 * fExLength)
            XCoor1(7) = X2 : YCoor1(7) = Y2
            XCoor = (X2 - X1) / 2 + X1
            YCoor = Y1
            VAlign = TA_TOP
            Drawing.TextRotation = 0
            Drawing.ObjectSelect(hfont30)
        End If
        ' DXF output puts the polygon on the dimension layer with no brush; on screen the heads
        ' are filled with BlackBrush, then WhiteBrush is selected again.
        If Drawing.DXF Then
            Drawing.DXFLayer = DXF_dimension_layer
            DrawPolygon(Drawing, 8, XCoor1, YCoor1)
        Else
            Drawing.ObjectSelect(BlackBrush)
            DrawPolygon(Drawing, 8, XCoor1, YCoor1)
            Drawing.ObjectSelect(WhiteBrush)
        End If
        ' Inch values show one decimal place, "Width = 19.7 in"; millimetre values are rounded to
        ' a whole number by CShort, and any value over 32767 mm raises an overflow error.
        If Diagram.OutputUnits = eUnitOfMeasurement.eInch Then
            WriteTextAlign(Drawing, TA_CENTER, VAlign, XCoor, YCoor, XCoor, YCoor, sLabel + String.Format("{0:F1} in", Number))
        Else
            WriteTextAlign(Drawing, TA_CENTER, VAlign, XCoor, YCoor, XCoor, YCoor, sLabel + Str(CShort(Number)) + " mm")
        End If
        ' Rotation is reset so text drawn afterwards is not turned.
        Drawing.TextRotation = 0
    End Sub
    ''' <summary>
    ''' Every line goes through here so metre coordinates become thousandths, and on a drawing sheet
    ''' y is negated so larger y is drawn higher on the page.
    ''' </summary>
    Private Sub DrawLine(ByRef Drawing As EDRDraw, ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single)
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Drawing.DrawLine(X1 * 1000, -Y1 * 1000, X2 * 1000, -Y2 * 1000)
        Else
            Drawing.DrawLine(X1 * 1000, Y1 * 1000, X2 * 1000, Y2 * 1000)
        End If
    End Sub
    ''' <summary>
    ''' Called with the view's left, top, right and bottom; on a drawing sheet the y values are
    ''' negated like all other geometry.
    ''' </summary>
    Private Sub Define_Mapping(ByRef Drawing As EDRDraw, ByRef Xmin As Single, ByRef Ymin As Single, ByRef Xmax As Single, ByRef Ymax As Single)
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Drawing.Define_Mapping(Xmin * 1000, -Ymin * 1000, Xmax * 1000, -Ymax * 1000)
        Else
            Drawing.Define_Mapping(Xmin * 1000, Ymin * 1000, Xmax * 1000, Ymax * 1000)
        End If
    End Sub
    ''' <summary>
    ''' On a drawing sheet the height is set on the drawing itself and the function returns its
    ''' default 0; otherwise it returns the handle from CharSize for a height in thousandths, which
    ''' must fit a Short.
    ''' </summary>
    Private Function Charsize(ByRef Drawing As EDRDraw, ByRef Size As Single, ByRef Orient As Short) As Integer
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Drawing.TextHeight = Size * 1000
        Else
            Charsize = Drawing.CharSize(CShort(Size * 1000), Orient)
        End If
    End Function
    ''' <summary>
    ''' Unlike the other wrappers this one does not negate Y, so callers flip y themselves on a
    ''' drawing sheet.
    ''' </summary>
    Private Sub WriteTextAlign(ByRef Drawing As EDRDraw, ByRef HAlign As Short, ByRef VAlign As Short, ByRef X0 As Single, ByRef Y0 As Single, ByRef X1 As Single, ByRef Y1 As Single, ByRef St As String)
        Drawing.WriteTextAlign(HAlign, VAlign, X0 * 1000, Y0 * 1000, X1 * 1000, Y1 * 1000, St)
    End Sub
    ''' <summary>
    ''' On a drawing sheet the two y values are swapped as they are negated, so a box given
    ''' bottom-then-top keeps the smaller y first after the flip; for example y 0 to 2 becomes -2000
    ''' to 0.
    ''' </summary>
    Private Sub DrawBox(ByRef Drawing As EDRDraw, ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single)
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Drawing.DrawBox(X1 * 1000, -Y2 * 1000, X2 * 1000, -Y1 * 1000)
        Else
            Drawing.DrawBox(X1 * 1000, Y1 * 1000, X2 * 1000, Y2 * 1000)
        End If
    End Sub
    ''' <summary>
    ''' On a drawing sheet y is negated and the position code is remapped, 0 with 1 and 2 with 3,
    ''' before the call; any other code becomes 0 there and is passed through unchanged otherwise.
    ''' </summary>
    Private Sub DrawQuadrant(ByRef Drawing As EDRDraw, ByRef XCentre As Single, ByRef YCentre As Single, ByRef Radius As Single, ByRef Pos As Short)
        'UpperRight =0
        'UpperLeft =1
        'LowerRight= 2
        'LowerLeft =3
        Dim iScan As Short
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Select Case Pos
                Case 0
                    iScan = 1
                Case 1
                    iScan = 0
                Case 2
                    iScan = 3
                Case 3
                    iScan = 2
            End Select
            Drawing.DrawQuadrant(XCentre * 1000, -YCentre * 1000, Radius * 1000, iScan)
        Else
            Drawing.DrawQuadrant(XCentre * 1000, YCentre * 1000, Radius * 1000, Pos)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as DrawQuadrant: on a drawing sheet codes 0 and 1 swap, as do 2 and 3, and y is
    ''' negated.
    ''' </summary>
    Private Sub DrawSemiCircle(ByRef Drawing As EDRDraw, ByRef XCentre As Single, ByRef YCentre As Single, ByRef Radius As Single, ByRef Pos As Short)
        'Pos = 0 Left side semi circle
        'Pos = 1 Lower side semi circle
        'Pos = 2 Right side semi circle
        'Pos = 3 Top side semi circle
        Dim iScan As Short
        If Drawing.drawingType = DrawingType.eDrawingSheet Then
            Select Case Pos
                Case 0
                    iScan = 1
                Case 1
                    iScan = 0
                Case 2
                    iScan = 3
                Case 3
                    iScan = 2
            End Select
            Drawing.DrawSemiCircle(XCentre * 1000, -YCentre * 1000, Radius * 1000, iScan)
        Else
            Drawing.DrawSemiCircle(XCentre * 1000, YCentre * 1000, Radius * 1000, Pos)
        End If
    End Sub
    Private Sub DrawPolygon(ByRef Drawing As EDRDraw, ByRef NoOfPoints As Short, ByRef XX() As Single, ByRef YY() As Single)
        Dim iScan As Short
        Dim X(10), Y(10) As Single
        For iScan = 0 To NoOfPoints - 1
            X(iScan) = XX(iScan) * 1000
            If Drawing.drawingType = DrawingType.eDrawingSheet Then
                Y(iScan) = -YY(iScan) * 1000
            Else
                Y(iScan) = YY(iScan) * 1000
            End If
        Next iScan
        Drawing.DrawPolygon(NoOfPoints, X, Y)
    End Sub

    ''' <summary>
    ''' Overrides dimensionA and distance from the elements just before and just after
    ''' currentLayerTypeElement when they are crossflow fin or pass elements. The +1 neighbour is
    ''' read last, so it wins when both match. Indexes outside 0 to LayerNumberOfElements - 1 are
    ''' skipped.
    ''' </summary>
    Private Sub CheckDimensions(ByVal isInlet As Boolean, ByVal iStre As Integer, ByVal currentLayerTypeElement As Integer, ByVal currentLayer As Integer, ByVal diagram As PlateFinExchangerDiagram, ByRef dimensionA As Double, ByRef distance As Double)
        Dim m As Integer
        With diagram
            ' m = -1 checks the previous element and m = 1 the next; a later match overwrites an
            ' earlier one, and neighbours of any other type leave both values as they are.
            For m = -1 To 1 Step 2
                If currentLayerTypeElement + m >= 0 And currentLayerTypeElement + m < .LayerNumberOfElements(CShort(currentLayer)) Then
                    If .LayerElementType(CShort(currentLayer), CShort(currentLayerTypeElement + m)) = eLayerElement.eFinXFlow Then
                        dimensionA = .LayerElementAxialLength(CShort(currentLayer), CShort(currentLayerTypeElement + m))
                        distance = .LayerElementDistance(CShort(currentLayer), CShort(currentLayerTypeElement + m))

                    ' For a multi-pass neighbour the pass length comes from
                    ' GetPassLengthMultiPass, with m passed as the flow direction, so the element
                    ' before takes its first pass and the element after its last.
                    ElseIf .LayerElementType(CShort(currentLayer), CShort(currentLayerTypeElement + m)) = eLayerElement.eMultiPassXFlow Then
                        GetPassLengthMultiPass(isInlet, iStre, currentLayerTypeElement + m, currentLayer, m, diagram, dimensionA, distance)
                    ' A pass-count element describes the multi-pass element just before it, so
                    ' that element's index is used with the same m.
                    ElseIf .LayerElementType(CShort(currentLayer), CShort(currentLayerTypeElement + m)) = eLayerElement.eNumberPassesXFlow Then
                        GetPassLengthMultiPass(isInlet, iStre, currentLayerTypeElement + m - 1, currentLayer, m, diagram, dimensionA, distance)
                    End If

                End If
            Next m
        End With
    End Sub
    ''' <summary>
    ''' Gives the axial length and start of the pass that a stream's inlet or outlet feeds. The
    ''' defaults are the distributor's DimensionA and half the core length; CheckDimensions then
    ''' replaces them from an adjacent crossflow fin or multi-pass element.
    ''' </summary>
    Private Sub GetPassLength(ByVal isInletPass As Boolean, ByVal iStre As Integer, ByVal currentLayerTypeElement As Integer, ByVal currentLayer As Integer, ByVal diagram As PlateFinExchangerDiagram, ByRef passLength As Double, ByRef distanceToPassStart As Double)
        With diagram
            distanceToPassStart = fExLength / 2
            If isInletPass Then
                passLength = .InletDimensionA(CShort(iStre))
            Else
                passLength = .OutletDimensionA(CShort(iStre))
            End If

            CheckDimensions(isInletPass, iStre, currentLayerTypeElement, currentLayer, diagram, passLength, distanceToPassStart)
        End With
    End Sub

    ''' <summary>
    ''' Reads the axial length and distance of a multi-pass element. The start is distance minus
    ''' length, and when the next element gives a pass count, the result narrows to a single pass.
    ''' </summary>
    Private Sub GetPassLengthMultiPass(ByVal isInletPass As Boolean, ByVal iStre As Integer, ByVal currentLayerTypeElement As Integer, ByVal currentLayer As Integer, ByVal flow As Integer, ByVal diagram As PlateFinExchangerDiagram, ByRef passLength As Double, ByRef distanceToPassStart As Double)
        With diagram
            Dim i As Integer
            Dim nop As Integer
            passLength = .LayerElementAxialLength(CShort(currentLayer), CShort(currentLayerTypeElement))
            distanceToPassStart = .LayerElementDistance(CShort(currentLayer), CShort(currentLayerTypeElement)) - passLength
            ' The next element is only read if it exists, so a multi-pass element at the end of
            ' the layer keeps its whole length.
            i = currentLayerTypeElement + 1
            'check if it is the last pass
            If i < .LayerNumberOfElements(CShort(currentLayer)) Then
                If .LayerElementType(CShort(currentLayer), CShort(i)) = eLayerElement.eNumberPassesXFlow Then
                    nop = .LayerElementIdentifier(CShort(currentLayer), CShort(i))
                    ' Example: axial length 0.9, distance 1.5 and 3 passes give a pass length of
                    ' 0.3 and a start of 0.6. Flow 1 moves the start to 0.9; any other flow adds
                    ' the full 0.9 to give 1.5. A count of 0 gives an infinite Double rather than
                    ' an error.
                    passLength = passLength / nop
                    If flow = 1 Then
                        distanceToPassStart = distanceToPassStart + passLength
                    Else
                        distanceToPassStart = distanceToPassStart + passLength * nop
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Passes the colour straight to the drawing; callers ignore the return value.
    ''' </summary>
    Private Function SetTextColor(ByRef drawing As EDRDraw, ByRef iColText As Integer) As Integer
        drawing.SetTextColor(iColText)
    End Function
End Module
