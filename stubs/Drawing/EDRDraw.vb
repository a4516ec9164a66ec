' Stand-in for the outside drawing library's EDRDraw: GDI-like pens, brushes and fonts chosen by
' handle, drawing in drawing units onto a DrawingBox or, while DXF is set, into the DXF file that
' OpenFile names.

Namespace Global.DORLAZADrawUtils

    ''' <summary>
    ''' A new EDRDraw (0) draws with y up; eDrawingSheet is the y-down drawing sheet.
    ''' </summary>
    Public Enum DrawingType
        eDrawingSheet = 1
    End Enum

    Public Class EDRDraw

        ''' <summary>
        ''' A pen ("P"c), brush ("B"c) or font ("F"c). Colour is a QBColor value (&amp;H00BBGGRR). Size
        ''' is a font's height in drawing units, 0 for the system font.
        ''' </summary>
        Private Class GdiObject
            Public Kind As Char
            Public Style As Short
            Public Width As Short
            Public Colour As Integer
            Public Size As Single
        End Class

        Private Const PS_DOT As Short = 2
        Private Const SystemFontPixels As Double = 12
        ''' <summary>
        ''' Stock object i has handle i + 1, so no handle is 0. Made objects and files follow.
        ''' </summary>
        Private Const LastStockHandle As Integer = 20

        Private ReadOnly Objects As New Dictionary(Of Integer, GdiObject)
        Private ReadOnly Files As New Dictionary(Of Integer, String)
        Private NextHandle As Integer = LastStockHandle
        Private Pen, Brush, Font As GdiObject
        Private TextColour As Integer
        Private XLeft, YTop, XRight, YBottom As Single
        Private DxfFileName As String
        Private DxfEntities As Text.StringBuilder

        Public Property Draw As DrawingBox
        Public Property DXF As Boolean
        Public Property DXFTextHeight As Single
        Public Property DXFTextRot As Single
        Public Property DXFLayer As Short
        Public Property drawingType As DrawingType
        Public Property TextHeight As Single
        Public Property TextRotation As Single

        Public Sub New()
            Stock(0, "B"c, &HFFFFFF)   ' WHITE_BRUSH
            Stock(4, "B"c, 0)          ' BLACK_BRUSH
            Stock(6, "P"c, &HFFFFFF)   ' WHITE_PEN
            Stock(7, "P"c, 0)          ' BLACK_PEN
            Stock(13, "F"c, 0)         ' SYSTEM_FONT
            Pen = Objects(8)
            Brush = Objects(1)
            Font = Objects(14)
        End Sub

#Region "Pens, brushes, fonts and files"

        Private Sub Stock(Index As Short, Kind As Char, Colour As Integer)
            Objects(Index + 1) = New GdiObject With {.Kind = Kind, .Colour = Colour}
        End Sub

        Private Function NewHandle() As Integer
            NextHandle += 1
            Return NextHandle
        End Function

        Public Function StockObjectSelect(Index As Short) As Integer
            ObjectSelect(Index + 1)
            Return Index + 1
        End Function

        Public Function PenCreate(Style As Short, Width As Short, Colour As Integer) As Integer
            PenCreate = NewHandle()
            Objects(PenCreate) = New GdiObject With {.Kind = "P"c, .Style = Style, .Width = Width, .Colour = Colour}
        End Function

        ''' <summary>
        ''' A font Size drawing units high. Text turns with TextRotation, not with Orientation.
        ''' </summary>
        Public Function CharSize(Size As Short, Orientation As Short) As Integer
            CharSize = NewHandle()
            Objects(CharSize) = New GdiObject With {.Kind = "F"c, .Size = Size}
        End Function

        ''' <summary>
        ''' A handle that was never made, or was deleted, selects nothing.
        ''' </summary>
        Public Sub ObjectSelect(Handle As Integer)
            Dim Item As GdiObject = Nothing
            If Not Objects.TryGetValue(Handle, Item) Then Return
            Select Case Item.Kind
                Case "P"c
                    Pen = Item
                Case "B"c
                    Brush = Item
                Case Else
                    Font = Item
            End Select
        End Sub

        ''' <summary>
        ''' Stock objects are never deleted. The selected object stays in use until another is
        ''' selected.
        ''' </summary>
        Public Sub ObjectDelete(Handle As Integer)
            If Handle > LastStockHandle Then Objects.Remove(Handle)
        End Sub

        Public Function SetTextColor(Colour As Integer) As Integer
            SetTextColor = TextColour
            TextColour = Colour
        End Function

        ''' <summary>
        ''' While DXF is set, drawing goes to the file sFileName, written by CloseFile.
        ''' </summary>
        Public Sub OpenFile(sFileName As String)
            DxfFileName = sFileName
            DxfEntities = New Text.StringBuilder()
        End Sub

        ''' <summary>
        ''' Writes the DXF file and returns its handle.
        ''' </summary>
        Public Function CloseFile() As Integer
            IO.File.WriteAllText(DxfFileName, "0" & vbLf & "SECTION" & vbLf & "2" & vbLf & "ENTITIES" & vbLf &
                                 DxfEntities.ToString() & "0" & vbLf & "ENDSEC" & vbLf & "0" & vbLf & "EOF" & vbLf)
            DxfEntities = Nothing
            CloseFile = NewHandle()
            Files(CloseFile) = DxfFileName
        End Function

        Public Sub DeleteFile(Handle As Integer)
            Files.Remove(Handle)
        End Sub

