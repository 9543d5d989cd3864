' Holds a location's id, name and type and converts them to and from a Location node, writing all
' three as attributes. Id -1 marks an unset location, for which output is Nothing, while name and
' type are written only when non-empty.
Imports GBasic.Con
Imports GGlobal.Con

Public Class GLocation

    Private Const NodeName As String = "Location"
    ''' <summary>
    ''' Despite the Node prefix, these are used as attribute names.
    ''' </summary>
    Private Const NodeNameId As String = "Id"
    Private Const NodeNameName As String = "Name"
    Private Const NodeNameType As String = "Type"


    Private mvarId As Integer 'local copy
    Private mvarName As String 'local copy
    Private mvarType As String 'local copy

    Public Property Id() As Integer
        Get
            Id = mvarId
        End Get
        Set(ByVal Value As Integer)
            mvarId = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property
    Public Property TType() As String
        Get
            TType = mvarType
        End Get
        Set(ByVal Value As String)
            mvarType = Value
        End Set
    End Property
    Public Function ConvertToXMLNode() As GBasic.GBXMLNode

        Dim Location As GBasic.GBXMLNode
        Dim AttributeNode As GBasic.GBXMLNode
        Dim Ok As Boolean

        Location = New GBasic.GBXMLNode
        Location.Name = NodeName

        ' Id is mandatory on output: the constructor's -1 yields Nothing instead of a node.
        Ok = Id <> -1

        If Ok Then
            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = NodeNameId
            AttributeNode.Value = CStr(Id)

            Ok = Location.AddAttribute(AttributeNode)
        End If

        ' And, not AndAlso, so both sides are evaluated; an empty name or type is simply left out.
        If Ok And Name <> "" Then

            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = NodeNameName
            AttributeNode.Value = Name

            Ok = Location.AddAttribute(AttributeNode)
        End If

        If Ok And TType <> "" Then

            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = NodeNameType
            AttributeNode.Value = TType

            Ok = Location.AddAttribute(AttributeNode)
        End If

        If Not Ok Then Location = Nothing

        ConvertToXMLNode = Location

    End Function
    ''' <summary>
    ''' Returns True only when the node is named Location and has Id, Name and Type attributes, so a
    ''' node written without a name or type returns False. Values are assigned as they are found, so
    ''' a failure leaves the earlier properties changed.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLLocation As GBasic.GBXMLNode) As Boolean


        Dim AttributeNode As GBasic.GBXMLNode

        Dim Ok As Boolean

        Ok = XMLLocation IsNot Nothing
        If Ok Then Ok = XMLLocation.Name = NodeName

        'Id
        If Ok Then

            AttributeNode = XMLLocation.GetAttribute(NodeNameId)

            Ok = AttributeNode IsNot Nothing

            ' Takes the value through VB's implicit conversion, so the attribute text must be
            ' numeric.
            If Ok Then Id = AttributeNode.Value

        End If

        'Name
        If Ok Then

            AttributeNode = XMLLocation.GetAttribute(NodeNameName)
            Ok = AttributeNode IsNot Nothing

            If Ok Then Name = AttributeNode.Value

        End If

        'Type
        If Ok Then

            AttributeNode = XMLLocation.GetAttribute(NodeNameType)
            Ok = AttributeNode IsNot Nothing

            If Ok Then TType = AttributeNode.Value

        End If

        ConvertFromXMLNode = Ok
    End Function

    ''' <summary>
    ''' Defaults match the sentinels ConvertToXMLNode tests: -1 for Id, and empty strings for Name
    ''' and Type.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Id = -1
        Name = ""
        TType = ""
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
