Imports GBasic

''' <summary>
''' The "Arguments" node of a TSProperty. Its child nodes are kept by name and value as they were
''' read, so a property read from an answer writes them back unchanged.
''' </summary>
Public Class GArguments

    Private Const NodeName As String = "Arguments"

    Private mcolArguments As New List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' Nothing when there are no arguments, so GTSProperty leaves the node out.
    ''' </summary>
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        Proceed = mcolArguments.Count > 0
        For Each argument As KeyValuePair(Of String, String) In mcolArguments
            If Not Proceed Then Exit For
            nodeTemp = New GBXMLNode
            nodeTemp.Name = argument.Key
            nodeTemp.Value = argument.Value
            Proceed = XMLNode.AddChild(nodeTemp)
        Next

        If Not Proceed Then
            XMLNode = Nothing
        End If
        ConvertToXMLNode = XMLNode
    End Function

    Function ConvertFromXMLNode(ByRef XMLArguments As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode

        Successful = Not XMLArguments Is Nothing
        If Successful Then
            Successful = XMLArguments.Name = NodeName
        End If

        If Successful Then
            mcolArguments.Clear()
            nodeTemp = XMLArguments.GetFirstChild()
            While Not nodeTemp Is Nothing
                mcolArguments.Add(New KeyValuePair(Of String, String)(nodeTemp.Name, nodeTemp.Value))
                nodeTemp = XMLArguments.GetNextChild()
            End While
        End If

        ConvertFromXMLNode = Successful
    End Function

End Class
