' Holds a gate name and maps it to and from an element whose name comes from the overridable
' NodeName property. A derived class can therefore reuse both conversions under a different
' element name. The name is required in both directions.
Imports GBasic

Public Class GGate

    ''' <summary>
    ''' Both conversions read this property, so an override changes the element name written and the
    ''' one accepted.
    ''' </summary>
    Protected Overridable ReadOnly Property NodeName As String = "Gate"

    Private Const AttrNameName = "Name"

    ' Gate Data
    Private mvarName As String

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property

    ' This will convert a Gate to XML Node
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        ' An empty name makes the result Nothing instead of a node without the attribute.
        Proceed = Name <> ""
        If Proceed Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = AttrNameName
            nodeTemp.Value = Name
            Proceed = XMLNode.AddAttribute(nodeTemp)
        End If

        If Not Proceed Then
            XMLNode = Nothing
        End If
        ConvertToXMLNode = XMLNode
    End Function

    ' This will convert XML Node to Gate.
    Function ConvertFromXMLNode(ByRef XMLGate As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode

        Successful = Not XMLGate Is Nothing
        If Successful Then
            Successful = XMLGate.Name = NodeName
        End If

        If Successful Then
            ' Scans the attributes one by one. If none is named "Name", the loop ends with
            ' nodeTemp as Nothing and the read fails.
            nodeTemp = XMLGate.GetFirstAttribute
            While Not nodeTemp Is Nothing
                If nodeTemp.Name = AttrNameName Then
                    Exit While
                End If
                nodeTemp = XMLGate.GetNextAttribute()
            End While
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                Name = nodeTemp.Value
            End If
        End If

        ConvertFromXMLNode = Successful
    End Function

    Private Sub Class_Initialize_Renamed()
        Name = ""
    End Sub

    Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
