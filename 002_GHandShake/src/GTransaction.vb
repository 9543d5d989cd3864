' Represents one transaction with its id, timestamp, status, validation flag, release count and
' the venue, area, gate and checkpoint it belongs to, and maps it to and from a Transaction XML
' element. Scalar fields travel as attributes and the four location objects as child elements that
' they serialise themselves. The constructor creates all four location objects and a null date up
' front, so both conversion methods call into them directly. CurrentValue and UsedValue are only
' read from XML, never written.
Option Explicit On
Option Strict On

Imports GBasic


Public Class GTransaction
    Private Const NodeName As String = "Transaction"
    Private Const AttrNameTransactionId As String = "TransactionId"
    Private Const AttrNameDate As String = "Date"
    Private Const AttrNameStatus As String = "Status"
    Private Const AttrNameValidated As String = "Validated"
    Private Const AttrNameReleases As String = "Releases"
    Private Const NodeNameVenue As String = "Venue"
    Private Const NodeNameArea As String = "Area"
    Private Const NodeNameGate As String = "Gate"
    Private Const NodeNameCheckpoint As String = "Checkpoint"
    Private Const AttrNameCurrentValue As String = "CurrentValue"
    Private Const AttrNameUsedValue As String = "UsedValue"

    Private mvarTransactionId As Integer
    Public Property TransactionId() As Integer
        Get
            TransactionId = mvarTransactionId
        End Get
        Set(ByVal value As Integer)
            mvarTransactionId = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as a null date; ConvertFromXMLNode parses into this same object rather than replacing
    ''' it.
    ''' </summary>
    Private mvarDate As GBDate
    Public Property DDate() As GBDate
        Get
            DDate = mvarDate
        End Get
        Set(ByVal Value As GBDate)
            mvarDate = Value
        End Set
    End Property

    Private mvarStatus As GGlobal.EACHS2TransactionStatus
    Public Property Status() As GGlobal.EACHS2TransactionStatus
        Get
            Status = mvarStatus
        End Get
        Set(ByVal value As GGlobal.EACHS2TransactionStatus)
            mvarStatus = value
        End Set
    End Property

    Private mvarValidated As Boolean
    Public Property Validated() As Boolean
        Get
            Validated = mvarValidated
        End Get
        Set(ByVal value As Boolean)
            mvarValidated = value
        End Set
    End Property

    Private mvarReleases As Integer
    Public Property Releases() As Integer
        Get
            Releases = mvarReleases
        End Get
        Set(ByVal value As Integer)
            mvarReleases = value
        End Set
    End Property

    Private mvarVenue As GVenue
    Public Property Venue() As GVenue
        Get
            Venue = mvarVenue
        End Get
        Set(ByVal Value As GVenue)
            mvarVenue = Value
        End Set
    End Property
    Private mvarArea As GArea
    Public Property Area() As GArea
        Get
            Area = mvarArea
        End Get
        Set(ByVal Value As GArea)
            mvarArea = Value
        End Set
    End Property
    Private mvarGate As GGate
    Public Property Gate() As GGate
        Get
            Gate = mvarGate
        End Get
        Set(ByVal Value As GGate)
            mvarGate = Value
        End Set
    End Property
    Private mvarCheckpoint As GCheckPoint
    Public Property Checkpoint() As GCheckPoint
        Get
            Checkpoint = mvarCheckpoint
        End Get
        Set(ByVal Value As GCheckPoint)
            mvarCheckpoint = Value
        End Set
    End Property


    ''' <summary>
    ''' -1 after parsing when the attribute is absent; 0 on a freshly constructed object.
    ''' </summary>
    Private mvarCurrentValue As Integer

    Public ReadOnly Property CurrentValue() As Integer
        Get
            CurrentValue = mvarCurrentValue
        End Get
    End Property

    Private mvarUsedValue As Integer

    Public ReadOnly Property UsedValue() As Integer
        Get
            UsedValue = mvarUsedValue
        End Get
    End Property

    ''' <summary>
    ''' Attributes go out in the order TransactionId, Date, Status, Validated, Releases, followed by
    ''' the four child elements. An id of 0 counts as unset: the method then returns Nothing at
    ''' once, as it does when any AddAttribute or AddChild fails.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim xNodeTransaction, xNodeChild As GBXMLNode
        Dim xAttributeTransaction As GBXMLNode
        Dim b As Boolean

        xNodeTransaction = New GBXMLNode()
        xNodeTransaction.Name = NodeName

        b = (TransactionId <> 0)
        If b Then
            xAttributeTransaction = New GBXMLNode()
            xAttributeTransaction.Name = AttrNameTransactionId
            xAttributeTransaction.Value = CStr(TransactionId)
            b = xNodeTransaction.AddAttribute(xAttributeTransaction)
        End If
        If b Then
            xAttributeTransaction = New GBXMLNode()
            xAttributeTransaction.Name = AttrNameDate
            ' Written in ISO 8601 form, which ConvertFromXMLNode reads back with the matching
            ' parse.
            xAttributeTransaction.Value = DDate.ConvertToISO8601DateTime()
            b = xNodeTransaction.AddAttribute(xAttributeTransaction)
        End If
        If b Then
            xAttributeTransaction = New GBXMLNode()
            xAttributeTransaction.Name = AttrNameStatus
            ' Status goes out as its integer value rather than its name, matching the TryParse on
            ' read.
            xAttributeTransaction.Value = CInt(Status).ToString()
            b = xNodeTransaction.AddAttribute(xAttributeTransaction)
        End If
        If b Then
            xAttributeTransaction = New GBXMLNode()
            xAttributeTransaction.Name = AttrNameValidated
            ' Encoded as "1" or "0"; on read only exactly "1" counts as true.
            xAttributeTransaction.Value = CStr(IIf(Validated, "1", "0"))
            b = xNodeTransaction.AddAttribute(xAttributeTransaction)
        End If
        If b Then
            xAttributeTransaction = New GBXMLNode()
            xAttributeTransaction.Name = AttrNameReleases
            xAttributeTransaction.Value = Releases.ToString()
            b = xNodeTransaction.AddAttribute(xAttributeTransaction)
        End If
        If b Then
            xNodeChild = Venue.ConvertToXMLNode()
            ' A location object that converts to Nothing is left out instead of failing the
            ' transaction.
            If Not xNodeChild Is Nothing Then
                b = xNodeTransaction.AddChild(xNodeChild)
            End If
        End If
        If b Then
            xNodeChild = Area.ConvertToXMLNode()
            If Not xNodeChild Is Nothing Then
                b = xNodeTransaction.AddChild(xNodeChild)
            End If
        End If
        If b Then
            xNodeChild = Gate.ConvertToXMLNode()
            If Not xNodeChild Is Nothing Then
                b = xNodeTransaction.AddChild(xNodeChild)
            End If
        End If
        If b Then
            xNodeChild = Checkpoint.ConvertToXMLNode()
            If Not xNodeChild Is Nothing Then
                b = xNodeTransaction.AddChild(xNodeChild)
            End If
        End If
        If Not b Then
            xNodeTransaction = Nothing
        End If

        ConvertToXMLNode = xNodeTransaction
    End Function


    ''' <summary>
    ''' Requires an element named Transaction with TransactionId, Date, Status, Validated and
    ''' Releases attributes; any one missing or unparsable makes it return False, with earlier
    ''' fields already set. The location children are optional, but one that is present and fails to
    ''' parse also gives False.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLTransaction As GBXMLNode) As Boolean
        Dim b As Boolean
        Dim xAttribute, xSide As GBXMLNode

        b = (Not XMLTransaction Is Nothing)
        If b Then
            b = (XMLTransaction.Name = NodeName)
        End If
        If b Then
            ' These two attributes are optional and default to -1; CInt throws rather than failing
            ' softly on non-numeric text.
            xAttribute = XMLTransaction.GetAttribute(AttrNameCurrentValue)
            If Not xAttribute Is Nothing Then
                mvarCurrentValue = CInt(xAttribute.Value)
            Else
                mvarCurrentValue = -1
            End If
            xAttribute = XMLTransaction.GetAttribute(AttrNameUsedValue)
            If Not xAttribute Is Nothing Then
                mvarUsedValue = CInt(xAttribute.Value)
            Else
                mvarUsedValue = -1
            End If
        End If
        If b Then
            ' Each required attribute is found by scanning from the first attribute again, so
            ' their order in the XML does not matter.
            xAttribute = XMLTransaction.GetFirstAttribute()
            Do Until xAttribute Is Nothing
                If xAttribute.Name = AttrNameTransactionId Then Exit Do
                xAttribute = XMLTransaction.GetNextAttribute()
            Loop
            b = (Not xAttribute Is Nothing)
            If b Then
                ' Any numeric text is accepted here, 0 included, although ConvertToXMLNode refuses
                ' to write an id of 0.
                TransactionId = CInt(xAttribute.Value)
            End If
        End If
        If b Then
            xAttribute = XMLTransaction.GetFirstAttribute()
            Do Until xAttribute Is Nothing
                If xAttribute.Name = AttrNameDate Then Exit Do
                xAttribute = XMLTransaction.GetNextAttribute()
            Loop
            b = (Not xAttribute Is Nothing)
            If b Then
                ' Parsing into the existing GBDate keeps the constructor's object; its result
                ' decides whether conversion goes on.
                b = DDate.ConvertFromISO8601DateTime(xAttribute.Value)
            End If
        End If
        Dim iStatus As Integer
        If b Then
            xAttribute = XMLTransaction.GetFirstAttribute()
            Do Until xAttribute Is Nothing
                If xAttribute.Name = AttrNameStatus Then Exit Do
                xAttribute = XMLTransaction.GetNextAttribute()
            Loop
            ' Any integer is accepted, even one that matches no defined member, because CType to
            ' an enum does not check the value.
            b = (Not xAttribute Is Nothing AndAlso Integer.TryParse(xAttribute.Value, iStatus))
            If b Then
                Status = CType(iStatus, GGlobal.EACHS2TransactionStatus)
            End If
        End If
        If b Then
            xAttribute = XMLTransaction.GetFirstAttribute()
            Do Until xAttribute Is Nothing
                If xAttribute.Name = AttrNameValidated Then Exit Do
                xAttribute = XMLTransaction.GetNextAttribute()
            Loop
            b = (Not xAttribute Is Nothing)
            If b Then
                Validated = (xAttribute.Value = "1")
            End If
        End If
        If b Then
            xAttribute = XMLTransaction.GetFirstAttribute()
            Do Until xAttribute Is Nothing
                If xAttribute.Name = AttrNameReleases Then Exit Do
                xAttribute = XMLTransaction.GetNextAttribute()
            Loop
            ' Releases is passed ByRef as a property, so Visual Basic copies the parsed value back
            ' into it; when parsing fails it becomes 0.
            b = (Not xAttribute Is Nothing AndAlso Integer.TryParse(xAttribute.Value, Releases))
        End If
        If b Then
            ' Children are looked up by name and parsed into the existing location objects, so an
            ' absent child leaves that object as it was.
            xSide = XMLTransaction.GetChildFromName(NodeNameVenue)
            If Not xSide Is Nothing Then
                b = Venue.ConvertFromXMLNode(xSide)
            End If
        End If
        If b Then
            xSide = XMLTransaction.GetChildFromName(NodeNameArea)
            If Not xSide Is Nothing Then
                b = Area.ConvertFromXMLNode(xSide)
            End If
        End If
        If b Then
            xSide = XMLTransaction.GetChildFromName(NodeNameGate)
            If Not xSide Is Nothing Then
                b = Gate.ConvertFromXMLNode(xSide)
            End If
        End If
        If b Then
            xSide = XMLTransaction.GetChildFromName(NodeNameCheckpoint)
            If Not xSide Is Nothing Then
                b = Checkpoint.ConvertFromXMLNode(xSide)
            End If
        End If

        ConvertFromXMLNode = b
    End Function

    ''' <summary>
    ''' Gives every instance a null date and empty location objects so neither conversion method
    ''' meets Nothing for them; TransactionId becomes 0, the unset value.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mvarTransactionId = Nothing
        mvarDate = New GBDate()
        mvarDate.SetDateTimeNull()
        mvarValidated = False
        mvarArea = New GArea()
        mvarCheckpoint = New GCheckPoint()
        mvarGate = New GGate()
        mvarVenue = New GVenue()
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mvarArea = Nothing
        mvarCheckpoint = Nothing
        mvarGate = Nothing
        mvarVenue = Nothing
    End Sub
End Class
