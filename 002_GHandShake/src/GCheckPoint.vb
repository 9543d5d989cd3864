''' <summary>
''' A checkpoint identified only by its name, held in a "Checkpoint" node: a gate's name and conversions under another node.
''' </summary>
Public Class GCheckPoint
    Inherits GGate

    Protected Overrides ReadOnly Property NodeName As String = "Checkpoint"
End Class
