' Top-level handshake message: a header plus lists of inquiries, counters and errors, converted to
' and from an "HSHData" node. Output writes the header first, then inquiries, counters and errors
' in list order. Input requires a Header child, then makes one pass for inquiries and counters and
' a second pass for errors. Unlike GError, a child record that fails to parse is dropped quietly
' and does not fail the message. Counters are taken from direct Counter children and also from an
' Inquiry child whose Type attribute is "Counter".
Imports GBasic

Public Class GHSHData

    Public Sub New()
        ' Created here because ConvertFromXMLNode fills this header in place.
        mvarHeader = New GHeader
        mcolInquirys = New List(Of GInquiry)
        mcolCounters = New List(Of GCounter)
        mcolErrors = New List(Of GError)
    End Sub
    Private Const NodeName = "HSHData"

    Private Const NodeNameHeader = "Header"
    Private Const NodeNameError = "Error"
    Private Const NodeNameInquiry = "Inquiry"
    Private Const NodeNameCounter = "Counter"

    ' HandShake Data
    Private mvarHeader As GHeader
    Private mcolInquirys As List(Of GInquiry)
    Private mcolCounters As List(Of GCounter)
    Private mcolErrors As List(Of GError)

    Public Property Header() As GHeader
        Get
            Header = mvarHeader
        End Get
        Set(ByVal Value As GHeader)
            mvarHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' Single cursor shared by GetFirstInquiry and GetNextInquiry.
    ''' </summary>
    Private CurrentInquiry As Integer

    Sub AddInquiry(ByVal Inquiry As GInquiry)
        mcolInquirys.Add(Inquiry)
    End Sub

    ''' <summary>
    ''' Returns the first inquiry of the given type in insertion order, or Nothing when none
    ''' matches.
    ''' </summary>
    Function GetInquiry(ByVal TType As GGlobal.EACHS2InquiryType) As GInquiry
        For Each Inquiry In mcolInquirys
            If Inquiry.TType = TType Then
                GetInquiry = Inquiry
                Exit Function
            End If
        Next
        GetInquiry = Nothing
    End Function

    Function GetFirstInquiry() As GInquiry
        CurrentInquiry = 0
        If CurrentInquiry < GetNumberOfInquiry() Then
            GetFirstInquiry = mcolInquirys(CurrentInquiry)
        Else
            GetFirstInquiry = Nothing
        End If
    End Function

    Function GetNextInquiry() As GInquiry
        CurrentInquiry = CurrentInquiry + 1
        If CurrentInquiry < GetNumberOfInquiry() Then
            GetNextInquiry = mcolInquirys(CurrentInquiry)
        Else
            GetNextInquiry = Nothing
        End If
    End Function

    Function GetNumberOfInquiry() As Integer
        GetNumberOfInquiry = mcolInquirys.Count
    End Function

    ' GetCounters returns an array of Counters
    Function GetCounters() As GCounter()
        ' ToArray gives a new array, so changing the array does not change the list. The counter
        ' objects themselves are shared.
        GetCounters = mcolCounters.ToArray
    End Function

    Sub AddError(ByVal Error_Renamed As GError)
        mcolErrors.Add(Error_Renamed)
    End Sub

    ReadOnly Property Errors() As GError()
        Get
            Errors = mcolErrors.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Keeps every error that is not a warning, including critical ones, in their original order.
    ''' </summary>
    ReadOnly Property ErrorsOnly() As GError()
        Get
            Dim mcolArrayOfErrors As New List(Of GError)
            For Each anError In mcolErrors
                If anError.TType <> GGlobal.EACHS2ErrorType.EACHS2ETWarning Then
                    mcolArrayOfErrors.Add(anError)
                End If
            Next

            ErrorsOnly = mcolArrayOfErrors.ToArray
        End Get
    End Property

    ' This will convert the whole HSHData to XML Node
    Function ConvertToXMLNode() As GBXMLNode
        Dim XMLNode As New GBXMLNode
        Dim nodeTemp As GBXMLNode
        Dim Proceed As Boolean

        XMLNode.Name = NodeName

        nodeTemp = Header.ConvertToXMLNode()
        ' The header always comes first, and its AddChild result decides whether anything else is
        ' written.
        Proceed = XMLNode.AddChild(nodeTemp)

        If Proceed Then
            For Each Inquiry In mcolInquirys
                nodeTemp = Inquiry.ConvertToXMLNode()
                If Not nodeTemp Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeTemp)
                End If
                If Not Proceed Then
                    Exit For
                End If
            Next
        End If
        If Proceed Then
            For Each Counter In mcolCounters
                nodeTemp = Counter.ConvertToXMLNode()
                If Not nodeTemp Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeTemp)
                End If
                If Not Proceed Then
                    Exit For
                End If
            Next
        End If
        If Proceed Then
            For Each Error_Renamed In mcolErrors
                nodeTemp = Error_Renamed.ConvertToXMLNode()
                If Not nodeTemp Is Nothing Then
                    Proceed = XMLNode.AddChild(nodeTemp)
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

    ' This will convert XML Node to HSHData.
    Function ConvertFromXMLNode(ByRef XMLHSHData As GBXMLNode) As Boolean
        Dim Successful As Boolean
        Dim nodeTemp As GBXMLNode

        Dim Inquiry As GInquiry
        Dim Counter As GCounter
        Dim Error_Renamed As GError

        Successful = Not XMLHSHData Is Nothing

        If Successful Then
            Successful = XMLHSHData.Name = NodeName
        End If
        If Successful Then
            nodeTemp = XMLHSHData.GetChildFromName(NodeNameHeader)
            Successful = Not nodeTemp Is Nothing
            If Successful Then
                Successful = Header.ConvertFromXMLNode(nodeTemp)
            End If
        End If

        If Successful Then
            nodeTemp = XMLHSHData.GetFirstChild()
            While Not nodeTemp Is Nothing
                If nodeTemp.Name = NodeNameInquiry Then
                    Dim isCounter As Boolean = False
                    For Each attri In nodeTemp.Attributes
                        ' Case-sensitive match on the attribute name "Type" and the value
                        ' "Counter".
                        If attri.Name = "Type" AndAlso attri.Value = NodeNameCounter Then
                            isCounter = True
                            Exit For
                        End If
                    Next
                    If isCounter Then
                        ' That inquiry is not added to the inquiry list. Only its Counter children
                        ' are loaded.
                        LoadCounters(nodeTemp)
                    Else
                        Inquiry = New GInquiry
                        ' An inquiry that fails to parse is dropped without changing Successful.
                        If Inquiry.ConvertFromXMLNode(nodeTemp) Then
                            AddInquiry(Inquiry)
                        End If
                    End If
                ElseIf nodeTemp.Name = NodeNameCounter Then
                    Counter = New GCounter
                    If Counter.ConvertFromXMLNode(nodeTemp) Then
                        mcolCounters.Add(Counter)
                    End If
                End If
                nodeTemp = XMLHSHData.GetNextChild()
            End While
        End If

        ' Second pass over the same children, which restarts at the first child and keeps only
        ' Error elements.
        If Successful Then
            nodeTemp = XMLHSHData.GetFirstChild()
            While Not nodeTemp Is Nothing
                If nodeTemp.Name = NodeNameError Then
                    Error_Renamed = New GError
                    If Error_Renamed.ConvertFromXMLNode(nodeTemp) Then
                        AddError(Error_Renamed)
                    End If
                End If
                nodeTemp = XMLHSHData.GetNextChild()
            End While
        End If

        ' The result reflects only the element name and the header. Dropped inquiries, counters
        ' and errors do not make it False.
        ConvertFromXMLNode = Successful
    End Function

    ''' <summary>
    ''' Walks the inquiry node's own children, not the HSHData node's. It keeps the Counter elements
    ''' that parse and ignores everything else.
    ''' </summary>
    Private Sub LoadCounters(ByVal nodeCounters As GBasic.GBXMLNode)
        Dim nodeTemp As GBXMLNode
        Dim Counter As GCounter

        nodeTemp = nodeCounters.GetFirstChild
        While Not nodeTemp Is Nothing
            If nodeTemp.Name = NodeNameCounter Then
                Counter = New GCounter
                If Counter.ConvertFromXMLNode(nodeTemp) Then
                    mcolCounters.Add(Counter)
                End If
            End If
            nodeTemp = nodeCounters.GetNextChild()
        End While
    End Sub

End Class
