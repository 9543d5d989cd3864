''' <summary>
''' Builds one request by appending inquiries, ticket-system properties and black/whitelist records
''' to HS2TSData, then sends it over a socket or through an exchange folder and wraps the server's
''' answer in a GResponseView.
''' </summary>
Public Class GRequest

    ''' <summary>
    ''' Every Add method appends to this object, and Send, Save and ToString all serialize it. A
    ''' GRequest can therefore be sent or saved more than once, and each time it carries everything
    ''' added so far.
    ''' </summary>
    Private HS2TSData As New GTSData

    ''' <summary>
    ''' Construct an object GRequest.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Construct an object GRequest.
    ''' A call to "Me.New(Issuer, Receiver, 0)" is made.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal Issuer As Integer, ByVal Receiver As Integer)

        ' A frame number of 0 means GHeader leaves out the ID element when the header is written.
        Me.New(Issuer, Receiver, 0)

    End Sub

    ''' <summary>
    ''' Constructor 
    ''' </summary>
    ''' <param name="Issuer"></param>
    ''' <param name="Receiver"></param>
    ''' <param name="TrameNumber"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Issuer As Integer, ByVal Receiver As Integer, ByVal TrameNumber As Integer)

        ' These strings come from Integer.ToString, so they are never empty, and GHeader always
        ' writes Issuer and Receiver for requests built this way.
        HS2TSData.Header.Issuer = Issuer.ToString
        HS2TSData.Header.Receiver = Receiver.ToString
        HS2TSData.Header.Id = TrameNumber

    End Sub

    ''' <summary>
    ''' Return a string representing this object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Dim res As String

        If HS2TSData Is Nothing Then
            res = Me.GetType.ToString
        Else
            res = HS2TSData.ToString
        End If

        Return res

    End Function

    ''' <summary>
  ''' Add an inquiry of ticket permissions to the query
  ''' </summary>
  ''' <param name="coding"></param>
  ''' <param name="UTID"></param>
  ''' <param name="InquiryOptions"></param>
  ''' <remarks></remarks>
    Public Sub AddInquiryPermissions(ByVal coding As GGlobal.EACHS2Coding, ByVal UTID As String, _
                       Optional ByVal InquiryOptions As GGlobal.EACHS2InquiryOption = GGlobal.EACHS2InquiryOption.EACHS2IOAll)

        ' Passing status None makes this overload produce the same inquiry as the four-argument
        ' one, without a permission child.
        AddInquiryPermissions(coding, UTID, InquiryOptions, GGlobal.EACHS2InquiryPermissionStatus.None)

    End Sub

    Public Sub AddInquiryPermissions(ByVal coding As GGlobal.EACHS2Coding, ByVal UTID As String, _
                                    ByVal InquiryOptions As GGlobal.EACHS2InquiryOption, _
                                     ByVal status As GGlobal.EACHS2InquiryPermissionStatus)

        Dim Inquiry As New GInquiry

        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITPermissions
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        Inquiry.PermissionStatus = status
        HS2TSData.AddInquiry(Inquiry)

    End Sub

    ''' <summary>
    ''' Ajoute un UPID vide spécifique pour les question DC multiples
    ''' </summary>
    ''' <param name="coding"></param>
    ''' <param name="UTID"></param>
    ''' <param name="InquiryOptions"></param>
    ''' <remarks></remarks>
    Public Sub AddInquiryPermissionsMultiDC(ByVal coding As GGlobal.EACHS2Coding, ByVal UTID As String, _
                                    ByVal InquiryOptions As GGlobal.EACHS2InquiryOption, _
                                     ByVal status As GGlobal.EACHS2InquiryPermissionStatus)

        Dim Inquiry As New GInquiry
        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITPermissions
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        Inquiry.PermissionStatus = status

        ' The only difference from AddInquiryPermissions is this single permission child, which
        ' has a fixed UPId and MultiDC set.
        Dim permission As New GPermission()
        permission.UPId = "$DTA$"
        ' Permet que tous les DC ayant le bon ID produit soit traité
        permission.MultiDC = True
        Inquiry.AddPermission(permission)
        HS2TSData.AddInquiry(Inquiry)

    End Sub


    ''' <summary>
    ''' Add an inquiry of ticket usage to the query
    ''' </summary>
    ''' <param name="UTID"></param>
    ''' <param name="InquiryOptions"></param>
    ''' <remarks></remarks>
    Public Sub AddInquiryTicketUsage(ByVal coding As GGlobal.EACHS2Coding, ByVal UTID As String, _
                       Optional ByVal InquiryOptions As GGlobal.EACHS2InquiryOption = GGlobal.EACHS2InquiryOption.EACHS2IOAll)

        ' No permission child is added, so the usage inquiry covers the whole ticket.
        ' AddInquiryPermissionUsage uses the same inquiry type but narrows it to one UPID.
        Dim Inquiry As New GInquiry
        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITTicketUsage
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        HS2TSData.AddInquiry(Inquiry)

    End Sub

    ''' <summary>
    ''' Add an inquiry of ticket usage to the query
    ''' </summary>
    ''' <param name="coding"></param>
    ''' <param name="UTID"></param>
    ''' <param name="UPID"></param>
    ''' <param name="InquiryOptions"></param>
    ''' <remarks></remarks>
    Public Sub AddInquiryPermissionUsage(ByVal coding As GGlobal.EACHS2Coding, ByVal UTID As String, ByVal UPID As String, _
                       Optional ByVal InquiryOptions As GGlobal.EACHS2InquiryOption = GGlobal.EACHS2InquiryOption.EACHS2IOAll)

        Dim Inquiry As New GInquiry
        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITTicketUsage
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        Dim permission As New GPermission
        permission.UPId = UPID
        Inquiry.AddPermission(permission)
        HS2TSData.AddInquiry(Inquiry)

    End Sub

  ''' <summary>
  ''' Add an inquiry of a credit to the request
  ''' </summary>
  ''' <param name="TType"></param>
  ''' <param name="coding"></param>
  ''' <param name="UTID"></param>
  ''' <param name="UPID"></param>
  ''' <param name="InquiryOptions"></param>
  ''' <remarks></remarks>
  Public Sub AddInquiryCredit(ByVal TType As GGlobal.EACHS2InquiryType,
                              ByVal coding As GGlobal.EACHS2Coding,
                              ByVal UTID As String, ByVal UPID As String,
                              Optional ByVal InquiryOptions As GGlobal.EACHS2InquiryOption = GGlobal.EACHS2InquiryOption.EACHS2IOAll)

        ' The inquiry type is taken exactly as passed, so this one method serves every credit
        ' kind. Nothing checks that TType really is a credit type.
        Dim Inquiry As New GInquiry
        Dim Permission As New GPermission

        Inquiry.TType = TType
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        Permission.UPId = UPID
        Inquiry.AddPermission(Permission)
        HS2TSData.AddInquiry(Inquiry)

    End Sub

  ''' <summary>
  ''' Add an inquiry of a counter to the query
  ''' </summary>
  ''' <param name="InquiryOptions"></param>
  ''' <remarks></remarks>
  Public Sub AddInquiryCounter(ByVal InquiryOptions As GGlobal.EACHS2InquiryOption)

        ' A counter inquiry carries no UTID and no coding, only the options.
        Dim Inquiry As New GInquiry
        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITCounter
        Inquiry.OOption = InquiryOptions
        HS2TSData.AddInquiry(Inquiry)

    End Sub

  ''' <summary>
  ''' Add an inquiry of transactions into the request
  ''' </summary>
  ''' <param name="coding"></param>
  ''' <param name="UTID"></param>
  ''' <param name="InquiryOptions"></param>
  ''' <param name="From"></param>
  ''' <param name="TTo"></param>
  ''' <param name="UPID"></param>
  ''' <remarks></remarks>
  Public Sub AddInquiryTransactions(ByVal coding As GGlobal.EACHS2Coding,
                                    ByVal UTID As String,
                                    Optional ByVal InquiryOptions As GGlobal.EACHS2InquiryOption = GGlobal.EACHS2InquiryOption.EACHS2IOAll,
                                    Optional ByVal From As GBasic.GBDate = Nothing,
                                    Optional ByVal TTo As GBasic.GBDate = Nothing,
                                    Optional ByVal UPID As String = Nothing)

        Dim Inquiry As New GInquiry
        Inquiry.TType = GGlobal.EACHS2InquiryType.EACHS2ITTransactions
        Inquiry.UTID = UTID
        Inquiry.Coding = coding
        Inquiry.OOption = InquiryOptions
        ' A missing bound is sent as an explicit null date and is not left at the node's default.
        ' Only the Value is copied from the caller's object.
        If Not From Is Nothing Then
            Inquiry.From.Value = From.Value
        Else
            Inquiry.From.SetDateTimeNull()
        End If
        If Not TTo Is Nothing Then
            Inquiry.TTo.Value = TTo.Value
        Else
            Inquiry.TTo.SetDateTimeNull()
        End If

        ' Only Nothing skips the filter. An empty string still adds a permission, with an empty
        ' UPId.
        If Not UPID Is Nothing Then
            ' Ajout permission si on recherche uniquement une transaction pour une permission
            ' Sinon le serveur retourne aussi les tickets sur lesquels il y a deja des permissions , mais sans aucune transaction
            Dim permission As New GPermission
            permission.UPId = UPID
            Inquiry.AddPermission(permission)
        End If

        HS2TSData.AddInquiry(Inquiry)

    End Sub

    ''' <summary>
    ''' Property_Renamed is stored in TType, the property type.
    ''' </summary>
    Public Sub AddTSProperty(ByVal Action As GGlobal.EACHS2Action, _
                             ByVal Property_Renamed As String, _
                             ByVal Id As String, _
                             ByVal Name As String)

        Dim TSProperty As GTSProperty

        TSProperty = New GTSProperty
        TSProperty.Action = Action
        TSProperty.TType = Property_Renamed
        TSProperty.Id = Id
        TSProperty.Name = Name
        HS2TSData.AddTSProperty(TSProperty)

    End Sub

    Public Sub AddBlacklistRecord(ByVal BlacklistRecord As GBlackListRecord)

        HS2TSData.AddBlacklistRecord(BlacklistRecord)

    End Sub

    Public Sub AddWhitelistRecord(ByVal WhitelistRecord As GWhiteListRecord)
        HS2TSData.AddWhitelistRecord(WhitelistRecord)
    End Sub

    ''' <summary>
    ''' Indicates whether or not an answer must be received from server
    ''' </summary>
    ''' <returns>True if an answer is waited</returns>
    ''' <remarks></remarks>
    Public Function NeedToSend() As Boolean

        ' A header alone never counts, so a request with nothing added reports False. Or evaluates
        ' all four counts, and any non-zero count is enough.
        Return HS2TSData.GetNumberOfTSProperty <> 0 Or _
        HS2TSData.GetNumberOfBlacklistRecord <> 0 Or _
        HS2TSData.GetNumberOfInquiry <> 0 Or _
        HS2TSData.GetNumberOfWhitelistRecord <> 0

    End Function

  ''' <summary>
  ''' Send the request
  ''' </summary>
  ''' <param name="HS2Config"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Send(ByVal HS2Config As GHandShake.GConfig) As GHandShake.GResponseView

        ' Uses the shared default SocketReadTimeOut, 20000 ms unless it has been changed.
        Send = Send(HS2Config, GGlobal.SocketReadTimeOut)

    End Function

  ''' <summary>
  ''' Send the request
  ''' </summary>
  ''' <param name="HS2Config"></param>
  ''' <param name="receiveTimeout">Receive timeout value in ms</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Send(ByVal HS2Config As GHandShake.GConfig, ByVal receiveTimeout As Integer) As GHandShake.GResponseView

      ' A timeout of zero or less falls back to the shared default, so no caller can ask for an
      ' unbounded wait.
      If (receiveTimeout <= 0) Then
         receiveTimeout = GGlobal.SocketReadTimeOut
      End If

        Dim Response As GResponseView
        ' The measured time covers only the transport call, including the folder polling, and not
        ' the error inspection below.
        Dim sw As Stopwatch = New Stopwatch()
        sw.Start()

        ' Only the Directory type uses files. Every other value, including Socket, takes the
        ' socket path.
        If HS2Config.HS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTDirectory Then

         Response = SendByFile(HS2Config, receiveTimeout)

        Else

            Response = SendBySocket(HS2Config, receiveTimeout)
        End If
        sw.Stop()
        ' Both transport paths always return a new GResponseView, so Response is never Nothing
        ' here.
        Response.ElapsedMilliSeconds = sw.ElapsedMilliseconds
        ' S'il n'y a que des erreur dans la réponse et qu'elles sont récupérables
        ' alors on ne traite pas la requete comme une erreur
        If Response.Status = GResponseView.StatusEnum.Success Then
            ' Only Success responses are inspected, so transmission errors pass through unchanged.
            ' Only the first entry of ErrorsOnly decides the outcome.
            If Response.HSHAnswer.ErrorsOnly.Length > 0 Then
                Dim currentError As GError = Response.HSHAnswer.ErrorsOnly(0)

                ' Tolérance seulement pour les INQ
                If HS2TSData.IsInquiry And currentError.Number = GGlobal.EACHS2ErrorNumber.EACHS2ENEUnknownTicket Then

                Else
                    ' Pas retourné une erreur , mais un warning dans la response pour permettre une convertion sans erreur de nos classe Net 
                    Response.Status = GResponseView.StatusEnum.ErrorsInResponse
                    ' The new error is warning level and carries the server's description, its
                    ' number and the raw response text.
                    Response.GBError = New GBasic.GError()
                    Response.GBError.InitWithString(currentError.Description, GBasic.GDeclaration.EErrorLevel.ELWarning, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name,
                                   Response.StrResponse, "", currentError.Number, "")

                End If

            End If

        End If

        Return Response

    End Function

    ''' <summary>
    ''' Send the request with options
    ''' </summary>
    ''' <param name="HS2Config">Config</param>
    ''' <param name="receiveTimeout">Receive timeout value in ms</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendByFile(ByVal HS2Config As GHandShake.GConfig, ByVal receiveTimeout As Integer) As GHandShake.GResponseView

        ' The status starts as TransmissionError. Every early return keeps it, and only the final
        ' step sets Success.
        Dim Response As New GResponseView

        Response.Status = GResponseView.StatusEnum.TransmissionError

        Dim dir As New GBasic.GDirectory
        dir.Root = HS2Config.HS2Directory.Value

        ' On an unreachable folder, the shared GB.Error is returned as the cause.
        If Not dir.IsAccessible Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If

        Dim rootNode As GBasic.GBXMLNode

        rootNode = HS2TSData.ConvertToXMLNode
        Response.StrSend = rootNode.ConvertToXMLString

        Dim filename As String
        ' The base name has no extension, for example "Import--12-" followed by the
        ' yyyy-MM-dd-HH-mm-ss timestamp and a new Guid, so two requests with the same Id in the same
        ' second get their own names.
        filename = IO.Path.Combine(HS2Config.HS2Directory.Value, "Import--" & HS2TSData.Header.Id.ToString & "-" & Now().ToString("yyyy-MM-dd-HH-mm-ss") & "-" & Guid.NewGuid().ToString("N"))

        ' Export vers ".g7" d'abord
        If Not rootNode.Save(filename & ".g7") Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If
        ' The rename makes the .txt name appear only after the whole file has been written.
        Rename(filename & ".g7", filename & ".txt")

        Dim AnswerRootNode As New GBasic.GBXMLNode
        ' The answer is expected under the same base name with the .err extension.
        If Not Me.WaitForAnswerFile(filename, AnswerRootNode, receiveTimeout) Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If

        Dim reponseHSHData As New GHSHData
        If Not reponseHSHData.ConvertFromXMLNode(AnswerRootNode) Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If

        ' Réponse
        Response.StrResponse = AnswerRootNode.ConvertToXMLString
        Response.HSHAnswer = reponseHSHData

        ' Both files are deleted only on this success path. Every earlier return leaves the
        ' request file and any answer file in the folder.
        Dim file As New GBasic.GBasicFile

        ' Effacement du fichier réponse
        file.Path = filename & ".err"
        If file.IsAccessible() Then
            file.Delete()
        End If

        ' Effacement du fichier de requête
        file.Path = filename & ".txt"
        If file.IsAccessible() Then
            file.Delete()
        End If

        Response.Status = GResponseView.StatusEnum.Success
        Return Response

    End Function

    ''' <summary>
    ''' Polls the folder for the .err answer every 10 ms until the timeout, measured on the wall
    ''' clock. It returns True only when the file both appears and loads.
    ''' </summary>
    Private Function WaitForAnswerFile(ByVal filename As String, ByRef AnswerRootNode As GBasic.GBXMLNode, ByVal timeout As Integer) As Boolean

        Dim waitDateTime As Date = Now()

        Dim Continuer As Boolean = False
        ' For example, a 20000 ms timeout allows at most about 2000 checks.
        Do While Now.Subtract(waitDateTime).TotalMilliseconds < timeout

            If Dir(filename & ".err", FileAttribute.Normal) <> "" Then

                Continuer = True
                Exit Do

            End If

            Threading.Thread.Sleep(10)

        Loop

        If Continuer Then

            ' A caller may pass Nothing, and a fresh node is then created and handed back through
            ' ByRef.
            If AnswerRootNode Is Nothing Then
                AnswerRootNode = New GBasic.GBXMLNode
            End If

            Continuer = AnswerRootNode.Load(filename & ".err")

        End If

        ' Renvoie le token de successfull
        Return Continuer

    End Function

    ''' <summary>
    ''' Unlike the folder path, StrResponse is already filled by the socket call, so it holds the
    ''' raw text even when parsing fails afterwards. On a socket failure, GBError is filled by
    ''' SendAndReceive.
    ''' </summary>
    Private Function SendBySocket(ByVal HS2Config As GHandShake.GConfig, ByVal receiveTimeout As Integer) As GHandShake.GResponseView

        Dim Response As New GResponseView

        Response.Status = GResponseView.StatusEnum.TransmissionError

        Dim rootNode As GBasic.GBXMLNode
        rootNode = HS2TSData.ConvertToXMLNode
        Response.StrSend = rootNode.ConvertToXMLString

        Dim socket As New GSocket

        If socket.SendAndReceive(HS2Config.HS2ServerName.Value, HS2Config.HS2ServerPort,
                                 Response.StrSend, Response.StrResponse, Response.GBError, receiveTimeout) = False Then
            Return Response
        End If

        Dim AnswerRootNode As New GBasic.GBXMLNode

        If Not AnswerRootNode.ConvertFromXMLString(Response.StrResponse) Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If

        Dim reponseHSHData As New GHSHData

        If Not reponseHSHData.ConvertFromXMLNode(AnswerRootNode) Then
            Response.GBError = GHS2Dec.GBasicGBGlobal_definst.GB.Error
            Return Response
        End If

        Response.HSHAnswer = reponseHSHData

        Response.Status = GResponseView.StatusEnum.Success

        Return Response

    End Function

    ''' <summary>
    ''' Test the connection
    ''' </summary>
    ''' <param name="HS2Config"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("GRequest.Test is obsolete: use GGlobal.IsAlive instead")>
    Public Shared Function Test(ByVal HS2Config As GHandShake.GConfig) As GHandShake.GResponseView

        ' Sends a request with only a header and frame number 0. NeedToSend would report False for
        ' it.
        Dim request As New GRequest(HS2Config.HS2IssuerID, HS2Config.HS2ReceiverID)
        Return request.Send(HS2Config)

    End Function

    ''' <summary>
    ''' Writes the serialized request as text. An exception is recorded as a warning in the shared
    ''' GB.Error and returns False; it is never rethrown.
    ''' </summary>
    Public Function Save(ByVal filename As String) As Boolean

        Dim TSData As String

        ' Sauvegarde l'objet
        TSData = HS2TSData.ConvertToXMLNode.ConvertToXMLString

        Try
            System.IO.File.WriteAllText(filename, TSData)
        Catch ex As Exception
            GHS2Dec.GBasicGBGlobal_definst.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ELWarning, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, filename, "", 0, "")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns Nothing on any failure. A read exception is swallowed without setting GB.Error.
    ''' </summary>
    Public Shared Function Load(ByVal filename As String) As GHandShake.GRequest

        Dim request As New GRequest

        If request.LoadFromFile(filename) = False Then
            Return Nothing
        End If

        Return request

    End Function

    Private Function LoadFromFile(ByVal filename As String) As Boolean

        Dim TSData As String = Nothing

        Try
            TSData = System.IO.File.ReadAllText(filename)
        Catch ex As Exception
            Return False
        End Try

        Dim XMLTSData As New GBasic.GBXMLNode

        If XMLTSData.ConvertFromXMLString(TSData) = False Then
            Return False
        End If

        ' HS2TSData was already created by the field initializer and is filled here from the file.
        If HS2TSData.ConvertFromXMLNode(XMLTSData) = False Then
            Return False
        End If

        Return True

    End Function

End Class
