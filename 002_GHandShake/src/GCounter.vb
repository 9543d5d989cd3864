' Holds one counter's id, name, type, location, entry and exit counts, limits and locked flag, and
' maps them to and from a "Counter" GBXMLNode. The constructor puts unset markers (-1, empty name,
' EACHS2CTNone) in most fields. ConvertToXMLNode returns Nothing unless Id, Name and Type are all
' set, and it leaves out counts and limits that are still -1. ConvertFromXMLNode needs the Id,
' Name and Type attributes and the Locked child, but the other children are optional. Both methods
' carry one flag through their steps, so the first failed step skips every step after it.
Option Explicit On 

Imports GBasic

Public Class GCounter

    ''' <summary>
    ''' Element name written on output and required on input.
    ''' </summary>
    Private Const NodeName = "Counter"

    Private Const AttrNameId = "Id"
    Private Const AttrNameName = "Name"
    Private Const AttrNameType = "Type"

    Private Const NodeNameLocation = "Location"
    Private Const NodeNameEntries = "Entries"
    Private Const NodeNameExits = "Exits"
    Private Const NodeNameUpperLimit = "UpperLimit"
    Private Const NodeNameLowerLimit = "LowerLimit"
    Private Const NodeNameLocked = "Locked"

    ' Counter Class Variables
    Private mvarId As Integer
    Private mvarName As String
    Private mvarType As GGlobal.EACHS2CounterType
    ''' <summary>
    ''' Created by the constructor, so ConvertToXMLNode and ConvertFromXMLNode can call into it
    ''' without a null check, unless the Location property is set to Nothing.
    ''' </summary>
    Private mvarLocation As GLocation
    Private mvarEntries As Integer
    Private mvarExits As Integer
    Private mvarUpperLimit As Integer
    Private mvarLowerLimit As Integer
    ''' <summary>
    ''' The constructor does not set this, so it starts False, and ConvertToXMLNode always writes
    ''' it.
    ''' </summary>
    Private mvarLocked As Boolean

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
    Public Property TType() As GGlobal.EACHS2CounterType
        Get
            TType = mvarType
        End Get
        Set(ByVal Value As GGlobal.EACHS2CounterType)
            mvarType = Value
        End Set
    End Property
    Public Property Location() As GLocation
        Get
            Location = mvarLocation
        End Get
        Set(ByVal Value As GLocation)
            mvarLocation = Value
        End Set
    End Property
    Public Property Entries() As Integer
        Get
            Entries = mvarEntries
        End Get
        Set(ByVal Value As Integer)
            mvarEntries = Value
        End Set
    End Property
    Public Property Exits() As Integer
        Get
            Exits = mvarExits
        End Get
        Set(ByVal Value As Integer)
            mvarExits = Value
        End Set
    End Property
    Public Property UpperLimit() As Integer
        Get
            UpperLimit = mvarUpperLimit
        End Get
        Set(ByVal Value As Integer)
            mvarUpperLimit = Value
        End Set
    End Property
    Public Property LowerLimit() As Integer
        Get
            LowerLimit = mvarLowerLimit
        End Get
        Set(ByVal Value As Integer)
            mvarLowerLimit = Value
        End Set
    End Property
    Public Property Locked() As Boolean
        Get
            Locked = mvarLocked
        End Get
        Set(ByVal Value As Boolean)
            mvarLocked = Value
        End Set
    End Property

    ' This will convert a Counter to XML Node
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        ' An Id of -1 does not just drop the attribute. It makes Proceed False, so the whole
        ' method returns Nothing.
        Proceed = Id <> -1
        If Proceed Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = AttrNameId
            nodeTemp.Value = Id
            Proceed = XMLNode.AddAttribute(nodeTemp)
        End If

        If Proceed Then
            ' An empty name has the same effect as an unset Id: the whole result becomes Nothing.
            Proceed = Name <> ""
            If Proceed Then
                nodeTemp = New GBXMLNode
                nodeTemp.Name = AttrNameName
                nodeTemp.Value = Name
                Proceed = XMLNode.AddAttribute(nodeTemp)
            End If
        End If

        If Proceed Then
            ' EACHS2CTNone is the constructor's unset value and also fails the conversion.
            ' ConvertFromXMLNode accepts only "0" or "1" for this attribute.
            Proceed = TType <> GGlobal.EACHS2CounterType.EACHS2CTNone
            If Proceed Then
                nodeTemp = New GBXMLNode
                nodeTemp.Name = AttrNameType
                nodeTemp.Value = TType
                Proceed = XMLNode.AddAttribute(nodeTemp)
            End If
        End If

        If Proceed Then
            ' A location that gives back Nothing is skipped without failing the counter.
            nodeTemp = Location.ConvertToXMLNode()
            If Not nodeTemp Is Nothing Then
                Proceed = XMLNode.AddChild(nodeTemp)
            End If
        End If

        ' -1 is the unset marker. The child is omitted and Proceed stays True. For example,
        ' Entries = -1 writes no Entries node, while Entries = 0 writes one.
        If Proceed And Entries <> -1 Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameEntries
            nodeTemp.Value = Entries
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Proceed And Exits <> -1 Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameExits
            nodeTemp.Value = Exits
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Proceed And UpperLimit <> -1 Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameUpperLimit
            nodeTemp.Value = UpperLimit
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Proceed And LowerLimit <> -1 Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameLowerLimit
            nodeTemp.Value = LowerLimit
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Proceed Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameLocked
            ' Written as "1" or "0", the only two texts ConvertFromXMLNode accepts back.
            nodeTemp.Value = IIf(Locked, "1", "0")
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Not Proceed Then
            ' A failed AddAttribute or AddChild throws away the half-built node, so callers see
            ' either a complete node or Nothing.
            XMLNode = Nothing
        End If
        ConvertToXMLNode = XMLNode
    End Function

    ' This will convert XML Node to Counter.
    Function ConvertFromXMLNode(ByRef XMLCounter As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode
        Dim nodeChild As GBXMLNode

        ' Fields assigned before a later step fails keep their new values, so a False result can
        ' leave this object partly updated.
        Successful = Not XMLCounter Is Nothing
        If Successful Then
            Successful = XMLCounter.Name = NodeName
        End If

        If Successful Then
            nodeTemp = XMLCounter.GetAttribute(AttrNameId)
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                Id = CInt(nodeTemp.Value)
            End If
        End If

        If Successful Then
            nodeTemp = XMLCounter.GetAttribute(AttrNameName)
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                Name = nodeTemp.Value
            End If
        End If

        If Successful Then
            nodeTemp = XMLCounter.GetAttribute(AttrNameType)
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                ' "0" maps to a system counter and "1" to a user counter. Any other text fails the
                ' whole read.
                Select Case nodeTemp.Value
                    Case "0"
                        TType = GGlobal.EACHS2CounterType.EACHS2CTSystemCounter
                    Case "1"
                        TType = GGlobal.EACHS2CounterType.EACHS2CTUserCounter
                    Case Else
                        Successful = False
                End Select
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameLocation)
            If Not nodeChild Is Nothing Then
                ' Fills the existing GLocation in place instead of replacing it.
                Successful = Location.ConvertFromXMLNode(nodeChild)
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameEntries)
            ' When this child is missing, Entries keeps its value, which is -1 on a newly built
            ' counter.
            If Not nodeChild Is Nothing Then
                Entries = CInt(nodeChild.Value)
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameExits)
            If Not nodeChild Is Nothing Then
                Exits = CInt(nodeChild.Value)
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameUpperLimit)
            If Not nodeChild Is Nothing Then
                UpperLimit = CInt(nodeChild.Value)
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameLowerLimit)
            If Not nodeChild Is Nothing Then
                LowerLimit = CInt(nodeChild.Value)
            End If
        End If

        If Successful Then
            nodeChild = XMLCounter.GetChildFromName(NodeNameLocked)
            ' Unlike the count and limit children, Locked is required. A missing node makes the
            ' read fail.
            Successful = Not nodeChild Is Nothing
            If Successful Then
                Select Case nodeChild.Value
                    Case "0"
                        mvarLocked = False
                    Case "1"
                        mvarLocked = True
                    Case Else
                        Successful = False
                End Select
            End If
        End If

        ConvertFromXMLNode = Successful
    End Function

    Sub New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Locked is not reset here, so it keeps the Boolean default False.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mvarId = -1
        Name = ""
        mvarType = GGlobal.EACHS2CounterType.EACHS2CTNone
        mvarLocation = New GLocation
        Entries = -1
        Exits = -1
        UpperLimit = -1
        LowerLimit = -1
    End Sub

End Class
