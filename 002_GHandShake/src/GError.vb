' Holds one error or warning: its type, number and description, plus lists of TSProperty,
' whitelist and blacklist records, and converts all of it to and from an "Error" node. Each list
' has its own cursor field, which GetFirst resets and GetNext advances. On output the Type
' attribute comes first, then the Number and Description children, then every TSProperty,
' whitelist and blacklist child in list order. On input, the children of the source node are
' scanned three times, once per record kind, and records are added to the existing lists without
' clearing them.
Imports GBasic

Public Class GError
    ''' <summary>
    ''' The lists are created here so Add and the conversion loops work on a new object.
    ''' </summary>
    Public Sub New()
        mcolTSPropertys = New List(Of GTSProperty)
        mcolWhitelistRecords = New List(Of GWhiteListRecord)
        mcolBlacklistRecords = New List(Of GBlackListRecord)
    End Sub

    Private Const NodeName = "Error"

    Private Const AttrNameType = "Type"

    Private Const NodeNameNumber = "Number"
    Private Const NodeNameDescription = "Description"
    Private Const NodeNameTSProperty = "TSProperty"

    Private Const NodeNameWhitelistRecord = "WhitelistRecord"
    Private Const NodeNameBlacklistRecord = "BlacklistRecord"

    ' Error Class Variables
    Private mvarType As GGlobal.EACHS2ErrorType
    Private mvarNumber As GGlobal.EACHS2ErrorNumber
    Private mvarDescription As String
    Private mcolTSPropertys As List(Of GTSProperty)
    Private mcolWhitelistRecords As List(Of GWhiteListRecord)
    Private mcolBlacklistRecords As List(Of GBlackListRecord)

    Public Property TType() As GGlobal.EACHS2ErrorType
        Get
            TType = mvarType
        End Get
        Set(ByVal Value As GGlobal.EACHS2ErrorType)
            mvarType = Value
        End Set
    End Property
    Public Property Number() As GGlobal.EACHS2ErrorNumber
        Get
            Number = mvarNumber
        End Get
        Set(ByVal Value As GGlobal.EACHS2ErrorNumber)
            mvarNumber = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            ' Trimmed on every read, while the stored text keeps any padding.
            Description = Trim(mvarDescription)
        End Get
        Set(ByVal Value As String)
            ' Keeps at most the first 100 characters. For example, a 150-character description is
            ' stored as its first 100.
            mvarDescription = Mid(Value, 1, 100)
        End Set
    End Property

    ''' <summary>
    ''' One cursor per list, shared by every caller, so two walks over the same list at the same
    ''' time move the same index.
    ''' </summary>
    Private CurrentTSProperty As Integer
    Private CurrentWhitelistRecord As Integer
    Private CurrentBlacklistRecord As Integer

    Sub AddTSProperty(ByVal TSProperty As GTSProperty)
        mcolTSPropertys.Add(TSProperty)
    End Sub

    Function GetFirstTSProperty() As GTSProperty
        ' Resets the walk. An empty list returns Nothing straight away.
        CurrentTSProperty = 0
        If CurrentTSProperty < GetNumberOfTSProperty() Then
            GetFirstTSProperty = mcolTSPropertys(CurrentTSProperty)
        Else
            GetFirstTSProperty = Nothing
        End If
    End Function

    Function GetNextTSProperty() As GTSProperty
        ' Advances before the bounds check. With 2 records, First gives index 0, Next gives index
        ' 1, and the next Next returns Nothing with the cursor at 2. Later calls keep returning
        ' Nothing.
        CurrentTSProperty = CurrentTSProperty + 1
        If CurrentTSProperty < GetNumberOfTSProperty() Then
            GetNextTSProperty = mcolTSPropertys(CurrentTSProperty)
        Else
            GetNextTSProperty = Nothing
        End If
    End Function

    Function GetNumberOfTSProperty() As Integer
        GetNumberOfTSProperty = mcolTSPropertys.Count
    End Function

    Sub AddWhitelistRecord(ByVal WhitelistRecord As GWhiteListRecord)
        mcolWhitelistRecords.Add(WhitelistRecord)
    End Sub

    Function GetFirstWhitelistRecord() As GWhiteListRecord
        CurrentWhitelistRecord = 0
        If CurrentWhitelistRecord < GetNumberOfWhitelistRecord() Then
            GetFirstWhitelistRecord = mcolWhitelistRecords(CurrentWhitelistRecord)
        Else
            GetFirstWhitelistRecord = Nothing
        End If
    End Function

    Function GetNextWhitelistRecord() As GWhiteListRecord
        CurrentWhitelistRecord = CurrentWhitelistRecord + 1
        If CurrentWhitelistRecord < GetNumberOfWhitelistRecord() Then
            GetNextWhitelistRecord = mcolWhitelistRecords(CurrentWhitelistRecord)
        Else
            GetNextWhitelistRecord = Nothing
        End If
    End Function

    Function GetNumberOfWhitelistRecord() As Integer
        GetNumberOfWhitelistRecord = mcolWhitelistRecords.Count
    End Function

    Sub AddBlacklistRecord(ByVal BlacklistRecord As GBlackListRecord)
        mcolBlacklistRecords.Add(BlacklistRecord)
    End Sub

    Function GetFirstBlacklistRecord() As GBlackListRecord
        CurrentBlacklistRecord = 0
        If CurrentBlacklistRecord < GetNumberOfBlacklistRecord() Then
            GetFirstBlacklistRecord = mcolBlacklistRecords(CurrentBlacklistRecord)
        Else
            GetFirstBlacklistRecord = Nothing
        End If
    End Function

    Function GetNextBlacklistRecord() As GBlackListRecord
        CurrentBlacklistRecord = CurrentBlacklistRecord + 1
        If CurrentBlacklistRecord < GetNumberOfBlacklistRecord() Then
            GetNextBlacklistRecord = mcolBlacklistRecords(CurrentBlacklistRecord)
        Else
            GetNextBlacklistRecord = Nothing
        End If
    End Function

    Function GetNumberOfBlacklistRecord() As Integer
        GetNumberOfBlacklistRecord = mcolBlacklistRecords.Count
    End Function

    ' This will convert an Error to XML Node
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim nodeTSProperty As GBXMLNode
        Dim nodeWhitelistRecord As GBXMLNode
        Dim nodeBlacklistRecord As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        Proceed = True

        nodeTemp = New GBXMLNode
        nodeTemp.Name = AttrNameType
        ' Error types are written as the letters S, E or W. Any type outside these three stops the
        ' conversion, so the result is Nothing.
        Select Case TType
            Case GGlobal.EACHS2ErrorType.EACHS2ETCritical
                nodeTemp.Value = "S"
            Case GGlobal.EACHS2ErrorType.EACHS2ETError
                nodeTemp.Value = "E"
            Case GGlobal.EACHS2ErrorType.EACHS2ETWarning
                nodeTemp.Value = "W"
            Case Else
                Proceed = False
        End Select
        If Proceed Then
            Proceed = XMLNode.AddAttribute(nodeTemp)
        End If

        If Proceed Then
            ' A zero number also makes the whole result Nothing. The Number node is built first
            ' but is added only when Number is not zero.
            Proceed = Number <> 0
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameNumber
            nodeTemp.Value = Number
            If Proceed Then
                Proceed = XMLNode.AddChild(nodeTemp)
            End If
        End If

        If Proceed Then
            nodeTemp = New GBXMLNode
            nodeTemp.Name = NodeNameDescription
            ' Written even when empty, because no check guards it.
            nodeTemp.Value = Description
            Proceed = XMLNode.AddChild(nodeTemp)
        End If

        If Proceed Then
            For Each TSProperty In mcolTSPropertys
                nodeTSProperty = TSProperty.ConvertToXMLNode()
                ' A record whose conversion gives Nothing is skipped. Only a failed AddChild ends
                ' the loop and discards the whole node.
                If Not nodeTSProperty Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeTSProperty)
                End If
                If Not Proceed Then
                    Exit For
                End If
            Next
        End If

        If Proceed Then
            For Each WhitelistRecord In mcolWhitelistRecords
                nodeWhitelistRecord = WhitelistRecord.ConvertToXMLNode()
                If Not nodeWhitelistRecord Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeWhitelistRecord)
                End If
                If Not Proceed Then
                    Exit For
                End If
            Next
        End If

        If Proceed Then
            For Each BlacklistRecord In mcolBlacklistRecords
                nodeBlacklistRecord = BlacklistRecord.ConvertToXMLNode()
                If Not nodeBlacklistRecord Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeBlacklistRecord)
                End If
                If Not Proceed Then
                    Exit For
                End If
            Next
        End If

        If Not Proceed Then
            XMLNode = Nothing
        End If
        ConvertToXMLNode = XMLNode
    End Function

    ' This will convert XML Node to Error.
    Function ConvertFromXMLNode(ByRef XMLError As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode
        Dim nodeChild As GBXMLNode
        Dim TSProperty As GTSProperty
        Dim WhitelistRecord As GWhiteListRecord
        Dim BlacklistRecord As GBlackListRecord

        ' Type and Number are required. Description is optional, and the three record kinds may be
        ' absent.
        Successful = Not XMLError Is Nothing

        If Successful Then
            Successful = XMLError.Name = NodeName
        End If
        If Successful Then
            nodeTemp = XMLError.GetAttribute(AttrNameType)
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                Select Case nodeTemp.Value
                    Case "S"
                        TType = GGlobal.EACHS2ErrorType.EACHS2ETCritical
                    Case "E"
                        TType = GGlobal.EACHS2ErrorType.EACHS2ETError
                    Case "W"
                        TType = GGlobal.EACHS2ErrorType.EACHS2ETWarning
                    Case Else
                        Successful = False
                End Select
            End If
        End If
        If Successful Then
            nodeChild = XMLError.GetChildFromName(NodeNameNumber)
            Successful = Not nodeChild Is Nothing
            If Successful Then
                ' The number text is converted with CInt and then stored as the error-number enum.
                Number = CInt(nodeChild.Value)
            End If
        End If
        If Successful Then
            nodeChild = XMLError.GetChildFromName(NodeNameDescription)
            If Not nodeChild Is Nothing Then
                Description = nodeChild.Value
            End If
        End If
        If Successful Then
            ' First of three passes over the same children. Each pass restarts at the first child
            ' and picks out only one element name.
            nodeChild = XMLError.GetFirstChild()
            While Not nodeChild Is Nothing
                If nodeChild.Name = NodeNameTSProperty Then
                    TSProperty = New GTSProperty
                    ' A record that fails to parse ends this pass and makes the whole result
                    ' False. Records already added stay in the list, and later passes are skipped.
                    Successful = TSProperty.ConvertFromXMLNode(nodeChild)
                    If Not Successful Then
                        Exit While
                    End If
                    AddTSProperty(TSProperty)
                End If
                nodeChild = XMLError.GetNextChild()
            End While
        End If

        If Successful Then
            nodeChild = XMLError.GetFirstChild()
            While Not nodeChild Is Nothing
                If nodeChild.Name = NodeNameWhitelistRecord Then
                    WhitelistRecord = New GWhiteListRecord
                    Successful = WhitelistRecord.ConvertFromXMLNode(nodeChild)
                    If Not Successful Then
                        Exit While
                    End If
                    AddWhitelistRecord(WhitelistRecord)
                End If
                nodeChild = XMLError.GetNextChild()
            End While
        End If

        If Successful Then
            nodeChild = XMLError.GetFirstChild()
            While Not nodeChild Is Nothing
                If nodeChild.Name = NodeNameBlacklistRecord Then
                    BlacklistRecord = New GBlackListRecord
                    Successful = BlacklistRecord.ConvertFromXMLNode(nodeChild)
                    If Not Successful Then
                        Exit While
                    End If
                    AddBlacklistRecord(BlacklistRecord)
                End If
                nodeChild = XMLError.GetNextChild()
            End While
        End If

        ConvertFromXMLNode = Successful
    End Function

End Class
