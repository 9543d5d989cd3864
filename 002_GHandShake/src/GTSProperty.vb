Imports GGlobal
Imports GBasic

''' ----------------------------------------------------------------------------
''' Project	 : EACH-S
''' ----------------------------------------------------------------------------
''' <summary>
''' 	TSProperty class
''' </summary>
''' ----------------------------------------------------------------------------
Public Class GTSProperty

#Region " Node Name Specified in XML File "

    'Node Name

	Private Const NodeName As String = "TSProperty"

	Private Const AttrNameType As String = "Type"
	Private Const AttrNameFrom As String = "From"
	Private Const AttrNameTo As String = "To"

	Private Const NodeNameAction As String = "Action"
	Private Const NodeNameId As String = "ID"
	Private Const NodeNameName As String = "Name"
	Private Const NodeNameArguments As String = "Arguments"
	Private Const NodeNameData As String = "Data"
	Private Const NodeNameTSProperty As String = "TSProperty"

#End Region

#Region " Local Variables "

    'Local variable(s) to hold property value(s)

	Private mvarType As String	'local copy
	Private mvarFrom As GBDate	'local copy
	Private mvarTo As GBDate ''local copy
	Private mvarAction As EACHS2Action	'Insert, Delete or Update action
	Private mvarId As String	'local copy
	Private mvarName As String ''local copy
	Private mvarArguments As New GArguments ''local copy
	Private mvarData As String	'local copy
	Private mcolTSProperty As New List(Of GTSProperty) ' local collection list
	Private CurrentTSProperty As Integer
#End Region

#Region " TSProperty Construction "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Initialize
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Sub New()
		TType = ""							'Type non specified
		mvarFrom = New GBDate
		mvarFrom.SetDateTimeNull()			'From not initialized
		mvarTo = New GBDate
		mvarTo.SetDateTimeNull()			'To not initialized
		Action = EACHS2Action.EACHS2ANone			'Action non specified
		Id = ""								'ID non specified
		Name = ""			 				'Name non specified
	End Sub


    ''' <summary>
    ''' Intialize TSProperty
    ''' </summary>
    Public Sub New(ByVal ttype As String, ByVal id As String)
        ' Me.New() must come first, so the dates are nulled and Action reset before Type and Id
        ' are stored.
        Me.New()
        mvarType = ttype
		mvarId = id
	End Sub
#End Region

#Region " TSProperty Properties "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Get or Set Type
    ''' </summary>
    ''' <value>
    ''' 	String
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set Type
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property TType() As String
        Get
            TType = mvarType
        End Get
        Set(ByVal Value As String)
            mvarType = Value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Get or Set From
    ''' </summary>
    ''' <value>
    ''' 	Date
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set From
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property From() As GBDate
        Get
            From = mvarFrom
        End Get
        Set(ByVal Value As GBDate)
            mvarFrom = Value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Get or Set To
    ''' </summary>
    ''' <value>
    ''' 	Date
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set To
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property TTo() As GBDate
        Get
            TTo = mvarTo
        End Get
        Set(ByVal Value As GBDate)
            mvarTo = Value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Get or Set Action
    ''' </summary>
    ''' <value>
    ''' 	EACHS2Action
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set Action
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property Action() As EACHS2Action
        Get
            Action = mvarAction
        End Get
        Set(ByVal Value As EACHS2Action)
            mvarAction = Value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' Get or Set Id
    ''' </summary>
    ''' <value>
    ''' String
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set Id
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property Id() As String
        Get
            Id = mvarId
        End Get
        Set(ByVal Value As String)
            mvarId = Value
        End Set
    End Property


    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' Get or Set Data
    ''' </summary>
    ''' <value>
    ''' String
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set Data
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property Data() As String
        Get
            Data = mvarData
        End Get
        Set(ByVal Value As String)
            mvarData = Value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' Get or Set Name
    ''' </summary>
    ''' <value>
    ''' String
    ''' </value>
    ''' <remarks>
    ''' 	Get or Set Name
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property
    Public Property Arguments() As GArguments
        Get
            Arguments = mvarArguments
        End Get
        Set(ByVal Value As GArguments)
            Me.mvarArguments = Value
        End Set
    End Property


#End Region

