' A WPF control that stores plate-fin exchanger data (streams, fins, distributors, redistributors
' and layer elements) in fixed-size arrays behind indexed properties, then draws it by passing
' itself to DrawExchanger.DrawExchangerDiagram together with an EDRDraw bound to the ZDiagram
' drawing box. Callers fill the properties and then call DisplayExchangerDiagram; every resize of
' ZDiagram also resizes the drawing area and redraws. The IShellZoomable members for copy, print,
' save and zoom hand the work to the drawing box, while DXF export reruns the same drawing routine
' with Drawing.DXF switched on. Zoom changes that start in the drawing box are raised as
' ShellZoomChanged, and a flag makes Zoom ignore the shell's echo of that change.
#Region "Imports"

Imports DORLAZADrawUtils
Imports AspenTech.EDR.Infrastructure.Interfaces
Imports System.ComponentModel
Imports System.Windows.Media

#End Region

Partial Public Class PlateFinExchangerDiagram
    Implements IShellZoomable
    Implements INotifyPropertyChanged

#Region "PlateFinExchangerDiagram.Interfaces"

    ''' <summary>
    ''' Output formats accepted by SavePictureAs. Members without an explicit value continue the
    ''' count, so dtBMP is 4, dtPlaceableMetafile 5, dtPNG 6, dtJPEG 7, dtGIF 8, dtTIFF 9 and dtWMP
    ''' 10. Obsolete with False means code that uses a marked member compiles with a warning, not an
    ''' error.
    ''' </summary>
    Public Enum eDrawingType

        ''' <summary>
        ''' Because this member is 0, any eDrawingType field that was never assigned, such as
        ''' m_DrawingType, reads as dtMetaFile.
        ''' </summary>
        <Obsolete("MetaFile not supported yet. ", False)>
        dtMetaFile = 0
        dtDXF = 1

        <Obsolete("SVG not supported yet. ", False)>
        dtSVG = 2

        <Obsolete("VML not supported yet. ", False)>
        dtVML = 3

        'Starting here for BitmapSource support
        dtBMP
        <Obsolete("MetaFile not supported yet. ", False)>
        dtPlaceableMetafile
        dtPNG
        dtJPEG
        dtGIF
        dtTIFF
        dtWMP
    End Enum

    Dim bExcel As Boolean
    Dim m_OutputUnits As Short
    Dim m_InputData As Boolean
    Dim OldAspectRatio As Single

    ''' <summary>
    ''' Holds the last nonzero value returned by DrawExchangerDiagram in DisplayExchangerDiagram and
    ''' is set back to 0 when the draw returns 0. hMf exposes it.
    ''' </summary>
    Dim ghmf As Integer
    ''' <summary>
    ''' Read by DisplayExchangerDiagram. SavePictureAs sets it to dtDXF only for the length of a DXF
    ''' save and then restores the earlier value.
    ''' </summary>
    Dim m_DrawingType As eDrawingType
    Dim m_FileName As String

    Dim sInputFile As String
    ''' <summary>
    ''' File name passed to DrawExchangerDiagram on screen draws. SaveAsDXF puts the DXF path here
    ''' during an export and then restores the earlier name.
    ''' </summary>
    Dim gsMetaFileName As String
    Dim gsFileName As String
    Dim gsDXFFilename As String
    Dim gsWeightsFilename As String

    ''' <summary>
    ''' Handles returned by Drawing.StockObjectSelect in the constructor. Drawing.Draw must already
    ''' point at the drawing box when they are taken.
    ''' </summary>
    Dim m_BlackBrush As Integer
    Dim m_WhiteBrush As Integer

    Dim m_ThickPen As Integer
    Dim m_NewPen As Integer
    Dim m_ThickWhitePen As Integer
    Dim m_DotPen As Integer
    Dim m_AnyFont As Integer
    Dim m_WhitePen As Integer
    ''' <summary>
    ''' False after construction. When True, PaintPlateFinExchangerDiagram leaves lPos and tPos
    ''' unchanged.
    ''' </summary>
    Dim m_InhibitDrawing As Boolean

    Dim Zoomed As Boolean
    Dim X_Scale As Single
    Dim lPos As Single
    Dim tPos As Single
    Dim Y_Scale As Single
    Dim SavedlPos As Single
    Dim SavedtPos As Single

    Dim Drawing As EDRDraw
    Dim m_GeomUnits As Short
    Dim m_ProcUnits As Short

    'Following lines for zoom cursor
    Dim ZoomedRight As Single
    Dim ZoomedLeft As Single
    Dim ZoomedTop As Single
    Dim ZoomedBottom As Single

    Dim XL As Single, XS As Single
    Dim YS As Single, YL As Single
    Dim bBox As Boolean
    ''' <summary>
    ''' Left, top and size values passed to DrawExchangerDiagram on both screen draws and DXF
    ''' export, so the two outputs use the same bounds.
    ''' </summary>
    Dim gsXSize As Single
    Dim gsLeft As Single
    Dim gsTop As Single
    Dim gsYSize As Single

    'Following lines for zoom button
    Dim moved As Boolean
    Dim firstPostion As System.Windows.Point
    Private Const def_Margin As Double = 30
    Private zoomRectangle As System.Windows.Shapes.Rectangle
    Private zoomRectangleStrokeDashArray As Double() = New Double() {1, 1}

    Public Event ConvertLength(Sender As Object, e As ConvertLengthEventArgs)
    ''' <summary>
    ''' Raised from DrawingBox_OnZoomChangedEvent with the drawing box's new zoom factor, so the
    ''' shell can update its own zoom control.
    ''' </summary>
    Public Event ShellZoomChanged(Sender As Object, e As AspenTech.EDR.Infrastructure.Events.ShellZoomChangedEventArgs)

    ''' <summary>
    ''' Write-only. The stored flag is later read by the EnableScrollBar setter, and the value is
    ''' passed to the drawing box only when one exists.
    ''' </summary>
    Public WriteOnly Property IsPrinting As Boolean
        Set(value As Boolean)
            m_bPrinting = value
            If Diagram IsNot Nothing Then
                Diagram.IsPrinting = value
            End If
        End Set
    End Property

    Private m_bPrinting As Boolean = False

    ''' <summary>
    ''' Raises PropertyChanged on every set, even when the value does not change.
    ''' </summary>
    Public Property EnableScrollBar As Boolean
        Get
            Return m_bEnableScrollBar
        End Get
        Set(value As Boolean)
            m_bEnableScrollBar = value
            OnPropertyChanged("EnableScrollBar")
            ' While printing, the drawing box scroll bar is turned off whatever value was
            ' assigned. The stored flag still keeps the assigned value.
            If m_bPrinting Then
                Diagram.EnableScrollBar(False)
            End If
        End Set
    End Property

    Private m_bEnableScrollBar As Boolean = True

#End Region

#Region "PlateFinExchangerDiagram.Variables"

    ' GDI Constants
    Private Const HORZRES As Short = 8
    Private Const VERTRES As Short = 10
    Private Const LOGPIXELSX As Short = 88 '  Logical pixels/inch in X
    Private Const LOGPIXELSY As Short = 90 '  Logical pixels/inch in Y
    Private Const BLACK_BRUSH As Short = 4
    Private Const BLACK_PEN As Short = 7
    Private Const SYSTEM_FONT As Short = 13
    Private Const WHITE_BRUSH As Short = 0
    Private Const NULL_BRUSH As Short = 5
    Private Const WHITE_PEN As Short = 6

    ' Constants
    Private Const AREA As Short = 1
    Private Const LENGTH As Short = 10
    Private Const TEMPERATURE As Short = 16
    ''' <summary>
    ''' Upper bound of the per-stream arrays. A VB array declared with (N) has indexes 0 to N, so
    ''' streams 0 to 20 are valid. Any index outside that range throws IndexOutOfRangeException in
    ''' the property accessors, because none of them check bounds.
    ''' </summary>
    Private Const G_NUM_STREAMS As Short = 20
    Private Const G_NUM_LAYERS As Short = 25
    ''' <summary>
    ''' Upper bound of the element dimension of the layer arrays, which gives elements 0 to 50 for
    ''' each of layer types 0 to 25.
    ''' </summary>
    Private Const G_NUM_LAYER_ELEMENTS As Short = 50

    Private m_CalculationMode As Short
    Private m_Title As String
    Private m_NumberOfStreams As Short
    Private m_InternalThermosyphon As Boolean
    Private m_CrossFlowPasses As Short
    Private m_ExchangerDepth As Single
    'global variables for effective length & Width
    Private m_EffectiveWidth As Single
    Private m_EffectiveLength As Single

    Private m_PartSheet As Single
    Private m_SideWidth As Single
    Private m_StartEfflength As Single

    'passfin
    Private m_FinHeight(G_NUM_STREAMS) As Single
    Private m_LengthOfFin(G_NUM_STREAMS) As Single
    Private m_LengthToFin(G_NUM_STREAMS) As Single
    ''' <summary>
    ''' The second index, 0 to 6, matches the fin index used by FinNumber.
    ''' </summary>
    Private m_LengthOfMainFin(G_NUM_STREAMS, 6) As Single

    'Distributor
    Private m_DimA(2, G_NUM_STREAMS) As Single
    Private m_DimB(2, G_NUM_STREAMS) As Single
    Private m_NozzleDiam(2, G_NUM_STREAMS) As Single
    Private m_RedistributorAxialLength(G_NUM_STREAMS) As Single
    Private m_InletTemperature(G_NUM_STREAMS) As Single
    Private m_OutletTemperature(G_NUM_STREAMS) As Single
    Private m_PassLength(G_NUM_STREAMS) As Single
    Private fPassLength(G_NUM_STREAMS) As Single
    Private fTotalPasses As Single
    Private fSpacingBetweenPasses As Single

    ''' <summary>
    ''' Backing store for the default property FlowDirection.
    ''' </summary>
    Private m_Flow(G_NUM_STREAMS) As Short
    Private m_Crossflow(G_NUM_STREAMS) As Short
    Private m_InletPass(G_NUM_STREAMS) As Short
    Private m_OutletPass(G_NUM_STREAMS) As Short
    Private m_SecondFinPass(G_NUM_STREAMS) As Short
    Private m_FinNumber(G_NUM_STREAMS, 6) As Short
    Private m_Layers(G_NUM_STREAMS) As Integer
    Private m_SameLayerAs(G_NUM_STREAMS) As Short
    ''' <summary>
    ''' Stores the encoded distributor type: negative when the side passed was -1, plus 10 for both
    ''' sides, and the plain type otherwise. See InletDistributorType.
    ''' </summary>
    Private m_DistributorType(2, G_NUM_STREAMS) As Short
    ''' <summary>
    ''' Stores DistPos exactly as it was passed, so InletDistributorPos and OutletDistributorPos
    ''' return the raw side even when the type has been encoded.
    ''' </summary>
    Private m_DistributorSide(2, G_NUM_STREAMS) As Short
    Private m_RedistributorType(G_NUM_STREAMS) As Short
    Private m_RedistributorHeaderSide(G_NUM_STREAMS) As Short
    Private m_RedistributorAbovePoint(G_NUM_STREAMS) As Boolean
    Private m_LengthToRedistributor(G_NUM_STREAMS) As Single
    Private m_ReDistributorLengthA(G_NUM_STREAMS) As Single
    Private m_ReDistributorLengthB(G_NUM_STREAMS) As Single
    Private m_IntermediateDistributorType(G_NUM_STREAMS) As Short
    Private m_IntermediateDistributorLengthA(G_NUM_STREAMS) As Single
    Private m_IntermediateDistributorLengthB(G_NUM_STREAMS) As Single

    'layer drawing
    Private m_NumberOfLayerTypes As Short
    ''' <summary>
    ''' Indexed by layer type, 0 to G_NUM_LAYERS, and, in the 2-D arrays, by element, 0 to
    ''' G_NUM_LAYER_ELEMENTS.
    ''' </summary>
    Private m_LayerNumberOfElements(G_NUM_LAYERS) As Short
    Private m_LayerElementType(G_NUM_LAYERS, G_NUM_LAYER_ELEMENTS) As Short
    Private m_LayerElementIdentifier(G_NUM_LAYERS, G_NUM_LAYER_ELEMENTS) As Short
    Private m_LayerDistributorIdentifier(G_NUM_LAYERS, G_NUM_LAYER_ELEMENTS) As Short
    Private m_LayerElementAxialLength(G_NUM_LAYERS, G_NUM_LAYER_ELEMENTS) As Single
    Private m_LayerElementDistance(G_NUM_LAYERS, G_NUM_LAYER_ELEMENTS) As Single

