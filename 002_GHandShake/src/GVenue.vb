' Stores a venue name and four boolean flags and maps them to and from a "Venue" XML node that
' carries every value as an attribute. The flags are written as "1" or "0". ConvertToXMLNode
' returns Nothing if the name is empty or any attribute cannot be added. ConvertFromXMLNode needs
' all five attributes to be present and sets a flag to true only when its value is exactly "1".
' The constructor resets the name to "" and all flags to False.
Imports GBasic
''' ----------------------------------------------------------------------------
''' Project	 : EACH-S
''' ----------------------------------------------------------------------------
''' <summary>
''' 	Representing the Venue
''' </summary>
''' ----------------------------------------------------------------------------
Public Class GVenue

#Region " Venue Node Name Specified in XML File "

    'Node Name
	Private Const NodeName As String = "Venue"

	''' <summary>
	''' Both conversion methods use these attribute names, so changing one changes what is written
	''' and what is accepted when reading.
	''' </summary>
	Private Const AttrNameName As String = "Name"
	Private Const AttrNameEntry As String = "Entry"
	Private Const AttrNameExit As String = "Exit"
	Private Const AttrNameFE As String = "FE"
	Private Const AttrNameFDE As String = "FDE"

#End Region
#Region " Venue Member Variables "

    ''' <summary>
    ''' mvarFE backs the FirstEntry property and mvarFDE backs FirstDayEntry. Entry and Exit use
    ''' their own fields.
    ''' </summary>
    Private mvarName As String 	'local copy
	Private mvarEntry As Boolean		'local copy
	Private mvarExit As Boolean		'local copy
	Private mvarFE As Boolean	'local copy
	Private mvarFDE As Boolean	'local copy

#End Region

#Region " Venue Properties "

	Public Property Name() As String
		Get
			Name = mvarName
		End Get
		Set(ByVal Value As String)
			mvarName = Value
		End Set
	End Property

	Public Property Entry() As Boolean
		Get
			Entry = mvarEntry
		End Get
		Set(ByVal Value As Boolean)
			mvarEntry = Value
		End Set
	End Property

	Public Property EExit() As Boolean
		Get
			EExit = mvarExit
		End Get
		Set(ByVal Value As Boolean)
			mvarExit = Value
		End Set
	End Property

	Public Property FirstEntry() As Boolean
		Get
			FirstEntry = mvarFE
		End Get
		Set(ByVal Value As Boolean)
			mvarFE = Value
		End Set
	End Property

	Public Property FirstDayEntry() As Boolean
		Get
			FirstDayEntry = mvarFDE
		End Get
		Set(ByVal Value As Boolean)
			mvarFDE = Value
		End Set
	End Property
#End Region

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

		Dim XMLNode As New GBXMLNode
		XMLNode.Name = NodeName

		Dim XMLNodeTmp As GBXMLNode
		' An empty name makes conversion fail before any attribute is added. Because VB string
		' comparison treats Nothing like "", a Nothing name fails the same way.
		Dim [Continue] As Boolean = (Name <> "")

		If [Continue] Then

			XMLNodeTmp = New GBXMLNode
			XMLNodeTmp.Name = AttrNameName
			XMLNodeTmp.Value = Me.Name
			[Continue] = XMLNode.AddAttribute(XMLNodeTmp)
		End If

		If [Continue] Then

			XMLNodeTmp = New GBXMLNode
			XMLNodeTmp.Name = AttrNameEntry
			' IIf evaluates both branches and returns an Object, which is assigned as the string
			' "1" or "0". With Entry True the node gets the attribute Entry="1".
			XMLNodeTmp.Value = IIf(mvarEntry, "1", "0")
			[Continue] = XMLNode.AddAttribute(XMLNodeTmp)
		End If

		If [Continue] Then

			XMLNodeTmp = New GBXMLNode
			XMLNodeTmp.Name = AttrNameExit
			XMLNodeTmp.Value = IIf(mvarExit, "1", "0")
			[Continue] = XMLNode.AddAttribute(XMLNodeTmp)
		End If

		If [Continue] Then

			XMLNodeTmp = New GBXMLNode
			XMLNodeTmp.Name = AttrNameFE
			XMLNodeTmp.Value = IIf(mvarFE, "1", "0")
			[Continue] = XMLNode.AddAttribute(XMLNodeTmp)
		End If

		If [Continue] Then

			XMLNodeTmp = New GBXMLNode
			XMLNodeTmp.Name = AttrNameFDE
			XMLNodeTmp.Value = IIf(mvarFDE, "1", "0")
			[Continue] = XMLNode.AddAttribute(XMLNodeTmp)
		End If

		' Any failed step discards the node instead of returning a venue with missing attributes.
		If Not [Continue] Then XMLNode = Nothing

		Return XMLNode
	End Function

    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Initialize from GBXMLNode
    ''' </summary>
    ''' <returns>
	'''     True if successfull
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Function ConvertFromXMLNode(ByRef XMLVenue As GBXMLNode) As Boolean

        ' The node must be non-Nothing and named exactly "Venue". Each attribute is then found by
        ' a separate scan that restarts at the first attribute.
        Dim Result As Boolean = Not XMLVenue Is Nothing
        If Result Then Result = XMLVenue.Name = NodeName
        Dim XMLAttribute As GBXMLNode

        If Result Then

            XMLAttribute = XMLVenue.GetFirstAttribute()

            Do Until XMLAttribute Is Nothing

                If XMLAttribute.Name = AttrNameName Then
                    Exit Do
                End If

                XMLAttribute = XMLVenue.GetNextAttribute()
            Loop

            ' A missing Name attribute fails the parse and skips reading every flag.
            Result = Not XMLAttribute Is Nothing
            If Result Then
                Me.Name = XMLAttribute.Value
            End If
        End If

        If Result Then

            XMLAttribute = XMLVenue.GetFirstAttribute()

            Do Until XMLAttribute Is Nothing

                If XMLAttribute.Name = AttrNameEntry Then
                    Exit Do
                End If

                XMLAttribute = XMLVenue.GetNextAttribute()
            Loop

            Result = Not XMLAttribute Is Nothing
            If Result Then
                ' Only the exact value "1" sets the flag. "0", "true" or "" leave it False but
                ' still count as present, so the parse goes on.
                Me.Entry = XMLAttribute.Value = "1"
            End If
        End If

        If Result Then

            XMLAttribute = XMLVenue.GetFirstAttribute()

            Do Until XMLAttribute Is Nothing

                If XMLAttribute.Name = AttrNameExit Then
                    Exit Do
                End If

                XMLAttribute = XMLVenue.GetNextAttribute()
            Loop

            ' A missing Exit attribute fails the whole parse, even though Name and Entry have
            ' already been assigned to this instance.
            Result = Not XMLAttribute Is Nothing

            If Result Then
                Me.EExit = XMLAttribute.Value = "1"
            End If
        End If

        If Result Then

            XMLAttribute = XMLVenue.GetFirstAttribute()

            Do Until XMLAttribute Is Nothing

                If XMLAttribute.Name = AttrNameFE Then
                    Exit Do
                End If

                XMLAttribute = XMLVenue.GetNextAttribute()
            Loop

            Result = Not XMLAttribute Is Nothing
            If Result Then
                Me.FirstEntry = XMLAttribute.Value = "1"
            End If
        End If

        If Result Then

            XMLAttribute = XMLVenue.GetFirstAttribute()

            Do Until XMLAttribute Is Nothing

                If XMLAttribute.Name = AttrNameFDE Then
                    Exit Do
                End If

                XMLAttribute = XMLVenue.GetNextAttribute()
            Loop

            ' All five attributes are mandatory on input, whereas the flags are always written on
            ' output and only the name can block writing.
            Result = Not XMLAttribute Is Nothing
            If Result Then
                Me.FirstDayEntry = XMLAttribute.Value = "1"
            End If
        End If

        Return Result
    End Function


    ''' ----------------------------------------------------------------------------
    '''  Project	 : EACH-S
    ''' <summary>
    ''' 	Initialize 
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Private Sub Class_Initialize_Renamed()
        ' Setting the name to "" means a new venue cannot be converted to XML until a non-empty
        ' name is assigned.
        Me.Name = ""
        Me.Entry = False
        Me.EExit = False
        Me.FirstEntry = False
        Me.FirstDayEntry = False
    End Sub
    Public Sub New()
        ' The parameterless constructor delegates to the private initializer, so every new
        ' instance starts with an empty name and all flags False.
        Class_Initialize_Renamed()
    End Sub
End Class
