' Carries an error number and text and converts them to and from an InquiryError node with No and
' Text attributes. A number of 0 counts as unset, and no node is produced for it.
Imports GBasic.Con
Imports GGlobal.Con

Public Class GInquiryError

    Private Const NodeName As String = "InquiryError"
    Private Const AttrNameNo As String = "No"
    Private Const AttrNameText As String = "Text"

    Private mvarNo As Integer 'local copy
    Private mvarText As String 'local copy

    Public Property No() As Integer
        Get
            No = mvarNo
        End Get
        Set(ByVal Value As Integer)
            mvarNo = Value
        End Set
    End Property
    Public Property Text() As String
        Get
            Text = mvarText
        End Get
        Set(ByVal Value As String)
            mvarText = Value
        End Set
    End Property

    Public Function ConvertToXMLNode() As GBasic.GBXMLNode


        Dim InquiryError As GBasic.GBXMLNode
        Dim AttributeNode As GBasic.GBXMLNode
        Dim Ok As Boolean

        InquiryError = New GBasic.GBXMLNode
        InquiryError.Name = NodeName

        ' No is required: with the default 0 the function returns Nothing instead of a node
        ' without a number.
        Ok = No <> 0

        If Ok Then

            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNameNo
            AttributeNode.Value = CStr(No)

            Ok = InquiryError.AddAttribute(AttributeNode)
        End If

        If Ok And Text <> "" Then

            AttributeNode = New GBasic.GBXMLNode
            AttributeNode.Name = AttrNameText
            AttributeNode.Value = Text

            Ok = InquiryError.AddAttribute(AttributeNode)
        End If

        If Not Ok Then InquiryError = Nothing

        ConvertToXMLNode = InquiryError

    End Function
    Public Function ConvertFromXMLNode(ByRef XMLInquiryError As GBasic.GBXMLNode) As Boolean


        Dim AttributeNode As GBasic.GBXMLNode
        Dim Ok As Boolean

        Ok = XMLInquiryError IsNot Nothing
        If Ok Then Ok = XMLInquiryError.Name = NodeName

        'No
        If Ok Then

            ' Finds the attribute by a linear scan over the attribute cursor; the loop ends
            ' holding either the match or Nothing, and a missing No returns False.
            AttributeNode = XMLInquiryError.GetFirstAttribute()

            Do While AttributeNode IsNot Nothing
                If AttributeNode.Name = AttrNameNo Then Exit Do
                AttributeNode = XMLInquiryError.GetNextAttribute()
            Loop

            Ok = AttributeNode IsNot Nothing

            If Ok Then No = AttributeNode.Value

        End If

        'Text
        If Ok Then

            ' Text is also required when reading, although ConvertToXMLNode omits an empty Text; a
            ' node without it returns False with No already assigned.
            AttributeNode = XMLInquiryError.GetFirstAttribute()

            Do While AttributeNode IsNot Nothing
                If AttributeNode.Name = AttrNameText Then Exit Do
                AttributeNode = XMLInquiryError.GetNextAttribute()
            Loop
            Ok = AttributeNode IsNot Nothing

            If Ok Then Text = AttributeNode.Value

        End If

        ConvertFromXMLNode = Ok

    End Function

    ''' <summary>
    ''' Sets the values ConvertToXMLNode treats as unset: number 0 and empty text.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        No = 0
        Text = ""
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
