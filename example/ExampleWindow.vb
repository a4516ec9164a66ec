' Example host: a window that plays the host shell's part. It fills one PlateFinExchangerDiagram
' with a sample exchanger and calls the control's jobs from a toolbar.
Public Class ExampleWindow
    Inherits Window

    Private Const ZoomStep As Double = 1.25

    Private WithEvents Exchanger As New PlateFinExchangerDiagram()
    Private ReadOnly LayerBox As New ComboBox()
    Private ReadOnly ZoomText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(6, 0, 6, 0)}

    <STAThread>
    Public Shared Sub Main()
        Dim app As New Application()
        app.Run(New ExampleWindow())
    End Sub

    Public Sub New()
        Title = "Plate-fin exchanger"
        Width = 900
        Height = 850
        FillSample()
        ' Layer type 0 is the whole exchanger; the control draws it when it is first laid out.
        For layer As Short = 0 To Exchanger.NumberOfLayerTypes
            LayerBox.Items.Add(layer)
        Next layer
        LayerBox.SelectedIndex = 0
        AddHandler LayerBox.SelectionChanged, Sub() Exchanger.DisplayExchangerDiagram(CShort(LayerBox.SelectedIndex))

        Dim bar As New ToolBar()
        bar.Items.Add(New TextBlock With {.Text = "Layer type ", .VerticalAlignment = VerticalAlignment.Center})
        bar.Items.Add(LayerBox)
        bar.Items.Add(ToolButton("Zoom in", Sub() ZoomBy(ZoomStep)))
        bar.Items.Add(ToolButton("Zoom out", Sub() ZoomBy(1 / ZoomStep)))
        bar.Items.Add(ToolButton("Fit", Sub()
                                            Exchanger.ZoomToFit()
                                            ShowZoom(Exchanger.GetCurrentZoomFactor())
                                        End Sub))
        bar.Items.Add(ZoomText)
        bar.Items.Add(ToolButton("Copy", Sub() Exchanger.Copy()))
        bar.Items.Add(ToolButton("Print", AddressOf PrintDiagram))
        bar.Items.Add(ToolButton("Save as", AddressOf SaveAs))
        ShowZoom(Exchanger.GetCurrentZoomFactor())

        Dim panel As New DockPanel()
        DockPanel.SetDock(bar, Dock.Top)
        panel.Children.Add(bar)
        panel.Children.Add(Exchanger)
        Content = panel
    End Sub

    Private Shared Function ToolButton(text As String, onClick As Action) As Button
        Dim result As New Button With {.Content = text}
        AddHandler result.Click, Sub() onClick()
        Return result
    End Function

    Private Sub ZoomBy(factor As Double)
        Dim oldValue = Exchanger.GetCurrentZoomFactor()
        Exchanger.Zoom(oldValue, oldValue * factor)
        ShowZoom(Exchanger.GetCurrentZoomFactor())
    End Sub

    ''' <summary>
    ''' The user zoomed with Ctrl + mouse wheel in the diagram.
    ''' </summary>
    Private Sub Exchanger_ShellZoomChanged(Sender As Object, e As ShellZoomChangedEventArgs) Handles Exchanger.ShellZoomChanged
        ShowZoom(e.ZoomFactor)
    End Sub

    Private Sub ShowZoom(factor As Double)
        ZoomText.Text = String.Format("{0:P0}", factor)
    End Sub

    ''' <summary>
    ''' While printing, the control turns the diagram's scroll bars off. Otherwise it only stores
    ''' and announces EnableScrollBar, so the shell passes it on.
    ''' </summary>
    Private Sub PrintDiagram()
        Exchanger.IsPrinting = True
        Exchanger.EnableScrollBar = False
        Exchanger.PrintPicture()
        Exchanger.IsPrinting = False
        Exchanger.EnableScrollBar = True
    End Sub

    Private Sub Exchanger_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles Exchanger.PropertyChanged
        If e.PropertyName = "EnableScrollBar" Then Exchanger.Diagram.EnableScrollBar(Exchanger.EnableScrollBar)
    End Sub

    Private Sub SaveAs()
        Dim types() As PlateFinExchangerDiagram.eDrawingType = {PlateFinExchangerDiagram.eDrawingType.dtDXF,
                                                                PlateFinExchangerDiagram.eDrawingType.dtBMP,
                                                                PlateFinExchangerDiagram.eDrawingType.dtPNG,
                                                                PlateFinExchangerDiagram.eDrawingType.dtJPEG,
                                                                PlateFinExchangerDiagram.eDrawingType.dtGIF,
                                                                PlateFinExchangerDiagram.eDrawingType.dtTIFF,
                                                                PlateFinExchangerDiagram.eDrawingType.dtWMP}
        Dim dialog As New SaveFileDialog With {.Filter = "DXF drawing|*.dxf|Bitmap|*.bmp|PNG image|*.png|JPEG image|*.jpg|GIF image|*.gif|TIFF image|*.tif|Windows Media Photo|*.wdp"}
        If dialog.ShowDialog(Me) = True Then
            Exchanger.SavePictureAs(types(dialog.FilterIndex - 1), dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Three streams (1 hot and flowing from end A, 2 cold and flowing towards it, 3 cold with a
    ''' redistributor), end and side distributors, and a layer type per stream. Sizes in metres;
    ''' each element runs from end A to LayerElementDistance.
    ''' </summary>
    Private Sub FillSample()
        With Exchanger
            .Title = "Sample exchanger"
            .NumberOfStreams = 3
            .EffectiveWidth = 0.8
            .EffectiveLength = 3.0
            .StartOfEffLength = 0.6
            .SideBarWidth = 0.025
            .ExchangerDepth = 0.6

            ' Stream 1: end header in at end A, twin end headers on both sides out.
            .FlowDirection(1) = 1
            .InletTemperature(1) = 150
            .OutletTemperature(1) = 40
            .InletDistributorType(1, 0) = 1
            .InletDimensionA(1) = 0.6
            .InletDimensionB(1) = 0.3
            .InletNozzleDiameter(1) = 0.15
            .OutletDistributorType(1, 10) = 2
            .OutletDimensionA(1) = 0.6
            .OutletDimensionB(1) = 0.3
            .OutletNozzleDiameter(1) = 0.12

            ' Stream 2: side header in at the far end, side header out on the other side.
            .FlowDirection(2) = -1
            .InletTemperature(2) = -20
            .OutletTemperature(2) = 120
            .InletDistributorType(2, 1) = 4
            .InletDimensionA(2) = 0.4
            .InletDimensionB(2) = 0.2
            .InletNozzleDiameter(2) = 0.12
            .OutletDistributorType(2, -1) = 5
            .OutletDimensionA(2) = 0.5
            .OutletDimensionB(2) = 0.2
            .OutletNozzleDiameter(2) = 0.12

            ' Stream 3: side headers on both sides in, one side out, a redistributor between.
            .FlowDirection(3) = 1
            .InletTemperature(3) = -30
            .OutletTemperature(3) = 100
            .InletDistributorType(3, 10) = 6
            .InletDimensionA(3) = 0.3
            .InletDimensionB(3) = 0.15
            .InletNozzleDiameter(3) = 0.1
            .OutletDistributorType(3, -1) = 7
            .OutletDimensionA(3) = 0.5
            .OutletDimensionB(3) = 0.2
            .OutletNozzleDiameter(3) = 0.1
            .RedistributorType(3, 1) = 10
            .RedistributorAxialLength(3) = 0.3
            .ReDistributorLengthA(3) = 0.3
            .ReDistributorLengthB(3) = 0.15

            ' Element types: 1 inlet, 2 outlet, 3 main fin, 5 and 6 out and in redistributor.
            .NumberOfLayerTypes = 3
            SetLayer(1, {1, 3, 2}, 1, {0.6, 3.6, 4.2}, {0.6, 3.0, 0.6})
            SetLayer(2, {2, 3, 1}, 2, {0.6, 3.6, 4.2}, {0.6, 3.0, 0.6})
            SetLayer(3, {1, 3, 5, 6, 3, 2}, 3, {0.6, 1.8, 2.1, 2.4, 3.6, 4.2}, {0.6, 1.2, 0.3, 0.3, 1.2, 0.6})
        End With
    End Sub

    Private Sub SetLayer(n As Short, types() As Short, stream As Short, distances() As Single, lengths() As Single)
        Exchanger.LayerNumberOfElements(n) = CShort(types.Length)
        For m As Short = 0 To CShort(types.Length - 1)
            Exchanger.LayerElementType(n, m) = types(m)
            Exchanger.LayerElementIdentifier(n, m) = stream
            Exchanger.LayerElementDistance(n, m) = distances(m)
            Exchanger.LayerElementAxialLength(n, m) = lengths(m)
        Next m
    End Sub

End Class