#End Region

#Region "PlateFinExchangerDiagram.NotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' In the shown code, only the EnableScrollBar setter calls this.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "PlateFinExchangerDiagram.Properties"

    ''' <summary>
    ''' Looked up again on each call from the XAML-named ZDiagram element. Most members dereference
    ''' it without a null check, so they depend on InitializeComponent having run.
    ''' </summary>
    Public ReadOnly Property Diagram() As AspenTech.EDR.Drawing.DrawingBox
        Get
            Return ZDiagram.Drawing_Box
        End Get
    End Property

    Public Sub ClearDiagram()
        Diagram.Cls()
    End Sub

    ''' <summary>
    ''' Declared Default, so a caller can write diagram(i) as shorthand for
    ''' diagram.FlowDirection(i). The valid range of i is 0 to G_NUM_STREAMS.
    ''' </summary>
    Default Public Property FlowDirection(ByVal iStream As Short) As Short
        Get
            FlowDirection = m_Flow(iStream)
        End Get
        Set(ByVal Value As Short)
            m_Flow(iStream) = Value
        End Set
    End Property

#Region "PlateFinExchangerDiagram.FinData"
#Region "PlateFinExchangerDiagram.Common"
    ''' <summary>
    ''' iFin must be 0 to 6, the second bound of m_FinNumber.
    ''' </summary>
    Public Property FinNumber(ByVal iStream As Short, ByVal iFin As Short) As Short
        Get
            FinNumber = m_FinNumber(iStream, iFin)
        End Get
        Set(ByVal Value As Short)
            m_FinNumber(iStream, iFin) = Value
        End Set
    End Property

    ''' <summary>
    ''' Indexed by fin number, but the array is sized by G_NUM_STREAMS, so FinNum must be 0 to 20.
    ''' </summary>
    Public Property FinHeight(ByVal FinNum As Short) As Single
        Get
            FinHeight = m_FinHeight(FinNum)
        End Get
        Set(ByVal Value As Single)
            m_FinHeight(FinNum) = Value
        End Set
    End Property

    Public Property Layers(ByVal iStream As Short) As Integer
        Get
            Layers = m_Layers(iStream)
        End Get
        Set(ByVal Value As Integer)
            m_Layers(iStream) = Value
        End Set
    End Property
