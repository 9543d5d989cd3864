Imports GBasic

''' <summary>
''' Point balance serialized as a "Points" node with Purchased and Used attributes.
''' </summary>
Public Class GPoints
    Private Const NodeName As String = "Points"

    Private Const AttrNamePurchased As String = "Purchased"
    Private Const AttrNameUsed As String = "Used"

    ''' <summary>
    ''' Both fields start at -1 through the constructor, so a property read before any assignment or
    ''' successful load returns -1.
    ''' </summary>
    Private mvarPurchased As Integer
    Private mvarUsed As Integer

    Public Property Purchased As Integer
        Get
            Purchased = mvarPurchased
        End Get
        Set(ByVal value As Integer)
            mvarPurchased = value
        End Set
    End Property

    Public Property Used As Integer
        Get
            Used = mvarUsed
        End Get
        Set(ByVal value As Integer)
            mvarUsed = value
        End Set
    End Property

    ''' <summary>
    ''' Purchased is added first, and Used is attempted only if that succeeded; any AddAttribute
    ''' failure makes the function return Nothing instead of a partial node.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim NPoints As New GBXMLNode
        NPoints.Name = NodeName
        Dim bOK As Boolean

        Dim NAttribute As New GBXMLNode
        NAttribute.Name = AttrNamePurchased
        NAttribute.Value = Purchased.ToString
        bOK = NPoints.AddAttribute(NAttribute)

        If bOK Then
            NAttribute = New GBXMLNode
            NAttribute.Name = AttrNameUsed
            NAttribute.Value = Used.ToString
            bOK = NPoints.AddAttribute(NAttribute)
        End If

        ' Nothing here makes GPermission omit the Points node rather than fail.
        If Not bOK Then NPoints = Nothing
        ConvertToXMLNode = NPoints
    End Function

    ''' <summary>
    ''' Returns False only when the node is Nothing or its name is not "Points"; missing attributes
    ''' still return True. For example, a Points node with only Used="3" read into a new object
    ''' gives Purchased -1, Used 3 and True.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByVal XMLPoints As GBXMLNode) As Boolean
        Dim bOK As Boolean
        Dim NAttribute As GBXMLNode

        bOK = Not XMLPoints Is Nothing
        If bOK Then bOK = XMLPoints.Name = NodeName

        If bOK Then
            NAttribute = XMLPoints.GetAttribute(AttrNamePurchased)
            If Not NAttribute Is Nothing Then
                ' Implicit conversion of the attribute text. Non-numeric text throws. A missing
                ' attribute keeps the current value.
                Purchased = NAttribute.Value
            End If
        End If

        If bOK Then
            NAttribute = XMLPoints.GetAttribute(AttrNameUsed)
            If Not NAttribute Is Nothing Then
                ' Same implicit text-to-integer conversion as Purchased: non-numeric text throws.
                Used = NAttribute.Value
            End If
        End If
        ConvertFromXMLNode = bOK
    End Function

    ''' <summary>
    ''' Sets the -1 starting values that a partial load leaves in place.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mvarPurchased = -1
        mvarUsed = -1
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
