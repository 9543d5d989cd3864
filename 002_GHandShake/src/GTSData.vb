' Holds one header plus four ordered lists of records (TSProperty, whitelist, blacklist and
' inquiry) and converts them to and from a GBXMLNode tree whose root is named "TSData". Each list
' has its own Add method, a GetFirst/GetNext pair that share one cursor field for that list, and a
' count method. ConvertToXMLNode writes the header first and then each list in that fixed order,
' and it returns Nothing as soon as any step fails. ConvertFromXMLNode needs the right root name
' and a Header child. It then scans the children once per record kind and appends each parsed
' record to the existing lists.
Imports GGlobal
Imports GBasic

''' -----------------------------------------------------------------------------
''' Project	 : EACH-S
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Contain the TSData specified in uEACH-S Transplate
''' </summary>
''' -----------------------------------------------------------------------------
Public Class GTSData

#Region " Node Name Specified in XML File "

    'Node Name
	Private Const NodeName As String = "TSData"
	''' <summary>
	''' Child names are matched by ConvertFromXMLNode, and each kind gets its own full scan of the
	''' children. Kinds may therefore be interleaved in the input XML, but output always groups them
	''' in the order header, TSProperty, whitelist, blacklist, inquiry.
	''' </summary>
	Private Const NodeNameHeader As String = "Header"
	Private Const NodeNameTSProperty As String = "TSProperty"
	Private Const NodeNameWhitelistRecord As String = "WhitelistRecord"
	Private Const NodeNameBlacklistRecord As String = "BlacklistRecord"
	Private Const NodeNameInquiry As String = "Inquiry"

#End Region

#Region " Local variable "
	'local variable(s) to hold property value(s)
	Private mvarHeader As New GHeader ''local copy
	''' <summary>
	''' The lists are created with the instance, so the count and iteration methods never meet
	''' Nothing. ConvertFromXMLNode appends without clearing, so parsing twice into one instance
	''' accumulates the records of both parses.
	''' </summary>
	Private mcolTSPropertys As New List(Of GTSProperty) 'local copy
	Private mcolWhitelistRecords As New List(Of GWhiteListRecord) 'local copy
	Private mcolBlacklistRecords As New List(Of GBlackListRecord) 'local copy
	Private mcolInquirys As New List(Of GInquiry)
	''' <summary>
	''' Each field is the cursor for one GetFirst/GetNext pair. It starts at 0, so calling GetNext
	''' on a fresh instance without GetFirst returns index 1 and skips the first record.
	''' </summary>
	Private CurrentTSProperty As Integer
	Private CurrentWhitelistRecord As Integer
	Private CurrentBlacklistRecord As Integer
	Private CurrentInquiry As Integer

#End Region
#Region " Overrides to debug "

	''' <summary>
	''' Summarises the first non-empty list, checked in the order TSProperty, whitelist, blacklist,
	''' inquiry. With no TSProperty and two whitelist records it returns the first whitelist
	''' record's ToString. It falls back to the type name only when all four lists are empty.
	''' </summary>
	Public Overrides Function ToString() As String
		If Not mcolTSPropertys Is Nothing AndAlso mcolTSPropertys.Count > 0 Then
			Return String.Format("TSProperty count={0}", mcolTSPropertys.Count)
		ElseIf Not mcolWhitelistRecords Is Nothing AndAlso mcolWhitelistRecords.Count > 0 Then
			Return mcolWhitelistRecords(0).ToString
		ElseIf Not mcolBlacklistRecords Is Nothing AndAlso mcolBlacklistRecords.Count > 0 Then
			Return mcolBlacklistRecords(0).ToString
		ElseIf Not mcolInquirys Is Nothing AndAlso mcolInquirys.Count > 0 Then
			Return mcolInquirys(0).ToString
		End If

		Return Me.GetType.ToString()
	End Function
#End Region

	''' <summary>
	''' True whenever at least one inquiry record is present, whatever the other three lists hold.
	''' </summary>
	Public ReadOnly Property IsInquiry() As Boolean
		Get
			Return mcolInquirys.Count > 0
		End Get
	End Property

