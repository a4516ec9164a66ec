''' <summary>
''' Data for Convert Length event
''' </summary>
Public NotInheritable Class ConvertLengthEventArgs 
    Inherits EventArgs
    ''' <summary>
    ''' Holds a length, an output unit code and a string as public fields that handlers can read and
    ''' overwrite.
    ''' </summary>
    Public LENGTH As Single
    Public OutputUnits As Short
    Public sValue As String
    ''' <summary>
    ''' Although passed ByRef, the arguments are only copied into the fields, so later changes to
    ''' the fields do not reach the caller's variables.
    ''' </summary>
    Public Sub New(ByRef LENGTH As Single, ByRef OutputUnits As Short, ByRef sValue As String)
        Me.LENGTH = LENGTH
        Me.OutputUnits = OutputUnits
        Me.sValue = sValue
    End Sub
End Class
