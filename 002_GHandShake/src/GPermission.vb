' Models one permission record and maps it to and from a GBXMLNode element named "Permission". The
' record holds an identifier string, typed properties, transactions, a used flag, a last date, an
' inquiry error and optional points, days and time blocks. ConvertFromXMLNode fills the object
' from a node, the Get… helpers then search the property list by exact type string, and
' ConvertToXMLNode writes it back. The setters of PermissionUsed, InquiryError, Points, Days and
' Time raise per-field modified flags, and ConvertToXMLNode writes those children only when their
' flag is set. The GetFirst/GetNext pairs share cursor fields, so a GetNext call continues from
' whichever GetFirst or GetNext ran last.
Imports GBasic
Imports GHS2Dec

Public Class GPermission
    ''' <summary>
    ''' This attribute is read case-insensitively by ConvertFromXMLNode but is never written by
    ''' ConvertToXMLNode.
    ''' </summary>
    Private Const AttrNameBlocked = "Blocked"

    ''' <summary>
    ''' Element names for the permission node and its children. TSProperty and Transaction children
    ''' are found by walking all children and matching names; the others are looked up singly with
    ''' GetChildFromName.
    ''' </summary>
    Private Const NodeName = "Permission"
    Private Const NodeNameUPId = "UPID"
    Private Const NodeNameTSProperty = "TSProperty"
    Private Const NodeNameTicketUsed = "TicketUsed"
    Private Const NodeNameLastDate = "LastDate"
    Private Const NodeNameTransaction = "Transaction"
    Private Const NodeNameInquiryError = "InquiryError"
    Private Const NodeNamePoints = "Points"
    Private Const NodeNameDays = "Days"
    Private Const NodeNameTime = "Time"

    Private mvarUPId As String
    Private mcolTSProperty As New List(Of GTSProperty)
    Public bKnownTicketUsage As Boolean

    Private mvarPermissionUsed As Boolean
    ''' <summary>
    ''' Set only by the PermissionUsed setter; it decides whether ConvertToXMLNode writes
    ''' TicketUsed, so a False value that was never assigned is not written.
    ''' </summary>
    Private IsModifiedPermissionUsed As Boolean
    ''' <summary>
    ''' Created non-null here but set to the null state in the constructor, so ConvertToXMLNode
    ''' omits LastDate until a real date is assigned or parsed.
    ''' </summary>
    Private mvarLastDate As New GBDate
    Private mvarInquiryError As New GInquiryError
    Private IsModifiedInquiryError As Boolean
    Private mcolTransactions As New List(Of GTransaction)

    ''' <summary>
    ''' Zero-based positions shared by the GetFirst/GetNext pairs; one iteration over a list at a
    ''' time.
    ''' </summary>
    Private CurrentTSProperty As Integer
    Private CurrentTransaction As Integer

    ''' <summary>
    ''' Points, Days and Time start as Nothing and are written only when assigned through their
    ''' setters and non-Nothing.
    ''' </summary>
    Private mvarPoints As GPoints
    Private IsModifiedPoints As Boolean
    Private mvarDays As GDays
    Private IsModifiedDays As Boolean
    Private mvarTime As GTime
    Private IsModifiedTime As Boolean

    ''' <summary>
    ''' Set only to True when a loaded node carries Blocked="Yes"; nothing in this class resets it,
    ''' so reusing an instance keeps an earlier True.
    ''' </summary>
    Private mvarIsBlocked As Boolean

    ''' <summary>
    ''' Written as the attribute MultiDC="true" only when UPId is non-empty, and read back only on
    ''' an exact, case-sensitive "true".
    ''' </summary>
    Public MultiDC As Boolean

    Public Sub New()
        mvarUPId = ""
        mvarLastDate.SetDateTimeNull()
    End Sub

    Public ReadOnly Property IsBlocked As Boolean
        Get
            IsBlocked = mvarIsBlocked
        End Get
    End Property

    Public ReadOnly Property TSPropertyList As List(Of GTSProperty)
        Get
            ' Returns the List object itself, so changes a caller makes to it change this
            ' permission's properties and its XML output.
            Return mcolTSProperty
        End Get
    End Property

    Public Property UPId As String
        Get
            UPId = mvarUPId
        End Get
        Set(ByVal value As String)
            mvarUPId = value
        End Set
    End Property

    Public Property PermissionUsed As Boolean
        Get
            PermissionUsed = mvarPermissionUsed
        End Get
        Set(ByVal value As Boolean)
            IsModifiedPermissionUsed = True
            mvarPermissionUsed = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the flagged setters, assigning here raises no flag; output depends only on whether
    ''' the date is null.
    ''' </summary>
    Public Property LastDate As GBDate
        Get
            LastDate = mvarLastDate
        End Get
        Set(ByVal value As GBDate)
            mvarLastDate = value
        End Set
    End Property

    Public Property Points As GPoints
        Get
            Points = mvarPoints
        End Get
        Set(value As GPoints)
            IsModifiedPoints = True
            mvarPoints = value
        End Set
    End Property

    Public Property Days As GDays
        Get
            Days = mvarDays
        End Get
        Set(value As GDays)
            IsModifiedDays = True
            mvarDays = value
        End Set
    End Property

    Public Property Time As GTime
        Get
            Time = mvarTime
        End Get
        Set(value As GTime)
            IsModifiedTime = True
            mvarTime = value
        End Set
    End Property

    Public Property InquiryError As GInquiryError
        Get
            InquiryError = mvarInquiryError
        End Get
        Set(ByVal value As GInquiryError)
            IsModifiedInquiryError = True
            mvarInquiryError = value
        End Set
    End Property

    Public Sub AddTSProperty(ByVal TSProperty As GTSProperty)
        mcolTSProperty.Add(TSProperty)
    End Sub

    Public Function AddTSPropertyPhoto(ByVal id As String, filename As String) As Boolean
        Try
            ' Any exception from reading the file, such as a missing file or denied access, is
            ' reported through GB.Error with the file name, and the method returns False without
            ' adding a property.
            AddTSPropertyPhoto = AddTSPropertyPhoto(id, System.IO.File.ReadAllBytes(filename))
        Catch ex As Exception
            GB.Error.InitWithString(ex.ToString, GDeclaration.EErrorLevel.eError, Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name, filename)
            AddTSPropertyPhoto = False
        End Try
    End Function

    ''' <summary>
    ''' Stores the bytes as Base64 text in Data under type "PHOTO", appended after existing
    ''' properties; always returns True once the property is added.
    ''' </summary>
    Public Function AddTSPropertyPhoto(ByVal id As String, photo() As Byte) As Boolean
        Dim TSProperty As New GTSProperty
        TSProperty.TType = "PHOTO"
        TSProperty.Id = id
        TSProperty.Data = Convert.ToBase64String(photo)
        AddTSProperty(TSProperty)
        AddTSPropertyPhoto = True
    End Function

    Public Function GetFirstTSProperty() As GTSProperty
        ' Resets the shared cursor, so this must be called to restart an iteration; an empty list
        ' yields Nothing.
        CurrentTSProperty = 0
        If CurrentTSProperty < GetNumberOfTSPorperty() Then
            GetFirstTSProperty = mcolTSProperty(CurrentTSProperty)
        Else
            GetFirstTSProperty = Nothing
        End If
    End Function

    Public Function GetNextTSProperty() As GTSProperty
        ' Advances before the bounds check. With two properties, GetFirst returns index 0, GetNext
        ' returns index 1, and every later GetNext returns Nothing as the cursor keeps growing.
        CurrentTSProperty = CurrentTSProperty + 1
        If CurrentTSProperty < GetNumberOfTSPorperty() Then
            GetNextTSProperty = mcolTSProperty(CurrentTSProperty)
        Else
            GetNextTSProperty = Nothing
        End If
    End Function

    Public Function GetNumberOfTSPorperty() As Integer
        GetNumberOfTSPorperty = mcolTSProperty.Count
    End Function

    Public Sub AddTransaction(ByVal Transaction As GTransaction)
        mcolTransactions.Add(Transaction)
    End Sub

    ''' <summary>
    ''' Same cursor pattern as the property iteration, over the transaction list.
    ''' </summary>
    Public Function GetFirstTransaction() As GTransaction
        CurrentTransaction = 0
        If CurrentTransaction < GetNumberOfTransaction() Then
            GetFirstTransaction = mcolTransactions(CurrentTransaction)
        Else
            GetFirstTransaction = Nothing
        End If
    End Function

    Public Function GetNextTransaction() As GTransaction
        CurrentTransaction = CurrentTransaction + 1
        If CurrentTransaction < GetNumberOfTransaction() Then
            GetNextTransaction = mcolTransactions(CurrentTransaction)
        Else
            GetNextTransaction = Nothing
        End If
    End Function

    Public Function GetNumberOfTransaction() As Integer
        GetNumberOfTransaction = mcolTransactions.Count
    End Function

    ''' <summary>
    ''' Returns the Id of the first property whose type is exactly "Product" (case-sensitive), or
    ''' Nothing if there is none.
    ''' </summary>
    Public Function GetG7TicketCode() As String
        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType = "Product" Then
                GetG7TicketCode = TSProperty.Id
                Exit Function
            End If
        Next
        GetG7TicketCode = Nothing
    End Function

    Public Function GetG7PriceGroupCode() As String
        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType = "Price_Group" Then
                GetG7PriceGroupCode = TSProperty.Id
                Exit Function
            End If
        Next
        GetG7PriceGroupCode = Nothing
    End Function

    ''' <summary>
    ''' True means a B2B_Customer property exists; its Id goes to CCCode unless it is "_NONE_",
    ''' which leaves CCCode empty. False (no such property) and True with an empty code are
    ''' therefore distinct answers.
    ''' </summary>
    Public Function GetG7ContractCustomerCode(ByRef CCCode As String) As Boolean
        CCCode = ""
        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType = "B2B_Customer" Then
                If TSProperty.Id <> "_NONE_" Then CCCode = TSProperty.Id
                GetG7ContractCustomerCode = True
                Exit Function
            End If
        Next
        GetG7ContractCustomerCode = False
    End Function

    ''' <summary>
    ''' Same rule as the contract customer lookup, for type "B2C_Customer".
    ''' </summary>
    Public Function GetG7B2CCustomerCode(ByRef CCCode As String) As Boolean
        CCCode = ""
        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType = "B2C_Customer" Then
                If TSProperty.Id <> "_NONE_" Then CCCode = TSProperty.Id
                GetG7B2CCustomerCode = True
                Exit Function
            End If
        Next
        GetG7B2CCustomerCode = False
    End Function

    ''' <summary>
    ''' One code/company/value triple produced by GetMoreInfoProperties.
    ''' </summary>
    Public Structure HS2MoreInfoProperty
        Public Code As String
        Public CompanyCode As String
        Public Value As String

        Public Sub New(ByVal code As String, ByVal companyCode As String, ByVal value As String)
            Me.Code = code
            Me.CompanyCode = companyCode
            Me.Value = value
        End Sub
    End Structure

    Public Function GetMoreInfoProperties(ByVal companyCode As String) As HS2MoreInfoProperty()
        Dim col As New List(Of HS2MoreInfoProperty)

        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType.StartsWith("Additional_Attribute-") Then
                ' Skips the 20-character prefix plus the hyphen, so type
                ' "Additional_Attribute-COLOR" gives code "COLOR" (substring from index 21); the
                ' property Id becomes the value.
                Dim code = TSProperty.TType.Substring("Additional_Attribute".Length + 1)
                col.Add(New HS2MoreInfoProperty(code, companyCode, TSProperty.Id))
            End If
        Next

        ' Returns Nothing rather than an empty array when no property matches, so callers must
        ' test for Nothing.
        If col.Count = 0 Then
            GetMoreInfoProperties = Nothing
        Else
            GetMoreInfoProperties = col.ToArray()
        End If
    End Function

    ''' <summary>
    ''' Uses only the first VALIDITY property; when none exists, returns False and leaves From and
    ''' TTo unchanged.
    ''' </summary>
    Public Function GetG7Validity(ByRef From As Date, ByRef TTo As Date) As Boolean
        For Each TSProperty As GTSProperty In mcolTSProperty
            If TSProperty.TType = "VALIDITY" Then
                From = TSProperty.From.Value
                TTo = TSProperty.TTo.Value
                GetG7Validity = True
                Exit Function
            End If
        Next
        GetG7Validity = False
    End Function

    Public Function GetG7TicketId() As Integer
        Try
            ' Takes the third dash-separated part; an empty or non-numeric part makes CInt throw,
            ' and the exception is swallowed, so the result is 0. "a-b-42" gives 42, and the
            ' five-part "t-a-b-42-x" also gives 42.
            GetG7TicketId = CInt(GetStringPart(UPId, 3))
        Catch
        End Try
    End Function

    Public Function GetG7CashDeskCode() As String
        GetG7CashDeskCode = GetStringPart(UPId, 2)
    End Function

    ''' <summary>
    ''' Returns the ind-th (one-based) dash-separated part of st, or "" when ind is zero, negative
    ''' or past the end. For an empty UPId the split yields one empty piece, so every index returns
    ''' "".
    ''' </summary>
    Private Function GetStringPart(ByVal st As String, ByVal ind As Integer) As String
        Dim stArr() As String
        stArr = st.Split("-"c)

        'Time Stamp ("EXK")
        If stArr.Length = 5 Then ind = ind + 1

        ' With "a-b-c" and ind 3, ind-1 = 2 equals the upper bound 2, so "c" is returned; ind 4
        ' gives "".
        If (ind - 1 <= stArr.GetUpperBound(0)) And (ind > 0) Then
            GetStringPart = stArr(ind - 1)
        Else
            GetStringPart = ""
        End If
    End Function

    ''' <summary>
    ''' Children are appended in a fixed order: UPID, TSProperty nodes, TicketUsed, LastDate,
    ''' transactions, InquiryError, Points, Days, Time. The whole result is Nothing as soon as any
    ''' AddChild returns False.
    ''' </summary>
    Public Function ConvertToXMLNode() As GBXMLNode
        Dim NPermission As New GBXMLNode
        NPermission.Name = NodeName
        Dim bOK As Boolean

        Dim NSub As GBXMLNode
        ' An empty UPId makes bOK False, so no other step runs and the method returns Nothing.
        bOK = (UPId <> "")
        If bOK Then
            NSub = New GBXMLNode
            NSub.Name = NodeNameUPId
            NSub.Value = UPId
            bOK = NPermission.AddChild(NSub)
            If MultiDC Then
                Dim attr As New GBXMLNode
                attr.Name = "MultiDC"
                attr.Value = "true"
                NPermission.AddAttribute(attr)
            End If
        End If

        If bOK Then
            For Each TSProperty As GTSProperty In mcolTSProperty
                NSub = TSProperty.ConvertToXMLNode()
                ' A property that converts to Nothing is skipped without failing the whole node.
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
                If Not bOK Then Exit For
            Next
        End If

        If bOK Then
            If IsModifiedPermissionUsed Then
                NSub = New GBXMLNode
                NSub.Name = NodeNameTicketUsed
                ' Written as "1" or "0", the only values ConvertFromXMLNode tests for ("1" means
                ' used).
                NSub.Value = CStr(IIf(PermissionUsed, 1, 0))
                bOK = NPermission.AddChild(NSub)
            End If
        End If

        If bOK Then
            ' Written whenever the date is non-null, whatever the used flag, whereas
            ' ConvertFromXMLNode reads LastDate only when TicketUsed is "1".
            If Not LastDate.DateTimeIsNull Then
                NSub = New GBXMLNode
                NSub.Name = NodeNameLastDate
                NSub.Value = LastDate.ConvertToISO8601DateTime()
                bOK = NPermission.AddChild(NSub)
            End If
        End If

        If bOK Then
            For Each Transaction As GTransaction In mcolTransactions
                NSub = Transaction.ConvertToXMLNode()
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
                If Not bOK Then Exit For
            Next
        End If

        If bOK Then
            If IsModifiedInquiryError Then
                ' Calling ConvertFromXMLNode on the object returned by the InquiryError getter
                ' does not raise this flag; only the setter does.
                NSub = mvarInquiryError.ConvertToXMLNode()
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
            End If
        End If

        If bOK Then
            If IsModifiedPoints And Not Points Is Nothing Then
                NSub = Me.Points.ConvertToXMLNode
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
            End If
        End If

        If bOK Then
            If IsModifiedDays And Not Days Is Nothing Then
                NSub = Me.Days.ConvertToXMLNode
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
            End If
        End If

        If bOK Then
            If IsModifiedTime And Not Time Is Nothing Then
                NSub = Me.Time.ConvertToXMLNode
                If Not NSub Is Nothing Then bOK = NPermission.AddChild(NSub)
            End If
        End If
        If Not bOK Then
            ConvertToXMLNode = Nothing
        Else
            ConvertToXMLNode = NPermission
        End If
    End Function

    ''' <summary>
    ''' Appends to the existing lists without clearing them, so loading twice into one instance
    ''' duplicates properties and transactions. Returns False for Nothing or for a node not named
    ''' "Permission".
    ''' </summary>
    Public Function ConvertFromXMLNode(ByRef XMLPermission As GBXMLNode) As Boolean
        Dim bOK As Boolean
        Dim NSub As GBXMLNode
        Dim TSProperty As GTSProperty
        Dim bTSPropertyOK As Boolean
        Dim Transaction As GTransaction

        bOK = Not XMLPermission Is Nothing
        If bOK Then bOK = XMLPermission.Name = NodeName

        If bOK Then
            Dim attrBlocked As GBXMLNode = XMLPermission.GetAttribute(AttrNameBlocked)
            ' Blocked matches "Yes" in any letter case; MultiDC needs exactly "true".
            If Not attrBlocked Is Nothing AndAlso String.Compare(attrBlocked.Value, "Yes", True) = 0 Then
                Me.mvarIsBlocked = True
            End If
            Dim attrMultiDC As GBXMLNode = XMLPermission.GetAttribute("MultiDC")
            If Not attrMultiDC Is Nothing AndAlso attrMultiDC.Value = "true" Then MultiDC = True
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNameUPId)
            ' A missing UPID child leaves the current UPId unchanged.
            If Not NSub Is Nothing Then UPId = NSub.Value
        End If

        If bOK Then
            NSub = XMLPermission.GetFirstChild
            ' Walks every child through the node's own child cursor, which the transaction pass
            ' below restarts with GetFirstChild.
            Do While Not NSub Is Nothing
                bTSPropertyOK = True
                If NSub.Name = NodeNameTSProperty Then
                    TSProperty = New GTSProperty
                    bTSPropertyOK = TSProperty.ConvertFromXMLNode(NSub)
                    If bTSPropertyOK Then AddTSProperty(TSProperty)
                End If
                If bTSPropertyOK Then
                    NSub = XMLPermission.GetNextChild
                Else
                    ' A property that fails to parse ends the scan early, but bOK stays True, so
                    ' properties already added remain and later steps still run.
                    NSub = Nothing
                End If
            Loop
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNameTicketUsed)
            If Not NSub Is Nothing Then
                ' Assigned through the setter, so a TicketUsed value read here is flagged and
                ' written again by ConvertToXMLNode.
                PermissionUsed = NSub.Value = "1"
                If PermissionUsed Then
                    NSub = XMLPermission.GetChildFromName(NodeNameLastDate)
                    If Not NSub Is Nothing Then
                        ' ISO 8601 is tried first; otherwise the raw text is assigned to Value,
                        ' and if that throws, a fixed fallback date is stored instead.
                        If Not LastDate.ConvertFromISO8601DateTime(NSub.Value) Then
                            Try
                                LastDate.Value = NSub.Value
                            Catch ex As Exception
                                LastDate.Value = New Date(1900, 1, 1)
                            End Try
                        End If
                    End If
                End If
            End If
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNameInquiryError)
            ' A failing inquiry error makes the whole load return False and skips the later steps.
            If Not NSub Is Nothing Then bOK = InquiryError.ConvertFromXMLNode(NSub)
        End If

        If bOK Then
            NSub = XMLPermission.GetFirstChild
            Do While Not NSub Is Nothing
                If NSub.Name = NodeNameTransaction Then
                    Transaction = New GTransaction
                    bOK = Transaction.ConvertFromXMLNode(NSub)
                    ' A failing transaction stops the load with False; transactions already added
                    ' and all earlier fields remain set.
                    If Not bOK Then Exit Do
                    AddTransaction(Transaction)
                End If
                NSub = XMLPermission.GetNextChild
            Loop
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNamePoints)
            If Not NSub Is Nothing Then
                ' Assigned through the setter before parsing, so the object stays set and flagged
                ' even if parsing fails. Days and Time below follow the same rule.
                Points = New GPoints
                bOK = Points.ConvertFromXMLNode(NSub)
            End If
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNameDays)
            If Not NSub Is Nothing Then
                Days = New GDays
                bOK = Days.ConvertFromXMLNode(NSub)
            End If
        End If

        If bOK Then
            NSub = XMLPermission.GetChildFromName(NodeNameTime)
            If Not NSub Is Nothing Then
                Time = New GTime
                bOK = Time.ConvertFromXMLNode(NSub)
            End If
        End If

        ' True only when the node name matched and the inquiry error, every transaction, Points,
        ' Days and Time parsed; TSProperty failures never affect it.
        ConvertFromXMLNode = bOK
    End Function

End Class