#Region " Properties "

	Public Property Header() As GHeader
		Get
			Header = mvarHeader
		End Get
		Set(ByVal Value As GHeader)
			' Both conversion methods call methods on this header, so it must not be set to
			' Nothing before either of them runs.
			mvarHeader = Value
		End Set
	End Property

#End Region

#Region " TSProperty Procedures "

	Public Sub AddTSProperty(ByVal TSProperty As GTSProperty)
	    'add to collection
        mcolTSPropertys.Add(TSProperty)
	End sub

	''' <summary>
	''' Retrieve the first object in collection
	''' </summary>
	Public Function GetFirstTSProperty() As GTSProperty
		' Resets the cursor and returns Nothing for an empty list, so the usual loop is GetFirst
		' and then GetNext until Nothing.
		CurrentTSProperty = 0
		If CurrentTSProperty < GetNumberOfTSProperty() Then
			Return mcolTSPropertys(CurrentTSProperty)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Retrieve the next object in collection
	''' </summary>
	Public Function GetNextTSProperty() As GTSProperty
		' The cursor is incremented before the bounds check. For a two-item list, GetFirst gives
		' index 0, GetNext gives 1, and the next GetNext moves to 2 and returns Nothing. Further
		' calls keep advancing and keep returning Nothing until GetFirst resets the cursor.
		CurrentTSProperty += 1
		If CurrentTSProperty < GetNumberOfTSProperty() Then
			Return mcolTSPropertys(CurrentTSProperty)
		Else
			Return Nothing
		End If
	End Function


	Public Function GetNumberOfTSProperty() As Integer
		Return mcolTSPropertys.Count
	End Function

#End Region
#Region " Whitelist record Procedures "

	Public Sub AddWhitelistRecord(ByVal WhitelistRecord As GWhiteListRecord)
		'add to collection
		mcolWhitelistRecords.Add(WhitelistRecord)
	End Sub

	''' <summary>
	''' Retrieve the first object in collection
	''' </summary>
	Public Function GetFirstWhitelistRecord() As GWhiteListRecord
		CurrentWhitelistRecord = 0
		If CurrentWhitelistRecord < GetNumberOfWhitelistRecord() Then
			Return mcolWhitelistRecords(CurrentWhitelistRecord)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Retrieve the next object in collection
	''' </summary>
	Public Function GetNextWhitelistRecord() As GWhiteListRecord
		' Uses the same pre-increment cursor pattern as the TSProperty pair, with its own
		' independent cursor field.
		CurrentWhitelistRecord += 1
		If CurrentWhitelistRecord < GetNumberOfWhitelistRecord() Then
			Return mcolWhitelistRecords(CurrentWhitelistRecord)
		Else
			Return Nothing
		End If
	End Function

	Public Function GetNumberOfWhitelistRecord() As Integer
		Return mcolWhitelistRecords.Count
	End Function

#End Region
#Region " Blacklist record Procedures "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Add a Blacklist record to TSData
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Sub AddBlacklistRecord(ByVal BlacklistRecord As GBlackListRecord)
		'add to collection
		mcolBlacklistRecords.Add(BlacklistRecord)
	End Sub

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Retrieve the first record in collection
    ''' </summary>
    ''' <returns>
    ''' 	GBlackListRecord
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function GetFirstBlacklistRecord() As GBlackListRecord
		CurrentBlacklistRecord = 0
		If CurrentBlacklistRecord < GetNumberOfBlacklistRecord() Then
			Return mcolBlacklistRecords(CurrentBlacklistRecord)
		Else
			Return Nothing
		End If
	End Function

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Retrive the next record in collection
    ''' </summary>
    ''' <returns>
    ''' 	GBlackListRecord
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function GetNextBlacklistRecord() As GBlackListRecord
		' Advances only the blacklist cursor, so iterating blacklist records does not disturb any
		' other list's position.
		CurrentBlacklistRecord += 1
		If CurrentBlacklistRecord < GetNumberOfBlacklistRecord() Then
			Return mcolBlacklistRecords(CurrentBlacklistRecord)
		Else
			Return Nothing
		End If
	End Function

	Public Function GetNumberOfBlacklistRecord() As Integer
		Return mcolBlacklistRecords.Count
	End Function

