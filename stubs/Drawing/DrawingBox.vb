' Stand-in for the outside drawing library's DrawingBox: the WPF panel that EDRDraw draws its
' shapes on. It zooms about the visible centre inside scroll bars, and saves, copies and prints
' what is drawn.

Namespace Global.AspenTech.EDR.Drawing

    ''' <summary>
    ''' The image formats DrawingBox.Save writes.
    ''' </summary>
    Public Enum FileType
        BITMAP
        PNG
        JPEG
        GIF
        TIFF
        WMP
    End Enum

    Public Class DrawingBox
        Inherits Grid

        Public Enum DrawingOrientation
            Portrait
            Landscape
        End Enum

        ''' <summary>
        ''' The shapes lie on Sheet, DiagramWidth by DiagramHeight pixels. Zoomer scales it inside
        ''' Scroller.
        ''' </summary>
        Friend ReadOnly Sheet As New Canvas With {.Width = 0, .Height = 0, .Background = Brushes.White, .ClipToBounds = True}
        Private ReadOnly Scale As New ScaleTransform(1, 1)
        Private ReadOnly Zoomer As New Border With {.Child = Sheet, .LayoutTransform = Scale,
                                                    .HorizontalAlignment = HorizontalAlignment.Left,
                                                    .VerticalAlignment = VerticalAlignment.Top}
        Private ReadOnly Scroller As New ScrollViewer With {.Content = Zoomer,
                                                            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                                                            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Private ZoomCentre As Point

        Public Property IsPrinting As Boolean
        Public Property PreferredAspectRatio As Double = 1
        Public Property PreviousZoomFactor As Double = 1
        Public Property CurrentZoomFactor As Double = 1

        Public Sub New()
            Children.Add(Scroller)
        End Sub

        Public Property DiagramWidth As Double
            Get
                Return Sheet.Width
            End Get
            Set(value As Double)
                Sheet.Width = value
            End Set
        End Property

        Public Property DiagramHeight As Double
            Get
                Return Sheet.Height
            End Get
            Set(value As Double)
                Sheet.Height = value
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return CType(Sheet.Background, SolidColorBrush).Color
            End Get
            Set(value As Color)
                Sheet.Background = New SolidColorBrush(value)
            End Set
        End Property

        Public Sub Cls()
            Sheet.Children.Clear()
        End Sub

        Public Sub RefreshDiagramOnSizeChanged()
            Sheet.InvalidateMeasure()
        End Sub

        Public Sub EnableScrollBar(enable As Boolean)
            Dim visibility = If(enable, ScrollBarVisibility.Auto, ScrollBarVisibility.Hidden)
            Scroller.HorizontalScrollBarVisibility = visibility
            Scroller.VerticalScrollBarVisibility = visibility
        End Sub

#Region "Zoom"

        ''' <summary>
        ''' The middle of the visible part, in the drawing's own (unzoomed) pixels.
        ''' </summary>
        Public ReadOnly Property ScreenCenter As Point
            Get
                Return New Point((Scroller.HorizontalOffset + Scroller.ViewportWidth / 2) / Scale.ScaleX,
                                 (Scroller.VerticalOffset + Scroller.ViewportHeight / 2) / Scale.ScaleY)
            End Get
        End Property

        ''' <summary>
        ''' Scales the drawing by factor. The Update...ScrollbarInfo calls then bring centre, in
        ''' unzoomed pixels, to the middle of the view.
        ''' </summary>
        Public Sub Zoom(factor As Double, centre As Point)
            Scale.ScaleX = factor
            Scale.ScaleY = factor
            ZoomCentre = centre
        End Sub

        Public Sub UpdateHorizontalScrollbarInfo()
            Scroller.UpdateLayout()
            Scroller.ScrollToHorizontalOffset(ZoomCentre.X * Scale.ScaleX - Scroller.ViewportWidth / 2)
        End Sub

        Public Sub UpdateVerticalScrollbarInfo()
            Scroller.UpdateLayout()
            Scroller.ScrollToVerticalOffset(ZoomCentre.Y * Scale.ScaleY - Scroller.ViewportHeight / 2)
        End Sub

        Public Sub ResetZoom()
            ZoomTo(1, New Point(0, 0))
        End Sub

        ''' <summary>
        ''' Makes factor the current zoom, about centre, and brings the scroll bars to it.
        ''' </summary>
        Friend Sub ZoomTo(factor As Double, centre As Point)
            PreviousZoomFactor = CurrentZoomFactor
            CurrentZoomFactor = factor
            Zoom(factor, centre)
            UpdateHorizontalScrollbarInfo()
            UpdateVerticalScrollbarInfo()
        End Sub

#End Region

#Region "Save, copy and print"

        Public Sub Save(fileName As String, type As FileType)
            Dim encoder As BitmapEncoder
            Select Case type
                Case FileType.BITMAP
                    encoder = New BmpBitmapEncoder()
                Case FileType.PNG
                    encoder = New PngBitmapEncoder()
                Case FileType.JPEG
                    encoder = New JpegBitmapEncoder()
                Case FileType.GIF
                    encoder = New GifBitmapEncoder()
                Case FileType.TIFF
                    encoder = New TiffBitmapEncoder()
                Case Else
                    encoder = New WmpBitmapEncoder()
            End Select
            encoder.Frames.Add(BitmapFrame.Create(Snapshot()))
            Using stream = IO.File.Create(fileName)
                encoder.Save(stream)
            End Using
        End Sub

        Public Sub PutIntoClipboard()
            Clipboard.SetImage(Snapshot())
        End Sub

        ''' <summary>
        ''' Prints the drawing as large as it fits on the page chosen in the print dialog.
        ''' </summary>
        Public Sub Print(orientation As DrawingOrientation)
            Dim dialog As New PrintDialog()
            If orientation = DrawingOrientation.Portrait Then
                dialog.PrintTicket.PageOrientation = System.Printing.PageOrientation.Portrait
            Else
                dialog.PrintTicket.PageOrientation = System.Printing.PageOrientation.Landscape
            End If
            If dialog.ShowDialog() Then
                Dim fit = Math.Min(dialog.PrintableAreaWidth / DiagramWidth, dialog.PrintableAreaHeight / DiagramHeight)
                dialog.PrintVisual(Picture(fit * DiagramWidth, fit * DiagramHeight), "Exchanger diagram")
            End If
        End Sub

        ''' <summary>
        ''' The drawing at its own size, whatever the zoom.
        ''' </summary>
        Private Function Snapshot() As BitmapSource
            Dim bitmap As New RenderTargetBitmap(CInt(Math.Max(1, DiagramWidth)), CInt(Math.Max(1, DiagramHeight)), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(Picture(DiagramWidth, DiagramHeight))
            Return bitmap
        End Function

        ''' <summary>
        ''' The drawing scaled to width by height.
        ''' </summary>
        Private Function Picture(width As Double, height As Double) As DrawingVisual
            Dim visual As New DrawingVisual()
            Dim brush As New VisualBrush(Sheet) With {.Stretch = Stretch.Fill,
                                                      .ViewboxUnits = BrushMappingMode.Absolute,
                                                      .Viewbox = New Rect(0, 0, DiagramWidth, DiagramHeight)}
            Using context = visual.RenderOpen()
                context.DrawRectangle(brush, Nothing, New Rect(0, 0, width, height))
            End Using
            Return visual
        End Function

#End Region

    End Class

End Namespace