#End Region

#Region "PlateFinExchangerDiagram.Rotary"
    Public Property LengthToFin(ByVal iStream As Short) As Single
        Get
            LengthToFin = m_LengthToFin(iStream)
        End Get
        Set(ByVal Value As Single)
            m_LengthToFin(iStream) = Value
        End Set
    End Property

    Public Property LengthOfFin(ByVal iStream As Short) As Single
        Get
            LengthOfFin = m_LengthOfFin(iStream)
        End Get
        Set(ByVal Value As Single)
            m_LengthOfFin(iStream) = Value
        End Set
    End Property

#End Region

#End Region

#Region "PlateFinExchangerDiagram.Distributor"

    ''' <summary>
    ''' The getter ignores DistPos and returns the encoded value. The setter encodes the side into
    ''' the type: with DistPos -1, a Value of 3 is stored as -3; with eBothSides, 3 is stored as 13;
    ''' with any other side, Abs is taken and 10 is removed if the result is above 10, so 13 or -13
    ''' is stored as 3. The raw DistPos is kept separately in m_DistributorSide.
    ''' </summary>
    Public Property InletDistributorType(ByVal iStream As Short, ByVal DistPos As Short) As Short
        Get
            InletDistributorType = m_DistributorType(1, iStream)
        End Get
        Set(ByVal Value As Short)
            m_DistributorType(1, iStream) = Value
            m_DistributorSide(1, iStream) = DistPos
            ' Negates the value instead of taking -Abs, so a Value that is already negative
            ' becomes positive here. Compare RedistributorType.
            If DistPos = -1 Then
                m_DistributorType(1, iStream) = -m_DistributorType(1, iStream)
            ElseIf DistPos = eHeaderSide.eBothSides Then
                m_DistributorType(1, iStream) = m_DistributorType(1, iStream) + 10
            Else
                ' Clears any marker left from an earlier set, so a plain side always stores a
                ' positive type of 10 or less.
                m_DistributorType(1, iStream) = Math.Abs(m_DistributorType(1, iStream))
                If m_DistributorType(1, iStream) > 10 Then
                    m_DistributorType(1, iStream) = m_DistributorType(1, iStream) - 10
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Row 1 of m_DimA, the inlet row. OutletDimensionA uses row 2 of the same array.
    ''' </summary>
    Public Property InletDimensionA(ByVal iStream As Short) As Single
        Get
            InletDimensionA = m_DimA(1, iStream)
        End Get
        Set(ByVal Value As Single)
            m_DimA(1, iStream) = Value
        End Set
    End Property

    Public Property InletDimensionB(ByVal iStream As Short) As Single
        Get
            InletDimensionB = m_DimB(1, iStream)
        End Get
        Set(ByVal Value As Single)
            m_DimB(1, iStream) = Value
        End Set
    End Property

    Public Property InletNozzleDiameter(ByVal iStream As Short) As Single
        Get
            InletNozzleDiameter = m_NozzleDiam(1, iStream)
        End Get
        Set(ByVal Value As Single)
            m_NozzleDiam(1, iStream) = Value
        End Set
    End Property

    Public Property OutletDimensionA(ByVal iStream As Short) As Single
        Get
            OutletDimensionA = m_DimA(2, iStream)
        End Get
        Set(ByVal Value As Single)
            m_DimA(2, iStream) = Value
        End Set
    End Property

    Public Property OutletDimensionB(ByVal iStream As Short) As Single
        Get
            OutletDimensionB = m_DimB(2, iStream)
        End Get
        Set(ByVal Value As Single)
            m_DimB(2, iStream) = Value
        End Set
    End Property

    Public Property OutletNozzleDiameter(ByVal iStream As Short) As Single
        Get
            OutletNozzleDiameter = m_NozzleDiam(2, iStream)
        End Get
        Set(ByVal Value As Single)
            m_NozzleDiam(2, iStream) = Value
        End Set
    End Property

    Public Property InletTemperature(ByVal iStream As Short) As Single
        Get
            InletTemperature = m_InletTemperature(iStream)
        End Get
        Set(ByVal Value As Single)
            m_InletTemperature(iStream) = Value
        End Set
    End Property

    Public Property OutletTemperature(ByVal iStream As Short) As Single
        Get
            OutletTemperature = m_OutletTemperature(iStream)
        End Get
        Set(ByVal Value As Single)
            m_OutletTemperature(iStream) = Value
        End Set
    End Property

#End Region

#Region "PlateFinExchangerDiagram.DimensionsBox"

    ''' <summary>
    ''' This property and the other dimension properties below store values exactly as given, with
    ''' no validation or unit conversion.
    ''' </summary>
    Property EffectiveLength() As Single
        Get
            EffectiveLength = m_EffectiveLength
        End Get
        Set(ByVal Value As Single)
            m_EffectiveLength = Value
        End Set
    End Property

    Property EffectiveWidth() As Single
        Get
            EffectiveWidth = m_EffectiveWidth
        End Get
        Set(ByVal Value As Single)
            m_EffectiveWidth = Value
        End Set
    End Property

    Property StartOfEffLength() As Single
        Get
            StartOfEffLength = m_StartEfflength
        End Get
        Set(ByVal Value As Single)
            m_StartEfflength = Value
        End Set
    End Property

    Property SideBarWidth() As Single
        Get
            SideBarWidth = m_SideWidth
        End Get
        Set(ByVal Value As Single)
            m_SideWidth = Value
        End Set
    End Property

    Property PartingSheet() As Single
        Get
            PartingSheet = m_PartSheet
        End Get
        Set(ByVal Value As Single)
            m_PartSheet = Value
        End Set
    End Property

#End Region

#Region "PlateFinExchangerDiagram.ExchangerData"

    ''' <summary>
    ''' Not checked against G_NUM_STREAMS. A count above 20 would make loops over stream indexes run
    ''' past the array bounds.
    ''' </summary>
    Property NumberOfStreams() As Short
        Get
            NumberOfStreams = m_NumberOfStreams
        End Get
        Set(ByVal Value As Short)
            m_NumberOfStreams = Value
        End Set
    End Property

    ''' <summary>
    ''' Same encoding as InletDistributorType, applied to row 2. For example, Value 5 with
    ''' eBothSides is stored as 15 and read back as 15.
    ''' </summary>
    Property OutletDistributorType(ByVal iStream As Short, ByVal DistPos As Short) As Short
        Get
            OutletDistributorType = m_DistributorType(2, iStream)
        End Get
        Set(ByVal Value As Short)
            m_DistributorType(2, iStream) = Value
            m_DistributorSide(2, iStream) = DistPos
            If DistPos = -1 Then
                m_DistributorType(2, iStream) = -m_DistributorType(2, iStream)
            ElseIf DistPos = eHeaderSide.eBothSides Then
                m_DistributorType(2, iStream) = m_DistributorType(2, iStream) + 10
            Else
                m_DistributorType(2, iStream) = Math.Abs(m_DistributorType(2, iStream))
                If m_DistributorType(2, iStream) > 10 Then
                    m_DistributorType(2, iStream) = m_DistributorType(2, iStream) - 10
                End If
            End If
        End Set
    End Property

    Property Title() As String
        Get
            Title = m_Title
        End Get
        Set(ByVal Value As String)
            m_Title = Value
        End Set
    End Property

    ''' <summary>
    ''' iFin must be 0 to 6, matching the second dimension of m_LengthOfMainFin.
    ''' </summary>
    Public Property LengthOfMainFin(ByVal iStream As Short, ByVal iFin As Short) As Single
        Get
            LengthOfMainFin = m_LengthOfMainFin(iStream, iFin)
        End Get
        Set(ByVal Value As Single)
            m_LengthOfMainFin(iStream, iFin) = Value
        End Set
    End Property

    Public Property SameLayerAs(ByVal iStream As Short) As Short
        Get
            SameLayerAs = m_SameLayerAs(iStream)
        End Get
        Set(ByVal Value As Short)
            m_SameLayerAs(iStream) = Value
        End Set
    End Property

    Property ExchangerDepth() As Single
        Get
            ExchangerDepth = m_ExchangerDepth
        End Get
        Set(ByVal Value As Single)
            m_ExchangerDepth = Value
        End Set
    End Property


    Public Property RedistributorAxialLength(ByVal iStream As Short) As Single
        Get
            RedistributorAxialLength = m_RedistributorAxialLength(iStream)
        End Get
        Set(ByVal Value As Single)
            m_RedistributorAxialLength(iStream) = Value
        End Set
    End Property

    ''' <summary>
    ''' Encodes differently from the inlet and outlet distributors. DistPos -1 gives -Abs(Value), so
    ''' both 4 and -4 become -4. eBothSides adds 10. Any other side stores Value unchanged, with no
    ''' Abs and no removal of 10, so a stored 14 stays 14.
    ''' </summary>
    Public Property RedistributorType(ByVal iStream As Short, ByVal DistPos As Short) As Short
        Get
            RedistributorType = m_RedistributorType(iStream)
        End Get
        Set(ByVal Value As Short)
            m_RedistributorType(iStream) = Value
            m_RedistributorHeaderSide(iStream) = DistPos
            If DistPos = -1 Then
                m_RedistributorType(iStream) = -Math.Abs(m_RedistributorType(iStream))
            ElseIf DistPos = eHeaderSide.eBothSides Then
                m_RedistributorType(iStream) = m_RedistributorType(iStream) + 10
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overwrites the side saved by the RedistributorType setter but does not re-encode
    ''' m_RedistributorType, so the two can disagree if this is set last.
    ''' </summary>
    Public Property RedistributorHeaderSide(ByVal iStream As Short) As Short
        Get
            RedistributorHeaderSide = m_RedistributorHeaderSide(iStream)
        End Get
        Set(ByVal Value As Short)
            m_RedistributorHeaderSide(iStream) = Value
        End Set
    End Property

    Property InternalThermosyphon() As Boolean
        Get
            InternalThermosyphon = m_InternalThermosyphon
        End Get
        Set(ByVal Value As Boolean)
            m_InternalThermosyphon = Value
        End Set
    End Property

    Property CalculationMode() As Short
        Get
            CalculationMode = m_CalculationMode
        End Get
        Set(ByVal Value As Short)
            m_CalculationMode = Value
        End Set
    End Property


    Property NumberOfCrossflowPasses() As Short
        Get
            NumberOfCrossflowPasses = m_CrossFlowPasses
        End Get
        Set(ByVal Value As Short)
            m_CrossFlowPasses = Value
        End Set
    End Property

    ''' <summary>
    ''' Indexed by pass number, not by stream, yet it shares the 0 to G_NUM_STREAMS bound.
    ''' </summary>
    Public Property PassLength(ByVal iPass As Short) As Single
        Get
            PassLength = m_PassLength(iPass)
        End Get
        Set(ByVal Value As Single)
            m_PassLength(iPass) = Value
        End Set
    End Property

    Public Property CrossflowDirection(ByVal iStream As Short) As Short
        Get
            CrossflowDirection = m_Crossflow(iStream)
        End Get
        Set(ByVal Value As Short)
            m_Crossflow(iStream) = Value
        End Set
    End Property


    Public Property InletPassNumber(ByVal iStream As Short) As Short
        Get
            InletPassNumber = m_InletPass(iStream)
        End Get
        Set(ByVal Value As Short)
            m_InletPass(iStream) = Value
        End Set
    End Property

    Public Property OutletPassNumber(ByVal iStream As Short) As Short
        Get
            OutletPassNumber = m_OutletPass(iStream)
        End Get
        Set(ByVal Value As Short)
            m_OutletPass(iStream) = Value
        End Set
    End Property
    Public Property SecondFinPass(ByVal iStream As Short) As Short
        Get
            SecondFinPass = m_SecondFinPass(iStream)
        End Get
        Set(ByVal Value As Short)
            m_SecondFinPass(iStream) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw DistPos given to the last InletDistributorType set, not the encoded type.
    ''' </summary>
    Public ReadOnly Property InletDistributorPos(ByVal iStream As Short) As Short
        Get
            InletDistributorPos = m_DistributorSide(1, iStream)
        End Get
    End Property

    Public ReadOnly Property OutletDistributorPos(ByVal iStream As Short) As Short
        Get
            OutletDistributorPos = m_DistributorSide(2, iStream)
        End Get
    End Property

    Public Property RedistributorAbovePoint(ByVal iStream As Short) As Boolean
        Get
            RedistributorAbovePoint = m_RedistributorAbovePoint(iStream)
        End Get
        Set(ByVal Value As Boolean)
            m_RedistributorAbovePoint(iStream) = Value
        End Set
    End Property

    Public Property LengthToRedistributor(ByVal iStre As Short) As Single
        Get
            LengthToRedistributor = m_LengthToRedistributor(iStre)
        End Get
        Set(ByVal Value As Single)
            m_LengthToRedistributor(iStre) = Value
        End Set
    End Property
#End Region

#Region "PlateFinExchangerDiagram.PrivateProperties"
    ''' <summary>
    ''' Zero after a draw that returned 0; otherwise the handle value from the last successful
    ''' DisplayExchangerDiagram.
    ''' </summary>
    Public ReadOnly Property hMf() As Integer
        Get
            hMf = ghmf
        End Get
    End Property


    ''' <summary>
    ''' Fixed at 1. ZDiagram_SizeChanged reads it as height per width, so the drawing area is always
    ''' kept square.
    ''' </summary>
    Public ReadOnly Property PreferredAspectRatio() As Single Implements IShellZoomable.PreferredAspectRatio
        Get
            PreferredAspectRatio = 1
        End Get
    End Property

    Public Property OutputUnits() As Short Implements IShellZoomable.OutputUnits
        Get
            OutputUnits = m_OutputUnits
        End Get
        Set(value As Short)
            m_OutputUnits = value
        End Set
    End Property


    Public Property InputData() As Boolean Implements IShellZoomable.InputData
        Get
            InputData = m_InputData
        End Get
        Set(value As Boolean)
            m_InputData = value
        End Set
    End Property
#End Region

#Region "PlateFinExchangerDiagram.LayerProperties"

    ''' <summary>
    ''' Not checked against G_NUM_LAYERS, so valid layer indexes stay 0 to 25 whatever count is
    ''' stored here.
    ''' </summary>
    Public Property NumberOfLayerTypes() As Short
        Get
            NumberOfLayerTypes = m_NumberOfLayerTypes
        End Get
        Set(ByVal Value As Short)
            m_NumberOfLayerTypes = Value
        End Set
    End Property

    ''' <summary>
    ''' Index is a layer type from 0 to 25. The element count is not checked against
    ''' G_NUM_LAYER_ELEMENTS.
    ''' </summary>
    Public Property LayerNumberOfElements(ByVal Index As Short) As Short
        Get
            LayerNumberOfElements = m_LayerNumberOfElements(Index)
        End Get
        Set(ByVal Value As Short)
            m_LayerNumberOfElements(Index) = Value
        End Set
    End Property

    Public Property LayerElementType(ByVal Index As Short, ByVal Element As Short) As Short
        Get
            LayerElementType = m_LayerElementType(Index, Element)
        End Get
        Set(ByVal Value As Short)
            m_LayerElementType(Index, Element) = Value
        End Set
    End Property

    Public Property LayerElementIdentifier(ByVal Index As Short, ByVal Element As Short) As Short
        Get
            LayerElementIdentifier = m_LayerElementIdentifier(Index, Element)
        End Get
        Set(ByVal Value As Short)
            m_LayerElementIdentifier(Index, Element) = Value
        End Set
    End Property

    Public Property LayerDistributorIdentifier(ByVal Index As Short, ByVal Element As Short) As Short
        Get
            LayerDistributorIdentifier = m_LayerDistributorIdentifier(Index, Element)
        End Get
        Set(ByVal Value As Short)
            m_LayerDistributorIdentifier(Index, Element) = Value
        End Set
    End Property

    Public Property LayerElementAxialLength(ByVal Index As Short, ByVal Element As Short) As Single
        Get
            LayerElementAxialLength = m_LayerElementAxialLength(Index, Element)
        End Get
        Set(ByVal Value As Single)
            m_LayerElementAxialLength(Index, Element) = Value
        End Set
    End Property
    Public Property LayerElementDistance(ByVal Index As Short, ByVal Element As Short) As Single
        Get
            LayerElementDistance = m_LayerElementDistance(Index, Element)
        End Get
        Set(ByVal Value As Single)
            m_LayerElementDistance(Index, Element) = Value
        End Set
    End Property

#End Region

#Region "PlateFinExchangerDiagram.Redistributor"

    ''' <summary>
    ''' Per-stream redistributor lengths, stored without checks and indexed 0 to G_NUM_STREAMS.
    ''' </summary>
    Public Property ReDistributorLengthA(ByVal iStream As Short) As Single
        Get
            ReDistributorLengthA = m_ReDistributorLengthA(iStream)
        End Get
        Set(ByVal Value As Single)
            m_ReDistributorLengthA(iStream) = Value
        End Set
    End Property

    Public Property ReDistributorLengthB(ByVal iStream As Short) As Single
        Get
            ReDistributorLengthB = m_ReDistributorLengthB(iStream)
        End Get
        Set(ByVal Value As Single)
            m_ReDistributorLengthB(iStream) = Value
        End Set
    End Property
