' Models one whitelist record: an action, a UTID with its coding, an optional expiry, an optional
' UPID count and a list of permissions. Callers fill a record through the property setters, the
' SetCodingAndUTID overloads and AddPermission. ConvertToXMLNode writes the record to a GBXMLNode
' tree, and ConvertFromXMLNode fills it from one. Both conversions run as a chain of steps guarded
' by one flag, so the first failing step skips the rest and the call reports failure. A cursor
' field shared by GetFirstPermission and GetNextPermission lets callers walk the permissions one
' at a time.
Option Strict Off
Option Explicit On

Imports GDevice
Imports GBasic

Public Class GWhiteListRecord
    Private Const NodeName As String = "WhitelistRecord"
    Private Const NodeNameWhitelist As String = "Whitelist"
    Private Const AttrNameExpire As String = "Expire"
    Private Const NodeNameAction As String = "Action"
    Private Const NodeNameUTID As String = "UTID"
    Private Const NodeNameCoding As String = "Coding"
    Private Const NodeNameNumberOfUPID As String = "NumberOfUPID"
    Private Const NodeNamePermission As String = "Permission"

    Private mvarExpire As GBDate ' local copy
    'local copy of enum EACHS2Action
    Private mvarAction As EACHS2Action
    Private mvarUTID As String
    Private mvarCoding As EACHS2Coding
    'local copy of number of UPID signed to UTID
    Private mvarNumberOfUPID As Integer

    Private mcolPermissions As New List(Of GPermission)

    ''' <summary>
    ''' Index of the permission last returned; GetFirstPermission resets it to 0 and
    ''' GetNextPermission moves it forward, so a record supports one walk at a time.
    ''' </summary>
    Private CurrentPermission As Integer    'for GetFirstPermission(), GetNextPermission()

    ''' <summary>
    ''' Builds a one-line summary from the action text, the UTID and the UPIds of all permissions
    ''' joined by commas; with UPIds A and B the bracket part reads [A,B], and with no permissions
    ''' it reads [].
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim pl As List(Of String)
        pl = New List(Of String)
        For Each p As GPermission In mcolPermissions
            pl.Add(p.UPId)
        Next p
        Return $"{EACHS2ActionToString(mvarAction)} WhitelistRecord {mvarUTID} [{String.Join(",", pl)}]"
    End Function

    ''' <summary>
    ''' List.ToArray returns a new array each call, so reordering or replacing its entries does not
    ''' change the record's own list.
    ''' </summary>
    ReadOnly Property Permissions As GPermission()
        Get
            Return mcolPermissions.ToArray()
        End Get
    End Property
    '
    'used only for revocation
    '
    Public Property Expire As GBDate
        Get
            ' Returns the stored GBDate object itself; ConvertFromXMLNode fills it in place
            ' through this getter.
            Expire = mvarExpire
        End Get
        Set
            mvarExpire = Value
        End Set
    End Property

    Public Property Action() As EACHS2Action
        Get
            Action = mvarAction
        End Get
        Set(ByVal Value As EACHS2Action)
            mvarAction = Value
        End Set
    End Property

    ''' <summary>
    ''' Coding and UTID are always set together; this overload takes both as given, while the others
    ''' derive both from a chip type and serial number, or from a full serial number, through
    ''' MakeCoding and MakeUTID.
    ''' </summary>
    Public Sub SetCodingAndUTID(ByVal coding As EACHS2Coding, ByVal UTID As String)
        mvarCoding = coding
        mvarUTID = UTID
    End Sub

    Public Sub SetCodingAndUTID(ByVal chipId As GDeclaration.EChipType, ByVal serialNumber As String)
        mvarCoding = MakeCoding(chipId)
        mvarUTID = MakeUTID(chipId, serialNumber)
    End Sub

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
    ''' A value of -1 marks the count as absent: the constructor sets it, ConvertToXMLNode then
    ''' writes no NumberOfUPID element, and ConvertFromXMLNode restores -1 when that element is
    ''' missing.
    ''' </summary>
    Public Property NumberOfUPID() As Integer
        Get
            NumberOfUPID = mvarNumberOfUPID
        End Get
        Set(ByVal Value As Integer)
            mvarNumberOfUPID = Value
        End Set
    End Property


    Public Sub AddPermission(ByVal Permission As GPermission)
        mcolPermissions.Add(Permission)
    End Sub

    ''' <summary>
    ''' Resets the cursor to 0 and returns the first permission, or Nothing when the list is empty.
    ''' </summary>
    Public Function GetFirstPermission() As GPermission
        CurrentPermission = 0

        If CurrentPermission < GetNumberOfPermission() Then
            GetFirstPermission = mcolPermissions.Item(CurrentPermission)
        Else
            GetFirstPermission = Nothing
        End If
    End Function

    ''' <summary>
    ''' Moves the cursor before reading, so it returns Nothing once past the end and keeps doing so.
    ''' Call GetFirstPermission first: on a new record the cursor starts at 0, and this call would
    ''' begin at the second item.
    ''' </summary>
    Public Function GetNextPermission() As GPermission
        CurrentPermission = CurrentPermission + 1

        If CurrentPermission < GetNumberOfPermission() Then
            GetNextPermission = mcolPermissions.Item(CurrentPermission)
        Else
            GetNextPermission = Nothing
        End If
    End Function

    Public Function GetNumberOfPermission() As Integer
        Return mcolPermissions.Count()
    End Function

    ''' <summary>
    ''' Builds a WhitelistRecord element in this order: an optional Expire attribute, Action, UTID,
    ''' Coding, an optional NumberOfUPID, then one child per permission. Returns Nothing if any add
    ''' fails.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim newNode As GBXMLNode
        Dim pn As GBXMLNode
        Dim XMLWhitelistRecord As New GBXMLNode()

        XMLWhitelistRecord.Name = NodeName

        Dim alright As Boolean = True

        ' Expire is written only when it is set; the constructor leaves it null, so a new record
        ' has no Expire attribute.
        If Not Me.Expire.DateTimeIsNull() Then
            newNode = New GBXMLNode()
            newNode.Name = AttrNameExpire
            newNode.Value = Me.Expire.ConvertToISO8601DateTime()
            alright = XMLWhitelistRecord.AddAttribute(newNode)
        End If

        If alright Then
            ' EACHS2ANone leaves out the Action element entirely; when such XML is read back,
            ' Action keeps whatever value the record already had.
            If Me.Action <> EACHS2Action.EACHS2ANone Then
                pn = New GBXMLNode()
                pn.Name = NodeNameAction
                Select Case Me.Action
                    Case EACHS2Action.EACHS2AInsert
                        pn.Value = "I"
                    Case EACHS2Action.EACHS2ADelete
                        pn.Value = "D"
                    Case EACHS2Action.EACHS2AUpdate
                        pn.Value = "U"
                End Select
                alright = XMLWhitelistRecord.AddChild(pn)
            End If
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameUTID
            pn.Value = Me.UTID
            alright = XMLWhitelistRecord.AddChild(pn)
        End If

        If alright Then
            pn = New GBXMLNode()
            pn.Name = NodeNameCoding
            ' Relies on Option Strict Off to convert the enum implicitly to the type of Value;
            ' ConvertFromXMLNode reads it back with CInt.
            pn.Value = Me.Coding 'CInt... dont need CInt she's small enough :(
            alright = XMLWhitelistRecord.AddChild(pn)
        End If

        If alright Then
            If Me.NumberOfUPID <> -1 Then
                pn = New GBXMLNode()
                pn.Name = NodeNameNumberOfUPID
                pn.Value = Me.NumberOfUPID 'CStr... dont need CStr
                alright = XMLWhitelistRecord.AddChild(pn)
            End If
        End If

        Dim p As GPermission
        If alright Then
            ' A permission whose ConvertToXMLNode returns Nothing is skipped without failing the
            ' record; a failed AddChild stops the loop.
            For Each p In mcolPermissions
                pn = p.ConvertToXMLNode()
                If Not pn Is Nothing Then
                    alright = XMLWhitelistRecord.AddChild(pn)
                End If

                If Not alright Then
                    Exit For
                End If
            Next p
        End If

        If Not alright Then
            ConvertToXMLNode = Nothing
        Else
            ConvertToXMLNode = XMLWhitelistRecord
        End If
    End Function

    ''' <summary>
    ''' Accepts a WhitelistRecord or Whitelist element. Returns False on a bad Expire, an unknown
    ''' Action letter, a missing UTID or Coding, or a permission that fails to parse. Fields set
    ''' before a failure keep their new values, and parsed permissions are appended to any already
    ''' held.
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLWhitelistRecord As GBXMLNode) As Boolean
        Dim alright As Boolean
        Dim pn As GBXMLNode
        Dim pa As GBXMLNode

        alright = Not XMLWhitelistRecord Is Nothing

        If alright Then
            alright = XMLWhitelistRecord.Name = NodeName Or XMLWhitelistRecord.Name = NodeNameWhitelist ' 30/01/2017
        End If

        If alright Then
            ' Scans the attributes until it finds Expire; if none matches, pa ends as Nothing and
            ' Expire keeps its current value.
            pa = XMLWhitelistRecord.GetFirstAttribute()
            While Not pa Is Nothing
                If pa.Name = AttrNameExpire Then
                    Exit While
                End If
                pa = XMLWhitelistRecord.GetNextAttribute()
            End While

            If Not pa Is Nothing Then
                alright = Expire.ConvertFromISO8601DateTime(pa.Value)
            End If
        End If

        If alright Then
            pn = XMLWhitelistRecord.GetChildFromName(NodeNameAction)
            If Not pn Is Nothing Then
                ' Only I, D and U are valid, mirroring ConvertToXMLNode; any other text, including
                ' an empty value, fails the parse.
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
            pn = XMLWhitelistRecord.GetChildFromName(NodeNameUTID)
            alright = Not pn Is Nothing
            If alright Then
                mvarUTID = pn.Value
            End If
        End If

        If alright Then
            pn = XMLWhitelistRecord.GetChildFromName(NodeNameCoding)
            alright = Not pn Is Nothing

            If alright Then
                ' CInt throws an exception on non-numeric text instead of making the method return
                ' False.
                mvarCoding = CInt(pn.Value)
            End If
        End If

        If alright Then
            pn = XMLWhitelistRecord.GetChildFromName(NodeNameNumberOfUPID)
            If Not pn Is Nothing Then
                ' Under Option Strict Off the text is converted to Integer implicitly, so
                ' non-numeric text throws an exception here as well.
                NumberOfUPID = pn.Value
            Else
                NumberOfUPID = -1
            End If
        End If

        If alright Then
            ' Walks every child but handles only Permission elements; UTID, Coding and other
            ' children are passed over.
            pn = XMLWhitelistRecord.GetFirstChild()
            While Not pn Is Nothing
                If pn.Name = NodeNamePermission Then
                    Dim p As New GPermission()
                    alright = p.ConvertFromXMLNode(pn)
                    If alright Then Me.AddPermission(p)
                    If Not alright Then
                        Exit While
                    End If
                End If
                pn = XMLWhitelistRecord.GetNextChild()
            End While
        End If

        ConvertFromXMLNode = alright
    End Function

    ''' <summary>
    ''' Sets the default state: a null Expire, an empty UTID and -1 for NumberOfUPID. Action, Coding
    ''' and the cursor keep their zero defaults.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mvarExpire = New GBDate()
        mvarExpire.SetDateTimeNull()

        mvarUTID = ""

        mvarNumberOfUPID = -1
    End Sub

    Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