#End Region

#Region "Drawing"

        ''' <summary>
        ''' The drawing-unit window that fills the DrawingBox's DiagramWidth by DiagramHeight. With
        ''' yTop above yBottom, y is up.
        ''' </summary>
        Public Sub Define_Mapping(xLeft As Single, yTop As Single, xRight As Single, yBottom As Single)
            Me.XLeft = xLeft
            Me.YTop = yTop
            Me.XRight = xRight
            Me.YBottom = yBottom
        End Sub

        Private Function ToScreen(X As Double, Y As Double) As Point
            Return New Point((X - XLeft) / (XRight - XLeft) * Draw.DiagramWidth, (Y - YTop) / (YBottom - YTop) * Draw.DiagramHeight)
        End Function

        Public Sub DrawLine(X1 As Single, Y1 As Single, X2 As Single, Y2 As Single)
            If DXF Then
                Entity("LINE", 10, X1, 20, Y1, 11, X2, 21, Y2)
            Else
                Dim P1 = ToScreen(X1, Y1), P2 = ToScreen(X2, Y2)
                Add(New Line With {.X1 = P1.X, .Y1 = P1.Y, .X2 = P2.X, .Y2 = P2.Y})
            End If
        End Sub

        Public Sub DrawBox(X1 As Single, Y1 As Single, X2 As Single, Y2 As Single)
            Outline(4, {X1, X2, X2, X1}, {Y1, Y1, Y2, Y2}, Nothing)
        End Sub

        ''' <summary>
        ''' Filled with the selected brush on screen; its edges in DXF.
        ''' </summary>
        Public Sub DrawPolygon(NoOfPoints As Short, X() As Single, Y() As Single)
            Outline(NoOfPoints, X, Y, New SolidColorBrush(ToColor(Brush.Colour)))
        End Sub

        Private Sub Outline(NoOfPoints As Short, X() As Single, Y() As Single, Fill As Brush)
            Dim i As Integer
            If DXF Then
                For i = 0 To NoOfPoints - 1
                    DrawLine(X(i), Y(i), X((i + 1) Mod NoOfPoints), Y((i + 1) Mod NoOfPoints))
                Next i
            Else
                Dim Shape As New Polygon With {.Fill = Fill}
                For i = 0 To NoOfPoints - 1
                    Shape.Points.Add(ToScreen(X(i), Y(i)))
                Next i
                Add(Shape)
            End If
        End Sub

        ''' <summary>
        ''' Pos (y up): 0 lower-right, 1 lower-left, 2 upper-left, 3 upper-right quarter.
        ''' </summary>
        Public Sub DrawQuadrant(XCentre As Single, YCentre As Single, Radius As Single, Pos As Short)
            Arc(XCentre, YCentre, Radius, Pos, 90)
        End Sub

        ''' <summary>
        ''' Pos (y up): 0 right, 1 lower, 2 left, 3 upper half.
        ''' </summary>
        Public Sub DrawSemiCircle(XCentre As Single, YCentre As Single, Radius As Single, Pos As Short)
            Arc(XCentre, YCentre, Radius, Pos, 180)
        End Sub

        ''' <summary>
        ''' Sweep degrees anticlockwise (y up), starting at 90 × (3 - Pos) degrees.
        ''' </summary>
        Private Sub Arc(XCentre As Single, YCentre As Single, Radius As Single, Pos As Short, Sweep As Single)
            Dim StartAngle As Single = 90 * (3 - Pos)
            If DXF Then
                Entity("ARC", 10, XCentre, 20, YCentre, 40, Radius, 50, StartAngle, 51, StartAngle + Sweep)
            Else
                Dim A0 = StartAngle * Math.PI / 180, A1 = (StartAngle + Sweep) * Math.PI / 180
                Dim Figure As New PathFigure With {.StartPoint = ToScreen(XCentre + Radius * Math.Cos(A0), YCentre + Radius * Math.Sin(A0))}
                Figure.Segments.Add(New ArcSegment(ToScreen(XCentre + Radius * Math.Cos(A1), YCentre + Radius * Math.Sin(A1)),
                                                   New Size(Radius * Draw.DiagramWidth / Math.Abs(XRight - XLeft), Radius * Draw.DiagramHeight / Math.Abs(YBottom - YTop)),
                                                   0, False, SweepDirection.Counterclockwise, True))
                Dim Geometry As New PathGeometry()
                Geometry.Figures.Add(Figure)
                Add(New Path With {.Data = Geometry})
            End If
        End Sub

        ''' <summary>
        ''' Writes St at the midpoint of (X0, Y0) and (X1, Y1). HAlign: 0 left, 2 right, 6 centre.
        ''' VAlign (y up): 0 the text stands above the point, 8 it hangs below it, 24 the point is on
        ''' the baseline, 6 on the middle. TextRotation 90 makes text that reads upwards.
        ''' </summary>
        Public Sub WriteTextAlign(HAlign As Short, VAlign As Short, X0 As Single, Y0 As Single, X1 As Single, Y1 As Single, St As String)
            Dim X As Single = (X0 + X1) / 2, Y As Single = (Y0 + Y1) / 2
            If DXF Then
                ' DXF justification: 72 is 0 left, 1 centre, 2 right; 73 is 0 baseline, 1 bottom,
                ' 2 middle, 3 top.
                Entity("TEXT", 10, X, 20, Y, 40, DXFTextHeight, 1, St, 50, DXFTextRot + TextRotation,
                       72, Math.Max(0, Array.IndexOf(New Short() {0, 6, 2}, HAlign)),
                       11, X, 21, Y, 73, Math.Max(0, Array.IndexOf(New Short() {24, 0, 6, 8}, VAlign)))
                Exit Sub
            End If
            Dim Height As Single = If(drawingType = DrawingType.eDrawingSheet, TextHeight, Font.Size)
            Dim Pixels As Double = If(Height > 0, Height * Draw.DiagramHeight / Math.Abs(YBottom - YTop), SystemFontPixels)
            ' Before the DrawingBox has a size, text has no size either.
            If Not Pixels > 0 Then Exit Sub
            Dim Block As New TextBlock With {.Text = St, .Foreground = New SolidColorBrush(ToColor(TextColour)), .FontSize = Pixels}
            Block.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            ' The anchor's place in the text block, as an offset from the point.
            Dim dX, dY As Double
            Select Case HAlign
                Case 2
                    dX = -Block.DesiredSize.Width
                Case 6
                    dX = -Block.DesiredSize.Width / 2
            End Select
            Select Case VAlign
                Case 0
                    dY = -Block.DesiredSize.Height
                Case 6
                    dY = -Block.DesiredSize.Height / 2
                Case 24
                    dY = -Block.FontFamily.Baseline * Block.FontSize
            End Select
            Dim Anchor = ToScreen(X, Y)
            Canvas.SetLeft(Block, Anchor.X + dX)
            Canvas.SetTop(Block, Anchor.Y + dY)
            Block.RenderTransform = New RotateTransform(-TextRotation, -dX, -dY)
            Draw.Sheet.Children.Add(Block)
        End Sub

        ''' <summary>
        ''' Strokes the shape with the selected pen and puts it on the DrawingBox.
        ''' </summary>
        Private Sub Add(Shape As Shape)
            Shape.Stroke = New SolidColorBrush(ToColor(Pen.Colour))
            Shape.StrokeThickness = Math.Max(1, Pen.Width)
            If Pen.Style = PS_DOT Then Shape.StrokeDashArray = New DoubleCollection(New Double() {1, 2})
            Draw.Sheet.Children.Add(Shape)
        End Sub

        Private Shared Function ToColor(Colour As Integer) As Color
            Return Color.FromRgb(CByte(Colour And &HFF), CByte((Colour >> 8) And &HFF), CByte((Colour >> 16) And &HFF))
        End Function

        ''' <summary>
        ''' Appends a DXF entity on layer DXFLayer, from pairs of group code and value.
        ''' </summary>
        Private Sub Entity(Kind As String, ParamArray Groups() As Object)
            Dim i As Integer
            DxfEntities.Append("0" & vbLf & Kind & vbLf & "8" & vbLf & DXFLayer & vbLf)
            For i = 0 To Groups.Length - 1 Step 2
                DxfEntities.Append(Groups(i) & vbLf & Convert.ToString(Groups(i + 1), CultureInfo.InvariantCulture) & vbLf)
            Next i
        End Sub

#End Region

    End Class

End Namespace
