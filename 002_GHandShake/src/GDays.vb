' Holds a purchased and a used day count and maps them to a "Days" node with two attributes. There
' are no unset markers here. ConvertToXMLNode always writes both numbers as text.
' ConvertFromXMLNode checks only the element name, and a missing attribute leaves the current
' value in place.
Imports GBasic

Public Class GDays

    Private Const NodeName = "Days"

    Private Const AttrNamePurchased = "Purchased"
    Private Const AttrNameUsed = "Used"

    ' Days Class Variables
    Private mvarPurchased As Integer
    Private mvarUsed As Integer

    Public Property Purchased() As Integer
        Get
            Purchased = mvarPurchased
        End Get
        Set(ByVal Value As Integer)
            mvarPurchased = Value
        End Set
    End Property
    Public Property Used() As Integer
        Get
            Used = mvarUsed
        End Get
        Set(ByVal Value As Integer)
            mvarUsed = Value
        End Set
    End Property

    ' This will convert Days to XML Node
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        nodeTemp = New GBXMLNode
        nodeTemp.Name = AttrNamePurchased
        nodeTemp.Value = Purchased.ToString
        ' Proceed starts from this AddAttribute result. A failure here skips the Used attribute
        ' and makes the method return Nothing.
        Proceed = XMLNode.AddAttribute(nodeTemp)

        If Proceed Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = AttrNameUsed
            nodeTemp.Value = Used.ToString
            Proceed = XMLNode.AddAttribute(nodeTemp)
        End If

        If Not Proceed Then
            XMLNode = Nothing
        End If
        ConvertToXMLNode = XMLNode
    End Function

    ' This will convert XML Node to Days.
    Function ConvertFromXMLNode(ByVal XMLDays As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode

        ' Only a missing node or a wrong element name makes the read return False. Missing
        ' attributes still count as success.
        Successful = Not XMLDays Is Nothing
        If Successful Then
            Successful = XMLDays.Name = NodeName
        End If

        ' Get the Purchased Attribute.
        If Successful Then
            nodeTemp = XMLDays.GetAttribute(AttrNamePurchased)
            ' For example, a node with only Used="3" changes Used to 3 and leaves Purchased as it
            ' was.
            If Not nodeTemp Is Nothing Then
                Purchased = CInt(nodeTemp.Value)
            End If
        End If
        ' Get the Used Attribute
        If Successful Then
            nodeTemp = XMLDays.GetAttribute(AttrNameUsed)
            If Not nodeTemp Is Nothing Then
                Used = CInt(nodeTemp.Value)
            End If
        End If

        ConvertFromXMLNode = Successful
    End Function

End Class