#End Region

#Region "PlateFinExchangerDiagram.Intermediate"

    ''' <summary>
    ''' Per-stream intermediate distributor lengths, stored without checks and indexed 0 to
    ''' G_NUM_STREAMS.
    ''' </summary>
    Public Property IntermediateDistributorLengthA(ByVal iStream As Short) As Single
        Get
            IntermediateDistributorLengthA = m_IntermediateDistributorLengthA(iStream)
        End Get
        Set(ByVal Value As Single)
            m_IntermediateDistributorLengthA(iStream) = Value
        End Set
    End Property

    Public Property IntermediateDistributorLengthB(ByVal iStream As Short) As Single
        Get
            IntermediateDistributorLengthB = m_IntermediateDistributorLengthB(iStream)
        End Get
        Set(ByVal Value As Single)
            m_IntermediateDistributorLengthB(iStream) = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same encoding as RedistributorType: -1 gives -Abs(Value) and eBothSides adds 10.
    ''' Unlike the other distributor setters, DistPos is not stored anywhere, so the side can be
    ''' recovered only from the sign and the +10 of the stored type.
    ''' </summary>
    Public Property IntermediateDistributorType(ByVal iStream As Short, ByVal DistPos As Short) As Short
        Get
            IntermediateDistributorType = m_IntermediateDistributorType(iStream)
        End Get
        Set(ByVal Value As Short)
            m_IntermediateDistributorType(iStream) = Value
            If DistPos = -1 Then
                m_IntermediateDistributorType(iStream) = -Math.Abs(m_IntermediateDistributorType(iStream))
            ElseIf DistPos = eHeaderSide.eBothSides Then
                m_IntermediateDistributorType(iStream) = m_IntermediateDistributorType(iStream) + 10
            End If
        End Set
    End Property

#End Region

#End Region

#Region "PlateFinExchangerDiagram.PublicMethods"

    ''' <summary>
    ''' Nothing is assigned to the function result, so VB returns the Integer default of 0 after the
    ''' drawing box has put the picture on the clipboard.
    ''' </summary>
    Public Function Copy() As Integer Implements IShellZoomable.Copy
        Diagram.PutIntoClipboard()
    End Function

    ''' <summary>
    ''' The margin arguments are not read. The drawing box always prints in portrait, and the return
    ''' value is the default 0.
    ''' </summary>
    Public Function PrintPicture(Optional ByRef LMarg As Object = Nothing,
                                 Optional ByRef RMarg As Object = Nothing,
                                 Optional ByRef TMarg As Object = Nothing,
                                 Optional ByRef BMarg As Object = Nothing) As Integer Implements IShellZoomable.PrintPicture
        Diagram.Print(AspenTech.EDR.Drawing.DrawingBox.DrawingOrientation.Portrait)
    End Function

    Public Function PrintToDeviceContext(ByRef hdcPrint As Integer,
                                         ByRef XStart As Single,
                                         ByRef YStart As Single,
                                         ByRef XSize As Single,
                                         ByRef YSize As Single) As Integer Implements IShellZoomable.PrintToDeviceContext
    End Function

    ''' <summary>
    ''' Exports by running the normal drawing routine a second time with Drawing.DXF set and the DXF
    ''' path put in gsMetaFileName. Both are restored after the call, so later screen draws go back
    ''' to the drawing box under the earlier name. Returns whatever DrawExchangerDiagram returns.
    ''' </summary>
    Private Function SaveAsDXF(ByRef sDXFFilename As String) As Integer
        Dim sOrigFilename As String, iRet As Integer

        sOrigFilename = gsMetaFileName
        gsMetaFileName = sDXFFilename
        ' Must be set before the draw call, because the same DrawExchangerDiagram call serves both
        ' the screen and DXF output.
        Drawing.DXF = True 'Drawing to DXF
        iRet = DrawExchanger.DrawExchangerDiagram(Drawing, sDXFFilename, Me, 0, gsLeft, gsTop, gsXSize, gsYSize)
        Drawing.DXF = False 'No Drawing to DXF
        gsMetaFileName = sOrigFilename
        SaveAsDXF = iRet
    End Function

    ''' <summary>
    ''' Only dtDXF returns a draw result, taken from SaveAsDXF. The bitmap formats are written by
    ''' the drawing box and return 0. dtMetaFile, dtSVG, dtVML and dtPlaceableMetafile match no
    ''' Case, so nothing is saved and 0 is returned.
    ''' </summary>
    Public Function SavePictureAs(ByRef iPictureType As eDrawingType,
                                  ByRef sFilename As String) As Integer Implements IShellZoomable.SavePictureAs
        Dim previousDrawingType As eDrawingType
        Dim retValue As Integer
        Select Case iPictureType
            Case eDrawingType.dtDXF
                ' m_DrawingType is switched only around the DXF save and is put back even when
                ' SaveAsDXF returns a nonzero code.
                previousDrawingType = m_DrawingType
                m_DrawingType = eDrawingType.dtDXF
                retValue = SaveAsDXF(sFilename)
                m_DrawingType = previousDrawingType
            Case eDrawingType.dtBMP
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.BITMAP)
            Case eDrawingType.dtPNG
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.PNG)
            Case eDrawingType.dtJPEG
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.JPEG)
            Case eDrawingType.dtGIF
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.GIF)
            Case eDrawingType.dtTIFF
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.TIFF)
            Case eDrawingType.dtWMP
                Me.Diagram.Save(sFilename, AspenTech.EDR.Drawing.FileType.WMP)
        End Select
        Return retValue
    End Function

#End Region

#Region "PlateFinExchangerDiagram.Public Methods not in interface"

    ''' <summary>
    ''' InitializeComponent must come first, because Diagram reads ZDiagram, which exists only after
    ''' the XAML loads. Drawing.Draw is bound to the drawing box before any StockObjectSelect call,
    ''' and m_ThickPen reuses the black pen handle instead of selecting a pen of its own.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        OldAspectRatio = 1
        Zoomed = False
        m_InhibitDrawing = False
        Drawing = New EDRDraw()
        Drawing.Draw = Me.Diagram
        Me.Diagram.BackColor = Colors.White
        m_BlackBrush = Drawing.StockObjectSelect(BLACK_BRUSH)
        m_WhiteBrush = Drawing.StockObjectSelect(WHITE_BRUSH)
        m_NewPen = Drawing.StockObjectSelect(BLACK_PEN)
        m_WhitePen = Drawing.StockObjectSelect(WHITE_PEN)
        m_ThickPen = m_NewPen
        m_AnyFont = Drawing.StockObjectSelect(SYSTEM_FONT)
        Drawing.DXF = False 'no dxf
    End Sub

    ''' <summary>
    ''' Asks the drawing box to refresh for its current size. The null check allows calls before the
    ''' XAML element exists.
    ''' </summary>
    Private Sub RestoreDiagram()
        If Me.Diagram IsNot Nothing Then
            Me.Diagram.RefreshDiagramOnSizeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Fits the largest area with the preferred ratio inside the control, then clears and redraws.
    ''' With ratio 1 and an 800 x 600 control, 600 &lt; 1 * 800, so the area becomes 600 x 600. With
    ''' a 400 x 900 control, 900 &lt; 400 is false, so the area becomes 400 x 400.
    ''' </summary>
    Private Sub ZDiagram_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles ZDiagram.SizeChanged
        Dim heightPerWidth As Single = PreferredAspectRatio()
        Dim widthPerHeight As Single
        widthPerHeight = 1 / heightPerWidth
        If Me.Diagram.ActualHeight < heightPerWidth * Me.Diagram.ActualWidth Then
            Me.Diagram.DiagramWidth = widthPerHeight * Me.Diagram.ActualHeight
            Me.Diagram.DiagramHeight = Me.Diagram.ActualHeight
        Else
            Me.Diagram.DiagramHeight = heightPerWidth * Me.Diagram.ActualWidth
            Me.Diagram.DiagramWidth = Me.Diagram.ActualWidth
        End If

        ' Passes the ratio to the drawing box before the redraw so the new drawing uses the new
        ' size.
        Me.Diagram.PreferredAspectRatio = PreferredAspectRatio()
        Me.Diagram.Cls()
        Call DisplayExchangerDiagram()
    End Sub

    ''' <summary>
    ''' Clears the box and draws the whole exchanger through DrawExchanger, passing Me as the data
    ''' source along with the stored bounds. m_Layer is passed through to the drawing routine. Both
    ''' Case branches return 0, so a caller learns whether the draw returned a handle only through
    ''' hMf.
    ''' </summary>
    Public Function DisplayExchangerDiagram(Optional ByRef m_Layer As Short = 0) As Integer
        ' In metafile mode with no file name, frees the handle kept from the previous draw before
        ' a new one is made, so each redraw holds only one.
        If gsMetaFileName = vbNullString AndAlso m_DrawingType = eDrawingType.dtMetaFile Then
            If ghmf <> 0 Then Call Drawing.DeleteFile(ghmf)
        End If

        Me.ClearDiagram()

        Dim iRet As Integer
        iRet = DrawExchanger.DrawExchangerDiagram(Drawing, gsMetaFileName, Me, m_Layer, gsLeft, gsTop, gsXSize, gsYSize)

        ' A result of 0 clears ghmf. Any other result is kept as the current handle, and the saved
        ' zoom scroll position is then reapplied.
        Select Case iRet
            Case 0
                ghmf = 0
                DisplayExchangerDiagram = iRet
            Case Else
                ghmf = iRet
                Call PaintPlateFinExchangerDiagram()
                DisplayExchangerDiagram = 0
        End Select

        ' Runs on both branches, so the drawing box refreshes for its size even when the draw
        ' returned 0.
        Call RestoreDiagram()
        Return DisplayExchangerDiagram
    End Function

    ''' <summary>
    ''' When zoomed, the scroll positions saved in SavedlPos and SavedtPos are put back over the
    ''' drawing just made. Setting m_InhibitDrawing skips that restore.
    ''' </summary>
    Private Sub PaintPlateFinExchangerDiagram()
        If Not m_InhibitDrawing Then
            If Zoomed Then
                lPos = SavedlPos
                tPos = SavedtPos
            End If
        End If
    End Sub

    ''' <summary>
    ''' RaiseEvent calls handlers synchronously, so the flag is True while the shell reacts to
    ''' ShellZoomChanged. If a handler calls Zoom back with the same factor, the call is ignored, so
    ''' the zoom is neither applied twice nor repeated in a loop. The flag is cleared once the
    ''' handlers return.
    ''' </summary>
    Private Sub DrawingBox_OnZoomChangedEvent(oldZoomFactor As Double, newZoomFactor As Double) Handles ZDiagram.ZoomChangedEvent
        m_bIgnoreShellZoom = True
        RaiseEvent ShellZoomChanged(Me, New AspenTech.EDR.Infrastructure.Events.ShellZoomChangedEventArgs(newZoomFactor))
        ' Reset the ignoring flag
        m_bIgnoreShellZoom = False
    End Sub
