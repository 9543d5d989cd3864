' Holds one inquiry (its type, option, permission status, date range, last transaction id, UTID,
' coding, and lists of permissions, tickets and counters) and converts it to and from a GBXMLNode
' tree named Inquiry. ConvertToXMLNode writes the scalar values as attributes or child nodes and
' skips any still at its unset value, such as null dates, id -1 or an empty UTID. It then hands
' each list item to that item's own ConvertToXMLNode. ConvertFromXMLNode reverses this: it
' requires a known Type attribute and appends the parsed items to the lists. Each list has one
' cursor shared by its GetFirst and GetNext functions, so two walks over the same list must not
' interleave.
Imports GBasic.Con
Imports GGlobal.Con

Public Class GInquiry

    ''' <summary>
    ''' Element and attribute names of the XML form; both conversion functions use these same
    ''' constants, which is what lets a written node read back.
    ''' </summary>
    Private Const NodeName As String = "Inquiry"
    Private Const AttrNameType As String = "Type"
    Private Const AttrNameOption As String = "Option"
    Private Const AttrNamePermissionStatus As String = "Status"
    Private Const AttrNameFrom As String = "From"
    Private Const AttrNameTo As String = "To"

    Private Const NodeNameLastTransactionId As String = "LastTransactionId"
    Private Const NodeNameUTID As String = "UTID"
    Private Const NodeNameCoding As String = "Coding"
    Private Const NodeNamePermission As String = "Permission"
    Private Const NodeNameTicket As String = "Ticket"
    Private Const NodeNameCounter As String = "Counter"

    ''' <summary>
    ''' Text values of the Type attribute, matched in both Select Case blocks; changing one changes
    ''' what is written and what is accepted.
    ''' </summary>
    Private Const AttrNameInquiryTypeTicketUsage As String = "TicketUsage"
    Private Const AttrNameInquiryTypePermissions As String = "Permissions"
    Private Const AttrNameInquiryTypeTransactions As String = "Transactions"
    Private Const AttrNameInquiryTypeTimeTicketPeriod As String = "TimeTicketPeriod"
    Private Const AttrNameInquiryTypeCounter As String = "Counter"
    Private Const AttrNameInquiryTypePoints As String = "Points"
    Private Const AttrNameInquiryTypeDays As String = "Days"

    Private mvarType As GGlobal.EACHS2InquiryType
    Private mvarOption As GGlobal.EACHS2InquiryOption
    Private mvarPermissionStatus As GGlobal.EACHS2InquiryPermissionStatus
    Private mvarFrom As GBasic.GBDate 'local copy
    Private mvarTo As GBasic.GBDate 'local copy
    ''' <summary>
    ''' -1 marks "no last transaction id", and ConvertToXMLNode omits the LastTransactionId child
    ''' for it.
    ''' </summary>
    Private mvarLastTransactionId As Integer 'local copy
    Private mvarUTID As String 'local copy
    Private mvarCoding As GGlobal.EACHS2Coding 'local copy

    ''' <summary>
    ''' Filled by the Add methods and by ConvertFromXMLNode, which appends without clearing, so
    ''' parsing twice into one instance accumulates items.
    ''' </summary>
    Private mcolPermissions As New List(Of GPermission) ' local copy
    Private mcolTickets As New List(Of GTicket) ' local copy
    Private mcolCounters As New List(Of GCounter) ' local copy

    ''' <summary>
    ''' Cursor indexes for the GetFirst/GetNext pairs, one per list; GetFirst resets to 0 and
    ''' GetNext increments without bound, so every GetNext past the end keeps returning Nothing.
    ''' </summary>
    Private CurrentPermission As Integer
    Private CurrentTicket As Integer
    Private CurrentCounter As Integer

    ''' <summary>
    ''' Starts each optional value at the sentinel that ConvertToXMLNode treats as absent: null
    ''' dates, status None and id -1. Type, Option and Coding keep their enum zero values, and UTID
    ''' stays Nothing.
    ''' </summary>
    Public Sub New()
        mvarFrom = New GBasic.GBDate
        mvarFrom.SetDateTimeNull()
        mvarTo = New GBasic.GBDate
        mvarTo.SetDateTimeNull()

        mvarPermissionStatus = GGlobal.EACHS2InquiryPermissionStatus.None
        mvarLastTransactionId = -1
    End Sub
    ''' <summary>
    ''' Builds a short label from the type name, then appends the status and UTID only when set; for
    ''' example, type EACHS2ITDays with status None and no UTID gives "Inquiry EACHS2ITDays".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Value As System.Text.StringBuilder = New System.Text.StringBuilder("Inquiry ")
        Value.Append(mvarType.ToString())

        If mvarPermissionStatus <> GGlobal.EACHS2InquiryPermissionStatus.None Then
            Value.Append(" ")
            Value.Append(mvarPermissionStatus.ToString())
        End If

        If Not String.IsNullOrEmpty(mvarUTID) Then
            Value.Append(" ")
            Value.Append(mvarUTID)
        End If

        Return Value.ToString()
    End Function
    Public Property TType() As GGlobal.EACHS2InquiryType
        Get
            TType = mvarType
        End Get
        Set(ByVal Value As GGlobal.EACHS2InquiryType)
            mvarType = Value
        End Set
    End Property
    Public Property OOption() As GGlobal.EACHS2InquiryOption
        Get
            OOption = mvarOption
        End Get
        Set(ByVal Value As GGlobal.EACHS2InquiryOption)
            mvarOption = Value
        End Set
    End Property
    Public Property PermissionStatus() As GGlobal.EACHS2InquiryPermissionStatus
        Get
            PermissionStatus = mvarPermissionStatus
        End Get
        Set(ByVal Value As GGlobal.EACHS2InquiryPermissionStatus)
            mvarPermissionStatus = Value
        End Set
    End Property
    Public Property From() As GBasic.GBDate
        Get
            From = mvarFrom
        End Get
        Set(ByVal Value As GBasic.GBDate)
            mvarFrom = Value
        End Set
    End Property
    Public Property TTo() As GBasic.GBDate
        Get
            TTo = mvarTo
        End Get
        Set(ByVal Value As GBasic.GBDate)
            mvarTo = Value
        End Set
    End Property
    Public Property LastTransactionId() As Integer
        Get
            LastTransactionId = mvarLastTransactionId
        End Get
        Set(ByVal Value As Integer)
            mvarLastTransactionId = Value
        End Set
    End Property
    Public Property UTID() As String
        Get
            UTID = mvarUTID
        End Get
        Set(ByVal Value As String)
            mvarUTID = Value
        End Set
    End Property
    Public Property Coding() As GGlobal.EACHS2Coding
        Get
            Coding = mvarCoding
        End Get
        Set(ByVal Value As GGlobal.EACHS2Coding)
            mvarCoding = Value
        End Set
    End Property

    Public Sub AddPermission(ByVal Permission As GPermission)
        mcolPermissions.Add(Permission)
    End Sub
    ''' <summary>
    ''' Resets the permission cursor and returns the first item, or Nothing when the list is empty.
    ''' </summary>
    Public Function GetFirstPermission() As GPermission
        CurrentPermission = 0
        If CurrentPermission < GetNumberOfPermission() Then GetFirstPermission = mcolPermissions.Item(CurrentPermission) Else GetFirstPermission = Nothing
    End Function
    ''' <summary>
    ''' Advances the shared cursor; with two permissions, GetFirst returns index 0, the first
    ''' GetNext returns index 1, and the next GetNext (cursor 2) returns Nothing.
    ''' </summary>
    Public Function GetNextPermission() As GPermission
        CurrentPermission = CurrentPermission + 1
        If CurrentPermission < GetNumberOfPermission() Then GetNextPermission = mcolPermissions.Item(CurrentPermission) Else GetNextPermission = Nothing
    End Function
    Public Function GetNumberOfPermission() As Integer
        GetNumberOfPermission = mcolPermissions.Count()
    End Function
    ''' <summary>
    ''' Linear search by UPId through the first/next cursor, so it restarts any permission walk
    ''' already in progress. With repeated UPIds it returns the first match, and with no match it
    ''' returns Nothing, because the loop ends only on a match or on Nothing.
    ''' </summary>
    Public Function GetPermission(ByVal UPID As String) As GPermission

        Dim Permission As GPermission

        Permission = GetFirstPermission()
        Do While Permission IsNot Nothing
            If Permission.UPId = UPID Then Exit Do
            Permission = GetNextPermission()
        Loop

        GetPermission = Permission

    End Function

    Public Sub AddCounter(ByVal Counter As GCounter)
        mcolCounters.Add(Counter)
    End Sub
    ''' <summary>
    ''' Same cursor scheme as for permissions, with its own index.
    ''' </summary>
    Public Function GetFirstCounter() As GCounter
        CurrentCounter = 0
        If CurrentCounter < GetNumberOfCounter() Then GetFirstCounter = mcolCounters.Item(CurrentCounter) Else GetFirstCounter = Nothing
    End Function
    Public Function GetNextCounter() As GCounter
        CurrentCounter = CurrentCounter + 1
        If CurrentCounter < GetNumberOfCounter() Then GetNextCounter = mcolCounters.Item(CurrentCounter) Else GetNextCounter = Nothing
    End Function
    Public Function GetNumberOfCounter() As Integer
        GetNumberOfCounter = mcolCounters.Count()
    End Function

    Public Sub AddTicket(ByVal Ticket As GTicket)
        mcolTickets.Add(Ticket)
    End Sub
    ''' <summary>
    ''' Same cursor scheme as for permissions, with its own index.
    ''' </summary>
    Public Function GetFirstTicket() As GTicket
        CurrentTicket = 0
        If CurrentTicket < GetNumberOfTicket() Then GetFirstTicket = mcolTickets.Item(CurrentTicket) Else GetFirstTicket = Nothing
    End Function
    Public Function GetNextTicket() As GTicket
        CurrentTicket = CurrentTicket + 1
        If CurrentTicket < GetNumberOfTicket() Then GetNextTicket = mcolTickets.Item(CurrentTicket) Else GetNextTicket = Nothing
    End Function
    Public Function GetNumberOfTicket() As Integer
        GetNumberOfTicket = mcolTickets.Count()
    End Function

    ''' <summary>
    ''' Chains Ok so that the first failed AddAttribute or AddChild skips all later steps, and the
    ''' function then returns Nothing rather than a partial node. Children follow a fixed order:
    ''' LastTransactionId, UTID, Coding, then all permissions, all tickets and all counters.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBasic.GBXMLNode

        Dim Inquiry As GBasic.GBXMLNode
        Dim InquiryNode As GBasic.GBXMLNode
        Dim AttributeNode As GBasic.GBXMLNode
        Dim Permission As GPermission
        Dim Ticket As GTicket
        Dim Counter As GCounter
        Dim Ok As Boolean

        Inquiry = New GBasic.GBXMLNode
        Inquiry.Name = NodeName

        AttributeNode = New GBasic.GBXMLNode
        AttributeNode.Name = AttrNameType
        ' Maps the enum to the text that ConvertFromXMLNode reads back; a type outside these seven
        ' cases leaves the attribute value as the new node holds it.
        Select Case TType
            Case GGlobal.EACHS2InquiryType.EACHS2ITTicketUsage
                AttributeNode.Value = AttrNameInquiryTypeTicketUsage
            Case GGlobal.EACHS2InquiryType.EACHS2ITTransactions
                AttributeNode.Value = AttrNameInquiryTypeTransactions
            Case GGlobal.EACHS2InquiryType.EACHS2ITPermissions
                AttributeNode.Value = AttrNameInquiryTypePermissions
            Case GGlobal.EACHS2InquiryType.EACHS2ITTimeTicketPeriod
                AttributeNode.Value = AttrNameInquiryTypeTimeTicketPeriod
            Case GGlobal.EACHS2InquiryType.EACHS2ITCounter
                AttributeNode.Value = AttrNameInquiryTypeCounter
            Case GGlobal.EACHS2InquiryType.EACHS2ITPoints
                AttributeNode.Value = AttrNameInquiryTypePoints
            Case GGlobal.EACHS2InquiryType.EACHS2ITDays
                AttributeNode.Value = AttrNameInquiryTypeDays

        End Select

        Ok = Inquiry.AddAttribute(AttributeNode)

        ' The option is left out when it is All (0). ConvertFromXMLNode reads it back with CInt, so it
        ' travels as its number.
        If Ok AndAlso OOption <> GGlobal.EACHS2InquiryOption.EACHS2IOAll Then
            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNameOption
            AttributeNode.Value = OOption

            Ok = Inquiry.AddAttribute(AttributeNode)
        End If

        ' Written as the enum member name, which ConvertFromXMLNode parses back with
        ' Enum.TryParse.
        If Ok AndAlso PermissionStatus <> GGlobal.EACHS2InquiryPermissionStatus.None Then
            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNamePermissionStatus
            AttributeNode.Value = PermissionStatus.ToString()

            Ok = Inquiry.AddAttribute(AttributeNode)
        End If

        ' Dates go out as ISO 8601 text only when set, so the constructor's null dates produce no
        ' From or To attribute.
        If Ok AndAlso Not From.DateTimeIsNull() Then
            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNameFrom
            AttributeNode.Value = From.ConvertToISO8601DateTime()

            Ok = Inquiry.AddAttribute(AttributeNode)
        End If

        If Ok AndAlso Not TTo.DateTimeIsNull() Then
            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNameTo
            AttributeNode.Value = TTo.ConvertToISO8601DateTime()

            Ok = Inquiry.AddAttribute(AttributeNode)
        End If

        If Ok AndAlso LastTransactionId <> -1 Then
            InquiryNode = New GBasic.GBXMLNode
            InquiryNode.Name = NodeNameLastTransactionId
            InquiryNode.Value = LastTransactionId

            Ok = Inquiry.AddChild(InquiryNode)
        End If

        ' In VB a UTID of Nothing also compares equal to "", so it is skipped as well.
        If Ok AndAlso UTID <> "" Then
            InquiryNode = New GBasic.GBXMLNode
            InquiryNode.Name = NodeNameUTID
            InquiryNode.Value = UTID

            Ok = Inquiry.AddChild(InquiryNode)
        End If

        ' Coding is always written, as its number, and read back with CInt.
        If Ok Then
            InquiryNode = New GBasic.GBXMLNode
            InquiryNode.Name = NodeNameCoding
            InquiryNode.Value = Coding

            Ok = Inquiry.AddChild(InquiryNode)
        End If

        ' A child whose own conversion returns Nothing is skipped without failing the inquiry;
        ' only a failed AddChild stops the loop and voids the result.
        If Ok Then

            For Each Permission In mcolPermissions
                InquiryNode = Permission.ConvertToXMLNode()

                If InquiryNode IsNot Nothing Then Ok = Inquiry.AddChild(InquiryNode)

                If Not Ok Then Exit For
            Next

        End If

        If Ok Then

            For Each Ticket In mcolTickets
                InquiryNode = Ticket.ConvertToXMLNode()

                If InquiryNode IsNot Nothing Then Ok = Inquiry.AddChild(InquiryNode)

                If Not Ok Then Exit For
            Next

        End If

        If Ok Then

            For Each Counter In mcolCounters
                InquiryNode = Counter.ConvertToXMLNode()

                If InquiryNode IsNot Nothing Then Ok = Inquiry.AddChild(InquiryNode)

                If Not Ok Then Exit For
            Next

        End If

        If Not Ok Then Inquiry = Nothing

        ConvertToXMLNode = Inquiry

    End Function
    ''' <summary>
    ''' The node must exist, be named Inquiry and carry a recognised Type; everything else is
    ''' optional. Fields are assigned as parsing proceeds, so after a False result the earlier
    ''' fields keep their new values. An absent value leaves the current one untouched, except UTID,
    ''' which is reset.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLInquiry As GBasic.GBXMLNode) As Boolean

        Dim InquiryNode As GBasic.GBXMLNode
        Dim AttributeNode As GBasic.GBXMLNode
        Dim Permission As GPermission
        Dim Ticket As GTicket
        Dim Counter As GCounter
        Dim Ok As Boolean

        Ok = XMLInquiry IsNot Nothing
        If Ok Then Ok = XMLInquiry.Name = NodeName

        'Inquiry type
        If Ok Then
            AttributeNode = XMLInquiry.GetAttribute(AttrNameType)

            Ok = AttributeNode IsNot Nothing

            If Ok Then

                Select Case AttributeNode.Value
                    Case AttrNameInquiryTypeTicketUsage
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITTicketUsage
                    ' "Properties" is also accepted as the Permissions type, while
                    ' ConvertToXMLNode always writes "Permissions".
                    Case AttrNameInquiryTypePermissions, "Properties"
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITPermissions
                    Case AttrNameInquiryTypeTransactions
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITTransactions
                    Case AttrNameInquiryTypeTimeTicketPeriod
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITTimeTicketPeriod
                    Case AttrNameInquiryTypeCounter
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITCounter
                    Case AttrNameInquiryTypePoints
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITPoints
                    Case AttrNameInquiryTypeDays
                        TType = GGlobal.EACHS2InquiryType.EACHS2ITDays
                    ' An unknown type fails the whole conversion, so no later field is read.
                    Case Else
                        Ok = False
                End Select

            End If

        End If

        'Inquiry option
        If Ok Then
            AttributeNode = XMLInquiry.GetAttribute(AttrNameOption)

            If AttributeNode IsNot Nothing Then
                ' CInt needs numeric text; a missing attribute leaves the option unchanged, which
                ' after construction means 0.
                OOption = CInt(AttributeNode.Value)
            End If

        End If

        'Permission status, written as its enum name
        If Ok Then
            AttributeNode = XMLInquiry.GetAttribute(AttrNamePermissionStatus)

            ' Text that TryParse cannot match does not fail the conversion; TryParse then sets the
            ' field to the enum's default value.
            If AttributeNode IsNot Nothing Then [Enum].TryParse(AttributeNode.Value, mvarPermissionStatus)

        End If

        'From
        If Ok Then
            AttributeNode = XMLInquiry.GetAttribute(AttrNameFrom)

            If AttributeNode IsNot Nothing Then
                ' Unlike the status, an unparsable date makes the conversion return False.
                Ok = From.ConvertFromISO8601DateTime(AttributeNode.Value)
            End If

        End If

        'To
        If Ok Then
            AttributeNode = XMLInquiry.GetAttribute(AttrNameTo)

            If AttributeNode IsNot Nothing Then
                Ok = TTo.ConvertFromISO8601DateTime(AttributeNode.Value)
            End If

        End If


        'LastTransactionId
        If Ok Then
            InquiryNode = XMLInquiry.GetChildFromName(NodeNameLastTransactionId)

            If InquiryNode IsNot Nothing Then
                ' Assigned through VB's implicit conversion from the node value; when the child is
                ' absent, the value after construction stays -1.
                LastTransactionId = InquiryNode.Value
            End If

        End If

        'UTID
        If Ok Then
            InquiryNode = XMLInquiry.GetChildFromName(NodeNameUTID)

            If InquiryNode IsNot Nothing Then
                UTID = InquiryNode.Value
            Else
                ' Cleared when absent, so a reused instance does not keep an old UTID.
                UTID = ""
            End If

        End If

        'Coding
        If Ok Then
            InquiryNode = XMLInquiry.GetChildFromName(NodeNameCoding)

            If InquiryNode IsNot Nothing Then
                Coding = CInt(InquiryNode.Value)
            End If

        End If


        'Permission
        If Ok Then
            ' Three separate passes each restart the child cursor with GetFirstChild. Other child
            ' names are ignored, and items that fail their own conversion are dropped while the
            ' inquiry still succeeds.
            InquiryNode = XMLInquiry.GetFirstChild()
            Do While InquiryNode IsNot Nothing
                If InquiryNode.Name = NodeNamePermission Then
                    Permission = New GPermission
                    If Permission.ConvertFromXMLNode(InquiryNode) Then
                        AddPermission(Permission)
                    End If
                End If
                InquiryNode = XMLInquiry.GetNextChild()
            Loop
        End If

        'Ticket
        If Ok Then
            InquiryNode = XMLInquiry.GetFirstChild()
            Do While InquiryNode IsNot Nothing
                ' Whitelist children are also read as tickets.
                If InquiryNode.Name = NodeNameTicket Or InquiryNode.Name = "Whitelist" Then
                    Ticket = New GTicket
                    If Ticket.ConvertFromXMLNode(InquiryNode) Then
                        AddTicket(Ticket)
                    End If
                End If
                InquiryNode = XMLInquiry.GetNextChild()
            Loop
        End If

        'Counter
        If Ok Then
            InquiryNode = XMLInquiry.GetFirstChild()
            Do While InquiryNode IsNot Nothing
                If InquiryNode.Name = NodeNameCounter Then
                    Counter = New GCounter
                    If Counter.ConvertFromXMLNode(InquiryNode) Then
                        AddCounter(Counter)
                    End If
                End If
                InquiryNode = XMLInquiry.GetNextChild()
            Loop
        End If


        ConvertFromXMLNode = Ok

    End Function
End Class