#Region " TSProperty Methods "

    ''' <summary>
    ''' Add a TSProperty to this TSProperty
    ''' </summary>
    Public Sub AddTSProperty(ByVal TSProperty As GTSProperty)
        mcolTSProperty.Add(TSProperty)
    End Sub

    ''' <summary>
    ''' Retrieve the first TSProperty 
    ''' </summary>
    Public Function GetFirstTSProperty() As GTSProperty
        CurrentTSProperty = 0

        If CurrentTSProperty < GetNumberOfTSPorperty() Then
			Return mcolTSProperty(CurrentTSProperty)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Get the next TSProperty 
    ''' </summary>
    Public Function GetNextTSProperty() As GTSProperty
        ' Same cursor rule as in GTSData: GetNext before GetFirst skips the first item, and past
        ' the end it returns Nothing.
        CurrentTSProperty += 1

        If CurrentTSProperty < GetNumberOfTSPorperty() Then
			Return mcolTSProperty(CurrentTSProperty)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Get the number of TSProperty
    ''' </summary>
    Public Function GetNumberOfTSPorperty() As Integer
        GetNumberOfTSPorperty = mcolTSProperty.Count
    End Function


#End Region

#Region " Methods "

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Convert TSProperty to XML node
    ''' </summary>
    ''' <returns>
    ''' 	GBXMLNode representing the TSProperty
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function ConvertToXMLNode() As GBXMLNode
		Dim XMLNode As New GBXMLNode
		XMLNode.Name = NodeName

        Dim CXMLNode As GBXMLNode
		Dim crAttr As New GBXMLNode
		crAttr.Name = AttrNameType
		crAttr.Value = Me.TType
		' Type is always written, even when empty. The constructor sets it to "", so a fresh
		' property carries Type="".
		Dim [Continue] As Boolean = XMLNode.AddAttribute(crAttr)

		' From and To are written only when set. The constructor makes both null, so they stay
		' absent until given a date.
		If [Continue] AndAlso Not Me.From.DateTimeIsNull() Then

			crAttr = New GBXMLNode
			crAttr.Name = AttrNameFrom
			crAttr.Value = Me.From.ConvertToISO8601DateTime()
			[Continue] = XMLNode.AddAttribute(crAttr)
		End If

		If [Continue] AndAlso Not Me.TTo.DateTimeIsNull() Then

			crAttr = New GBXMLNode
			crAttr.Name = AttrNameTo
			crAttr.Value = Me.TTo.ConvertToISO8601DateTime()
			[Continue] = XMLNode.AddAttribute(crAttr)
		End If


		' A zero Action writes no Action child. Any other value outside Insert, Delete and Update
		' fails the whole node, since Continue turns False.
		If [Continue] AndAlso Action <> EACHS2Action.EACHS2ANone Then

			CXMLNode = New GBXMLNode()
			CXMLNode.Name = NodeNameAction

			Select Case Action
				Case EACHS2Action.EACHS2AInsert
                    CXMLNode.Value = "I"
                Case EACHS2Action.EACHS2ADelete
                    CXMLNode.Value = "D"
                Case EACHS2Action.EACHS2AUpdate
                    CXMLNode.Value = "U"
                Case Else
                    [Continue] = False
            End Select

			If [Continue] Then [Continue] = XMLNode.AddChild(CXMLNode)
		End If

		If [Continue] Then
			If Me.Id <> "" Then
				CXMLNode = New GBXMLNode()	' make new complete message node
				CXMLNode.Name = NodeNameId		' name the new xml node
				CXMLNode.Value = Me.Id

				[Continue] = XMLNode.AddChild(CXMLNode)
			End If
		End If

		If [Continue] Then

			If Name <> "" Then
				CXMLNode = New GBXMLNode()	' make new complete message node
				CXMLNode.Name = NodeNameName		' name the new xml node
				CXMLNode.Value = Name

				[Continue] = XMLNode.AddChild(CXMLNode)
			End If
		End If

		If [Continue] Then

			' In Visual Basic a Nothing string equals "", so Data, which the constructor leaves as
			' Nothing, is omitted just like an empty one. The same holds for Id and Name.
			If Data <> "" Then
				CXMLNode = New GBXMLNode()	' make new complete message node
				CXMLNode.Name = NodeNameData		' name the new xml node
				CXMLNode.Value = Data

				[Continue] = XMLNode.AddChild(CXMLNode)
			End If

		End If

		If [Continue] Then
            If Not Me.Arguments Is Nothing Then
                CXMLNode = Me.Arguments.ConvertToXMLNode
                ' An Arguments object that yields no node is skipped, not treated as a failure.
                If Not CXMLNode Is Nothing Then
                    [Continue] = XMLNode.AddChild(CXMLNode)
                End If
            End If
        End If

        'Convert TSProperty
        If [Continue] Then

            For Each ctsproperty As GTSProperty In mcolTSProperty
                CXMLNode = ctsproperty.ConvertToXMLNode()
                ' A nested property that yields no node is skipped; only a failed AddChild stops
                ' the loop.
                If Not CXMLNode Is Nothing Then
                    [Continue] = XMLNode.AddChild(CXMLNode)
                End If
                If Not [Continue] Then Exit For
            Next ctsproperty
        End If

        If Not [Continue] Then XMLNode = Nothing
        Return XMLNode
    End Function

    ''' <summary>
    ''' Convert from Xml to TSProperty
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLTSProperty As GBXMLNode) As Boolean
		Dim Result As Boolean = Not XMLTSProperty Is Nothing
		If Result Then Result = XMLTSProperty.Name = NodeName

        Dim CNode As GBXMLNode
        If Result Then

            CNode = XMLTSProperty.GetFirstAttribute()
            Do Until CNode Is Nothing

                If CNode.Name = AttrNameType Then
                    Exit Do
                End If

                CNode = XMLTSProperty.GetNextAttribute()
            Loop

            ' Type is the only required attribute, and without it the result is False. If Type
            ' appears more than once, the first one wins.
            Result = Not CNode Is Nothing
            If Result Then
                Me.TType = CNode.Value
            End If
        End If

		If Result Then
			CNode = XMLTSProperty.GetAttribute(AttrNameFrom)
			' From and TTo are parsed into the existing GBDate objects, so neither may be Nothing
			' here. A missing attribute leaves the date as it was, which is null for a fresh
			' instance.
			If Not CNode Is Nothing Then Result = From.ConvertFromISO8601DateTime(CNode.Value)
		End If

		If Result Then
			CNode = XMLTSProperty.GetAttribute(AttrNameTo)
			If Not CNode Is Nothing Then Result = TTo.ConvertFromISO8601DateTime(CNode.Value)
		End If

		If Result Then

			CNode = XMLTSProperty.GetChildFromName(NodeNameAction)

            If Not CNode Is Nothing Then

                Select Case CNode.Value
                    Case "I"
                        Me.Action = EACHS2Action.EACHS2AInsert
                    Case "D"
                        Me.Action = EACHS2Action.EACHS2ADelete
                    Case "U"
                        Me.Action = EACHS2Action.EACHS2AUpdate
                    ' Any Action text other than I, D or U fails the whole conversion. A missing
                    ' Action child leaves Action unchanged.
                    Case Else
                        Me.Action = EACHS2Action.EACHS2ANone
                        Result = False
                End Select

            End If
        End If


        If Result Then

            CNode = XMLTSProperty.GetChildFromName(NodeNameId)

            ' Id, Name and Data are optional, and absent ones keep their current values.
            If Not CNode Is Nothing Then
                Me.Id = CNode.Value
            End If
        End If


        If Result Then

            CNode = XMLTSProperty.GetChildFromName(NodeNameName)

            If Not CNode Is Nothing Then
                Me.Name = CNode.Value
            End If
        End If

        If Result Then
            CNode = XMLTSProperty.GetChildFromName(NodeNameArguments)
            If Not CNode Is Nothing Then
                ' Arguments is used here without a Nothing check, unlike in ConvertToXMLNode. It
                ' must therefore be set before reading a node that has an Arguments child.
                Result = Me.Arguments.ConvertFromXMLNode(CNode)
            End If
        End If

        If Result Then

            CNode = XMLTSProperty.GetChildFromName(NodeNameData)

            If Not CNode Is Nothing Then
                Me.Data = CNode.Value
            End If
        End If

        If Result Then

            ' The nested list is not cleared first, so converting twice into the same instance
            ' appends.
            CNode = XMLTSProperty.GetFirstChild()

            Do Until CNode Is Nothing
                If CNode.Name = NodeNameTSProperty Then

					Dim TSProperty As New GTSProperty
					' A nested property that fails to convert is dropped silently and does not
					' change Result, unlike the top-level lists in GTSData. Each level of nesting
					' recurses once, with no depth limit.
					If TSProperty.ConvertFromXMLNode(CNode) Then
						mcolTSProperty.Add(TSProperty)
					End If

                End If

                CNode = XMLTSProperty.GetNextChild()
            Loop
        End If

        Return Result
    End Function


#End Region

End Class