#Region "Zoom"
    Public ReadOnly Property SupportsZoom As Boolean Implements IShellZoomable.SupportsZoom
        Get
            SupportsZoom = True
        End Get
    End Property
    ''' <summary>
    ''' True only while DrawingBox_OnZoomChangedEvent is raising ShellZoomChanged.
    ''' </summary>
    Private m_bIgnoreShellZoom As Boolean = False

    'This code is added for zoom button
    Sub Zoom(oldValue As Double, newValue As Double) Implements IShellZoomable.Zoom
        ' Saves the previous factor before overwriting the current one, zooms about the screen
        ' centre, and then refreshes both scroll bars because their extents change with the zoom.
        ' oldValue is not used.
        If Not m_bIgnoreShellZoom Then
            Me.Diagram.PreviousZoomFactor = Me.Diagram.CurrentZoomFactor
            Me.Diagram.CurrentZoomFactor = newValue
            Me.Diagram.Zoom(newValue, Me.Diagram.ScreenCenter)
            Me.Diagram.UpdateHorizontalScrollbarInfo()
            Me.Diagram.UpdateVerticalScrollbarInfo()
        End If
    End Sub

    ''' <summary>
    ''' Fitting is done entirely by the drawing box's ResetZoom. The stored zoom fields here are not
    ''' changed.
    ''' </summary>
    Public Sub ZoomToFit() Implements IShellZoomable.ZoomToFit
        Me.Diagram.ResetZoom()
    End Sub

    ''' <summary>
    ''' Reads the factor from the drawing box, which Zoom and the drawing box's own zoom handling
    ''' keep up to date.
    ''' </summary>
    Public Function GetCurrentZoomFactor() As Double Implements IShellZoomable.GetCurrentZoomFactor
        GetCurrentZoomFactor = Me.Diagram.CurrentZoomFactor
    End Function

#End Region


#End Region


End Class
