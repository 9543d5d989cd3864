Option Explicit On
Option Strict On

Imports GBasic


''' <summary>
''' Purchased and used time, carried as attributes of a "Time" node.
''' </summary>
Public Class GTime
    ''' <summary>
    ''' The node name is checked when reading, so changing it stops nodes written with the old name
    ''' from being accepted by ConvertFromXMLNode.
    ''' </summary>
    Private Const NodeName As String = "Time"
    Private Const AttrNamePurchased As String = "Purchased"
    Private Const AttrNameUsed As String = "Used"

    Private mvarPurchased As Integer
    Private mvarUsed As Integer
    Public Property Purchased() As Integer
        Get
            Purchased = mvarPurchased
        End Get
        Set(ByVal value As Integer)
            mvarPurchased = value
        End Set
    End Property
    Public Property Used() As Integer
        Get
            Used = mvarUsed
        End Get
        Set(ByVal value As Integer)
            mvarUsed = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing if either attribute cannot be added.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim xNodeGlblTime As New GBXMLNode()
        Dim xNodeChild As New GBXMLNode()
        Dim b As Boolean

        xNodeGlblTime.Name = NodeName
        xNodeChild.Name = AttrNamePurchased
        xNodeChild.Value = Purchased.ToString()
        ' Used is only added when Purchased was added, and a failure of either discards the whole
        ' node rather than returning a partial one.
        b = xNodeGlblTime.AddAttribute(xNodeChild)
        If b Then
            xNodeChild = New GBXMLNode()
            xNodeChild.Name = AttrNameUsed
            xNodeChild.Value = Used.ToString()
            b = xNodeGlblTime.AddAttribute(xNodeChild)
        End If
        If Not b Then
            xNodeGlblTime = Nothing
        End If

        ConvertToXMLNode = xNodeGlblTime
    End Function

    Public Function ConvertFromXMLNode(ByVal XMLTime As GBXMLNode) As Boolean
        Dim b As Boolean
        Dim xNodeParam As GBXMLNode

        ' Validation runs through b: a Nothing argument or a node not named "Time" returns False
        ' and leaves both properties untouched.
        b = (Not XMLTime Is Nothing)
        If b Then
            b = (XMLTime.Name = NodeName)
        End If
        ' Both attributes are optional. A missing one leaves the current value, and a non-numeric
        ' one throws from CInt.
        If b Then
            xNodeParam = XMLTime.GetAttribute(AttrNamePurchased)
            If Not xNodeParam Is Nothing Then
                Purchased = CInt(xNodeParam.Value)
            End If
        End If
        If b Then
            xNodeParam = XMLTime.GetAttribute(AttrNameUsed)
            If Not xNodeParam Is Nothing Then
                Used = CInt(xNodeParam.Value)
            End If
        End If

        ' True means only that the node had the right name, not that either attribute was present.
        ' For example, a Time node carrying only Used="5" returns True, sets Used to 5 and leaves
        ' Purchased unchanged, which is -1 on a new instance.
        ConvertFromXMLNode = b
    End Function


    Private Sub Class_Initialize_Renamed()
        ' Both values start at -1, so converting a fresh instance writes Purchased="-1" and
        ' Used="-1" instead of omitting them.
        mvarPurchased = -1
        mvarUsed = -1
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
