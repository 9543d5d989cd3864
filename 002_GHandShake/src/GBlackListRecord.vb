Option Strict Off
Option Explicit On

Imports GBasic

''' <summary>
''' Blacklist record for one token: UTID, coding, action, blocking type and reason, and for a
''' permission blocking the permissions to block, with XML round-tripping.
''' </summary>
Public Class GBlackListRecord
    ''' <summary>
    ''' Name of the root node; ConvertFromXMLNode returns False for a node with any other name, and
    ''' the other constants name its direct children.
    ''' </summary>
    Private Const NodeName As String = "BlacklistRecord"
    Private Const NodeNameAction As String = "Action"
    Private Const NodeNameUTID As String = "UTID"
    Private Const NodeNameCoding As String = "Coding"
    Private Const NodeNameBlockingType As String = "BlockingType"
    Private Const NodeNameBlockingReason As String = "BlockingReason"
    Private Const NodeNamePermission As String = "Permission"

    'local copy of enum EACHS2Action
    Private mvarAction As EACHS2Action
    Private mvarUTID As String
    Private mvarCoding As EACHS2Coding
    Private mvarBlockingType As EACHS2BlockingType
    Private mvarBlockingReason As EACHS2BlockingReason

    ''' <summary>
    ''' Permissions keep the order in which they were added, and duplicates are allowed.
    ''' ConvertToXMLNode writes them as Permission children after the scalar fields.
    ''' </summary>
    Private mcolPermissions As New List(Of GPermission)

    ''' <summary>
    ''' Lists the UPIds of all permissions comma-separated in brackets, e.g. "[a,b]", or "[]" when
    ''' there are none.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim pl As New List(Of String)
        For Each p As GPermission In mcolPermissions
            pl.Add(p.UPId)
        Next p
        ' The result starts with the action text from EACHS2ActionToString, then the word
        ' BlacklistRecord, then the UTID, then the bracketed UPId list.
        Return $"{EACHS2ActionToString(mvarAction)} BlacklistRecord {mvarUTID} [{String.Join(",", pl)}]"
    End Function

    Public Property Action() As EACHS2Action
        Get
            Action = mvarAction
        End Get
        Set(ByVal Value As EACHS2Action)
            mvarAction = Value
        End Set
    End Property

    Public Property BlockingType() As EACHS2BlockingType
        Get
            BlockingType = mvarBlockingType
        End Get
        Set(ByVal Value As EACHS2BlockingType)
            mvarBlockingType = Value
        End Set
    End Property

    Public Property BlockingReason() As EACHS2BlockingReason
        Get
            BlockingReason = mvarBlockingReason
        End Get
        Set(ByVal Value As EACHS2BlockingReason)
            mvarBlockingReason = Value
        End Set
    End Property

    Public Sub SetCodingAndUTID(ByVal coding As EACHS2Coding, ByVal UTID As String)
        mvarCoding = coding
        mvarUTID = UTID
    End Sub

    ''' <summary>
    ''' Coding and UTID both come from the same full serial number, so the two always describe one
    ''' token.
    ''' </summary>
    Public Sub SetCodingAndUTID(ByVal serialNumberFull As String)
        mvarCoding = MakeCoding(serialNumberFull)
        mvarUTID = MakeUTID(serialNumberFull)
    End Sub

    ReadOnly Property UTID() As String
        Get
            UTID = mvarUTID
        End Get
    End Property

    ReadOnly Property Coding() As EACHS2Coding
        Get
            Coding = mvarCoding
        End Get
    End Property

    ''' <summary>
    ''' The permissions to block when BlockingType is a permission blocking.
    ''' </summary>
    Public Sub AddPermission(ByVal Permission As GPermission)
        mcolPermissions.Add(Permission)
    End Sub

    Public Function ConvertToXMLNode() As GBXMLNode
        Dim pn As GBXMLNode
        Dim XMLBlacklistRecord As New GBXMLNode()

        XMLBlacklistRecord.Name = NodeName

        Dim alright As Boolean = True

        ' EACHS2ANone writes no Action child.
        If Me.Action <> EACHS2Action.EACHS2ANone Then
            pn = New GBXMLNode()
            pn.Name = NodeNameAction
            ' The letters I, D and U must match the Select in ConvertFromXMLNode, which turns any
            ' other letter into a failed read.
            Select Case Me.Action
                Case EACHS2Action.EACHS2AInsert
                    pn.Value = "I"
                Case EACHS2Action.EACHS2ADelete
                    pn.Value = "D"
                Case EACHS2Action.EACHS2AUpdate
                    pn.Value = "U"
            End Select
            alright = XMLBlacklistRecord.AddChild(pn)
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameUTID
            pn.Value = Me.UTID
            alright = XMLBlacklistRecord.AddChild(pn)
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameCoding
            ' Under Option Strict Off the enum is written as its numeric value, which
            ' ConvertFromXMLNode reads back with CInt; BlockingType and BlockingReason below work
            ' the same way.
            pn.Value = Me.Coding
            alright = XMLBlacklistRecord.AddChild(pn)
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameBlockingType
            pn.Value = Me.BlockingType
            alright = XMLBlacklistRecord.AddChild(pn)
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameBlockingReason
            pn.Value = Me.BlockingReason
            alright = XMLBlacklistRecord.AddChild(pn)
        End If

        If alright Then
            ' A permission whose ConvertToXMLNode returns Nothing is skipped without failing. Only
            ' a failed AddChild stops the loop.
            For Each p As GPermission In mcolPermissions
                pn = p.ConvertToXMLNode()
                If Not pn Is Nothing Then
                    alright = XMLBlacklistRecord.AddChild(pn)
                End If

                If Not alright Then
                    Exit For
                End If
            Next p
        End If

        ' Any failed AddChild discards the whole node rather than returning a partial one.
        If Not alright Then
            ConvertToXMLNode = Nothing
        Else
            ConvertToXMLNode = XMLBlacklistRecord
        End If
    End Function

    ''' <summary>
    ''' UTID and Coding are required; a missing BlockingType or BlockingReason keeps its value.
    ''' Permissions are appended to the existing list.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLBlacklistRecord As GBXMLNode) As Boolean
        Dim alright As Boolean
        Dim pn As GBXMLNode

        ' A Nothing node or a wrong root name returns False before any field is touched.
        alright = Not XMLBlacklistRecord Is Nothing

        If alright Then
            alright = XMLBlacklistRecord.Name = NodeName
        End If

        If alright Then
            ' A missing Action child leaves Action unchanged. An Action child holding any letter
            ' other than I, D or U fails the whole read.
            pn = XMLBlacklistRecord.GetChildFromName(NodeNameAction)
            If Not pn Is Nothing Then
                Select Case pn.Value
                    Case "I"
                        Action = EACHS2Action.EACHS2AInsert
                    Case "D"
                        Action = EACHS2Action.EACHS2ADelete
                    Case "U"
                        Action = EACHS2Action.EACHS2AUpdate
                    Case Else
                        alright = False
                End Select
            End If
        End If

        If alright Then
            pn = XMLBlacklistRecord.GetChildFromName(NodeNameUTID)
            alright = Not pn Is Nothing
            If alright Then
                mvarUTID = pn.Value
            End If
        End If

        If alright Then
            pn = XMLBlacklistRecord.GetChildFromName(NodeNameCoding)
            alright = Not pn Is Nothing
            If alright Then
                ' CInt on a non-numeric value throws an InvalidCastException rather than returning
                ' False; the same holds for BlockingType and BlockingReason.
                mvarCoding = CInt(pn.Value)
            End If
        End If

        If alright Then
            pn = XMLBlacklistRecord.GetChildFromName(NodeNameBlockingType)
            If Not pn Is Nothing Then
                BlockingType = CInt(pn.Value)
            End If
        End If

        If alright Then
            pn = XMLBlacklistRecord.GetChildFromName(NodeNameBlockingReason)
            If Not pn Is Nothing Then
                BlockingReason = CInt(pn.Value)
            End If
        End If

        If alright Then
            ' Walks every child in order and takes only those named Permission. A permission that
            ' fails to convert stops the walk and returns False, but the fields set above and any
            ' permissions already appended are kept.
            pn = XMLBlacklistRecord.GetFirstChild()
            While Not pn Is Nothing
                If pn.Name = NodeNamePermission Then
                    Dim p As New GPermission()
                    alright = p.ConvertFromXMLNode(pn)
                    If alright Then Me.AddPermission(p)
                    If Not alright Then
                        Exit While
                    End If
                End If
                pn = XMLBlacklistRecord.GetNextChild()
            End While
        End If

        ConvertFromXMLNode = alright
    End Function

    ''' <summary>
    ''' UTID starts as an empty string rather than Nothing, so the UTID property, ToString and
    ''' ConvertToXMLNode have a string to use before SetCodingAndUTID or a read sets it; the enum
    ''' fields start at their zero values.
    ''' </summary>
    Sub New()
        mvarUTID = ""
    End Sub
End Class