#End Region

#Region " Inquiry Procedures "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Add an inquiry record to TSData
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Sub AddInquiry(ByVal Inquiry As GInquiry)
		'add to collection
        mcolInquirys.Add(Inquiry)
	End Sub

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Retrieve the first queri record in collection
    ''' </summary>
    ''' <returns>
    ''' 	GInquiry
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function GetFirstInquiry() As GInquiry
		CurrentInquiry = 0
		If CurrentInquiry < GetNumberOfInquiry() Then
			Return mcolInquirys(CurrentInquiry)
		Else
			Return Nothing
		End If
	End Function

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Retrieve the next queri record in collection
    ''' </summary>
    ''' <returns>
    ''' 	GInquiry
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function GetNextInquiry() As GInquiry
		' The inquiry cursor follows the same rule: once it passes the end, only GetFirstInquiry
		' makes records reachable again.
		CurrentInquiry += 1
		If CurrentInquiry < GetNumberOfInquiry() Then
			Return mcolInquirys(CurrentInquiry)
		Else
			Return Nothing
		End If
	End Function

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Get the number of Inquiry record
    ''' </summary>
    ''' <returns>
    ''' 	Integer
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function GetNumberOfInquiry() As Integer
		Return mcolInquirys.Count
	End Function

#End Region

#Region " Methods "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Convert to GBXMLNode
    ''' </summary>
    ''' <returns>
    ''' 	GBXMLNode
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function ConvertToXMLNode() As GBXMLNode
		Dim XMLNode As GBXMLNode = New GBXMLNode
		XMLNode.Name = NodeName

		' The header node is handed to AddChild without a Nothing check, so AddChild's return
		' value alone decides whether the record lists are converted.
		Dim CNode As GBXMLNode = Me.Header.ConvertToXMLNode()
		Dim [Continue] As Boolean = XMLNode.AddChild(CNode)

		If [Continue] Then

			'Convert TSProperty
			For Each CTSPropertyTmp As GTSProperty In mcolTSPropertys
				CNode = CTSPropertyTmp.ConvertToXMLNode()
				' A TSProperty that converts to Nothing counts as a failure: the loop stops and
				' the whole result becomes Nothing.
				[Continue] = CNode IsNot Nothing
				If [Continue] Then [Continue] = XMLNode.AddChild(CNode)
				If Not [Continue] Then Exit For
			Next CTSPropertyTmp
		End If

		If [Continue] Then

			'Convert Whitelistrecord
			For Each CWhitelistRecordTmp As GWhiteListRecord In mcolWhitelistRecords
				CNode = CWhitelistRecordTmp.ConvertToXMLNode()
				' Here a Nothing node is only skipped: [Continue] keeps its previous value, so a
				' whitelist record that cannot convert does not abort the conversion.
				If Not CNode Is Nothing Then [Continue] = XMLNode.AddChild(CNode)
				If Not [Continue] Then Exit For
			Next CWhitelistRecordTmp
		End If

		If [Continue] Then

			'Convert blacklist record
			For Each CBlacklistRecord As GBlackListRecord In mcolBlacklistRecords
				CNode = CBlacklistRecord.ConvertToXMLNode()
				' Blacklist records follow the strict rule again: a Nothing node stops conversion
				' just as a failed AddChild does.
				[Continue] = CNode IsNot Nothing
				If [Continue] Then [Continue] = XMLNode.AddChild(CNode)
				If Not [Continue] Then Exit For
			Next CBlacklistRecord
		End If

		If [Continue] Then

			'Convert inquiry
			For Each CInquiry As GInquiry In mcolInquirys
				CNode = CInquiry.ConvertToXMLNode()
				' Inquiry records are also strict, so one unconvertible inquiry makes the whole
				' method return Nothing.
				[Continue] = CNode IsNot Nothing
				If [Continue] Then [Continue] = XMLNode.AddChild(CNode)
				If Not [Continue] Then Exit For
			Next CInquiry
		End If

		' The partly built tree is discarded on any failure, so callers must check for Nothing
		' rather than expect partial output.
		If Not [Continue] Then XMLNode = Nothing
		Return XMLNode
	End Function

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Convert from GBXMLNode
    ''' </summary>
    ''' <returns>
    ''' 	Boolean
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function ConvertFromXMLNode(ByRef XMLTSData As GBXMLNode) As Boolean
		' Fails at once for a missing node or a root whose name is not exactly "TSData". The later
		' steps depend on Result and are then skipped.
		Dim Result As Boolean = Not XMLTSData Is Nothing
		If Result Then Result = XMLTSData.Name = NodeName

		Dim CNode As GBXMLNode
		If Result Then
			' The header is located by name wherever it sits among the children. Without it the
			' parse fails and no record list is read.
			CNode = XMLTSData.GetChildFromName(NodeNameHeader)
			Result = Not CNode Is Nothing
			If Result Then Result = Me.Header.ConvertFromXMLNode(CNode)
		End If

		If Result Then

			' Each pass restarts the node's shared child cursor with GetFirstChild, so the four
			' passes do not interfere. For children Header, Inquiry, TSProperty, the first pass
			' picks up the TSProperty and the fourth picks up the Inquiry.
			CNode = XMLTSData.GetFirstChild()

			Do Until CNode Is Nothing
				If CNode.Name = NodeNameTSProperty Then

					Dim TSProperty As New GTSProperty
					Result = TSProperty.ConvertFromXMLNode(CNode)
					' Leaving the loop with Result False skips every later pass. Records parsed
					' before the failure stay in this instance's lists.
					If Result = False Then Exit Do

					Me.AddTSProperty(TSProperty)
				End If

				CNode = XMLTSData.GetNextChild()
			Loop
		End If

		If Result Then

			CNode = XMLTSData.GetFirstChild()

			Do Until CNode Is Nothing
				' Children with other names, including Header, are passed over in this pass and
				' handled by the pass that matches them.
				If CNode.Name = NodeNameWhitelistRecord Then

					Dim Whitelistrecord As New GWhiteListRecord
					Result = Whitelistrecord.ConvertFromXMLNode(CNode)
					If Result = False Then Exit Do

					Me.AddWhitelistRecord(Whitelistrecord)
				End If

				CNode = XMLTSData.GetNextChild()
			Loop
		End If

		If Result Then

			CNode = XMLTSData.GetFirstChild()

			Do Until CNode Is Nothing
				If CNode.Name = NodeNameBlacklistRecord Then

					Dim Blacklistrecord As New GBlackListRecord
					Result = Blacklistrecord.ConvertFromXMLNode(CNode)
					If Result = False Then Exit Do

					Me.AddBlacklistRecord(Blacklistrecord)
				End If

				CNode = XMLTSData.GetNextChild()
			Loop
		End If

		If Result Then

			CNode = XMLTSData.GetFirstChild()

			Do Until CNode Is Nothing
				If CNode.Name = NodeNameInquiry Then

					Dim iInquiry As New GInquiry
					Result = iInquiry.ConvertFromXMLNode(CNode)
					If Result = False Then Exit Do

					Me.AddInquiry(iInquiry)
				End If

				CNode = XMLTSData.GetNextChild()
			Loop
		End If

		' False means the parse stopped at the first failing step. Any lists filled before that
		' step keep their records, so a failed instance is not empty.
		Return Result
	End Function

#End Region

End Class
