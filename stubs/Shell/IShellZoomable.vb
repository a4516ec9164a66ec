' Stand-in for the host shell's interface and event data, which the shell hands to the views it
' hosts. IShellZoomable.SavePictureAs takes the control's own eDrawingType, so no separate assembly
' can declare it: src/ValdeVik.vbproj compiles this file into the library.
Namespace Global.AspenTech.EDR.Infrastructure.Interfaces

    ''' <summary>
    ''' What the host shell calls on a view that it can zoom, copy, print and save.
    ''' </summary>
    Public Interface IShellZoomable
        ReadOnly Property PreferredAspectRatio As Single
        Property OutputUnits As Short
        Property InputData As Boolean
        ReadOnly Property SupportsZoom As Boolean
        Function Copy() As Integer
        Function PrintPicture(Optional ByRef LMarg As Object = Nothing,
                              Optional ByRef RMarg As Object = Nothing,
                              Optional ByRef TMarg As Object = Nothing,
                              Optional ByRef BMarg As Object = Nothing) As Integer
        Function PrintToDeviceContext(ByRef hdcPrint As Integer,
                                      ByRef XStart As Single,
                                      ByRef YStart As Single,
                                      ByRef XSize As Single,
                                      ByRef YSize As Single) As Integer
        Function SavePictureAs(ByRef iPictureType As Global.ValdeVik.PlateFinExchangerDiagram.eDrawingType,
                               ByRef sFilename As String) As Integer
        Sub Zoom(oldValue As Double, newValue As Double)
        Sub ZoomToFit()
        Function GetCurrentZoomFactor() As Double
    End Interface

End Namespace

Namespace Global.AspenTech.EDR.Infrastructure.Events

    ''' <summary>
    ''' Tells the shell the zoom factor the user has zoomed the view to.
    ''' </summary>
    Public Class ShellZoomChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property ZoomFactor As Double

        Public Sub New(zoom As Double)
            ZoomFactor = zoom
        End Sub
    End Class

End Namespace
