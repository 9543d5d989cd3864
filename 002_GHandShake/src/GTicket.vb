' Holds one ticket record and converts it to and from a GBXMLNode tree. ConvertFromXMLNode fills
' the fields and appends a GPermission for each Permission child; ConvertToXMLNode writes them
' back in a fixed order. Permissions are read through a cursor shared by GetFirstPermission and
' GetNextPermission, so only one walk over them can be in progress at a time.
Option Explicit On
Option Strict On

Imports GBasic


Public Class GTicket
    Private Const AttrNameBlocked As String = "Blocked"

    Private Const NodeName As String = "Ticket"
    Private Const NodeNameUTID As String = "UTID"
    Private Const NodeNameCoding As String = "Coding"
    Private Const NodeNameRawData As String = "RawData"
    Private Const NodeNamePermission As String = "Permission"
    Private Const NodeNameNumberOfUPID As String = "NumberOfUPID"

    Private mvarUTID As String
    Public ReadOnly Property UTID() As String
        Get
            UTID = mvarUTID
        End Get
    End Property

    Private mvarCoding As GGlobal.EACHS2Coding
    Public ReadOnly Property Coding() As GGlobal.EACHS2Coding
        Get
            Coding = mvarCoding
        End Get
    End Property

    Private mvarRawData As String
    Public Property RawData() As String
        Get
            ' Leading and trailing spaces are stripped on read; the stored value keeps them.
            RawData = Trim(mvarRawData)
        End Get
        Set(ByVal Value As String)
            mvarRawData = Value
        End Set
    End Property

    Private mcolPermissions As New List(Of GPermission)
    ''' <summary>
    ''' -1 means the count is absent: the constructor sets it, ConvertToXMLNode then omits the
    ''' element, and ConvertFromXMLNode changes it only when the element is present.
    ''' </summary>
    Private mvarNumberOfUPID As Integer
    Public Property NumberOfUPID() As Integer
        Get
            NumberOfUPID = mvarNumberOfUPID
        End Get
        Set(ByVal Value As Integer)
            mvarNumberOfUPID = Value
        End Set
    End Property

    Private mvarDataCarrierStatus As DataCarrierStatusEnum
    Public ReadOnly Property DataCarrierStatus() As DataCarrierStatusEnum
        Get
            DataCarrierStatus = mvarDataCarrierStatus
        End Get
    End Property

    ''' <summary>
    ''' Cursor index for the permission walk; GetFirstPermission resets it to 0.
    ''' </summary>
    Private CurrentPermission As Integer

    Public Sub AddPermission(ByVal Permission As GPermission)
        mcolPermissions.Add(Permission)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there are no permissions.
    ''' </summary>
    Public Function GetFirstPermission() As GPermission
        CurrentPermission = 0
        If CurrentPermission < GetNumberOfPermission() Then
            GetFirstPermission = mcolPermissions.Item(CurrentPermission)
        Else
            GetFirstPermission = Nothing
        End If
    End Function

    Public Function GetNextPermission() As GPermission
        ' The cursor keeps advancing past the end, so every call after the last permission returns
        ' Nothing until GetFirstPermission is called again.
        CurrentPermission = CurrentPermission + 1
        If CurrentPermission < GetNumberOfPermission() Then
            GetNextPermission = mcolPermissions.Item(CurrentPermission)
        Else
            GetNextPermission = Nothing
        End If
    End Function

    Public Function GetNumberOfPermission() As Integer
        GetNumberOfPermission = mcolPermissions.Count()
    End Function

    ''' <summary>
    ''' Children are emitted as UTID, Coding as its numeric value, RawData, one node per permission,
    ''' then NumberOfUPID; the result is Nothing when a checked AddChild fails. DataCarrierStatus is
    ''' not written out.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim xNodeTicket As New GBXMLNode()
        xNodeTicket.Name = NodeName

        Dim xNodeChild As New GBXMLNode()
        xNodeChild.Name = NodeNameUTID
        xNodeChild.Value = UTID
        Dim b As Boolean = xNodeTicket.AddChild(xNodeChild)
        If b Then
            xNodeChild = New GBXMLNode()
            xNodeChild.Name = NodeNameCoding
            xNodeChild.Value = CStr(Coding)
            b = xNodeTicket.AddChild(xNodeChild)
        End If
        If b Then
            xNodeChild = New GBXMLNode()
            xNodeChild.Name = NodeNameRawData
            xNodeChild.Value = RawData
            xNodeTicket.AddChild(xNodeChild)
        End If
        If b Then
            For Each vvPermission As GPermission In mcolPermissions
                xNodeChild = vvPermission.ConvertToXMLNode()
                ' A permission that converts to Nothing is skipped rather than failing the ticket.
                If xNodeChild IsNot Nothing Then
                    b = xNodeTicket.AddChild(xNodeChild)
                End If
                If Not b Then
                    Exit For
                End If
            Next
        End If
        If b AndAlso NumberOfUPID <> -1 Then
            xNodeChild = New GBXMLNode()
            xNodeChild.Name = NodeNameNumberOfUPID
            xNodeChild.Value = CStr(NumberOfUPID)
            b = xNodeTicket.AddChild(xNodeChild)
        End If

        If Not b Then
            ConvertToXMLNode = Nothing
        Else
            ConvertToXMLNode = xNodeTicket
        End If
    End Function

    ''' <summary>
    ''' Accepts an element named Ticket or Whitelist. UTID and Coding are required and stop the
    ''' conversion when missing; RawData, permissions and NumberOfUPID are optional. Fields set
    ''' before a failure keep their new values.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLTicket As GBXMLNode) As Boolean
        Dim b As Boolean
        Dim xAttributeBlocked As GBXMLNode
        Dim xNodeParam As GBXMLNode

        b = (Not XMLTicket Is Nothing)
        If b Then
            b = (XMLTicket.Name = NodeName Or XMLTicket.Name = "Whitelist")
        End If
        If b Then
            xAttributeBlocked = XMLTicket.GetAttribute(AttrNameBlocked)
            ' Blocked set to yes or no in any letter case maps to Blocked or NotBlocked; a missing
            ' attribute or any other value gives Unknown.
            If xAttributeBlocked Is Nothing Then
                mvarDataCarrierStatus = DataCarrierStatusEnum.Unknown
            ElseIf String.Equals(xAttributeBlocked.Value, "Yes", StringComparison.InvariantCultureIgnoreCase) Then
                mvarDataCarrierStatus = DataCarrierStatusEnum.Blocked
            ElseIf String.Equals(xAttributeBlocked.Value, "No", StringComparison.InvariantCultureIgnoreCase) Then
                mvarDataCarrierStatus = DataCarrierStatusEnum.NotBlocked
            Else
                mvarDataCarrierStatus = DataCarrierStatusEnum.Unknown
            End If
        End If
        If b Then
            xNodeParam = XMLTicket.GetChildFromName(NodeNameUTID)
            b = (Not xNodeParam Is Nothing)
            If b Then
                mvarUTID = xNodeParam.Value
            End If
        End If
        If b Then
            xNodeParam = XMLTicket.GetChildFromName(NodeNameCoding)
            b = (Not xNodeParam Is Nothing)
            If b Then
                ' The text is converted to the enum through its number, so a numeric string is
                ' expected.
                mvarCoding = CType(xNodeParam.Value, GGlobal.EACHS2Coding)
            End If
        End If
        If b Then
            xNodeParam = XMLTicket.GetChildFromName(NodeNameRawData)
            If Not xNodeParam Is Nothing Then
                RawData = xNodeParam.Value
            End If
        End If
        If b Then
            ' Walks every child and passes over names other than Permission. Parsed permissions
            ' are appended to any already held, so converting twice on one ticket accumulates
            ' them.
            xNodeParam = XMLTicket.GetFirstChild()
            Do Until xNodeParam Is Nothing
                If xNodeParam.Name = NodeNamePermission Then
                    Dim vvPermission As New GPermission()
                    ' One permission that fails to parse ends the walk and makes the whole
                    ' conversion return False.
                    b = vvPermission.ConvertFromXMLNode(xNodeParam)
                    If Not b Then
                        Exit Do
                    End If
                    AddPermission(vvPermission)
                End If
                xNodeParam = XMLTicket.GetNextChild()
            Loop
        End If
        If b Then
            xNodeParam = XMLTicket.GetChildFromName(NodeNameNumberOfUPID)
            If Not xNodeParam Is Nothing Then
                ' CInt raises an exception for non-numeric text instead of returning False.
                NumberOfUPID = CInt(xNodeParam.Value)
            End If
        End If

        ConvertFromXMLNode = b
    End Function

    Private Sub Class_Initialize_Renamed()
        mvarNumberOfUPID = -1
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
