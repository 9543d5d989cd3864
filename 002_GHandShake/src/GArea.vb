''' <summary>
''' An area identified only by its name, held in an "Area" node: a gate's name and conversions under another node.
''' </summary>
Public Class GArea
    Inherits GGate

    Protected Overrides ReadOnly Property NodeName As String = "Area"
End Class
