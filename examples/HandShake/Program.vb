' Example host of the handshake library: builds requests, sends them to the handshake stand-in by
' socket or through the exchange folder, and prints each answer.
'
'   HandShakeExample.exe --socket <host>:<port> <input file>
'   HandShakeExample.exe --folder <exchange folder> <input file>
'   HandShakeExample.exe --socket <host>:<port> <kind> <serial number> [UPID ...]
'
' One request per input line: <kind> <serial number "chip-serial"> [UPID ...]; kind is whitelist
' (insert a whitelist record with one permission per UPID), permissions or usage (an inquiry).
' Empty lines and lines starting with # are skipped.
Imports GHandShake

Module Program

    Function Main(args() As String) As Integer
        ' Fewer than three arguments or an unknown mode prints the usage and exits with code 2.
        If args.Length < 3 OrElse (args(0) <> "--socket" AndAlso args(0) <> "--folder") Then
            Console.Error.WriteLine("usage: HandShakeExample (--socket host:port | --folder dir) (<input file> | <kind> <serial number> [UPID ...])")
            Return 2
        End If

        ' The local path is set before GGHandShake.Init, so Init runs against the executable's
        ' folder.
        GBasic.GBGlobal.GB.GLocalPath = AppDomain.CurrentDomain.BaseDirectory
        GGHandShake.Init()

        ' Issuer 1 and receiver 2 are fixed here and copied into each request's header by
        ' MakeRequest.
        Dim config As New GConfig With {.HS2IssuerID = 1, .HS2ReceiverID = 2}
        If args(0) = "--socket" Then
            config.HS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTSocket
            ' The address is split at colons: "host:5000" gives server "host" and port 5000.
            ' Without a port, indexing element 1 throws.
            config.HS2ServerName.Value = args(1).Split(":"c)(0)
            config.HS2ServerPort = CInt(args(1).Split(":"c)(1))
        Else
            config.HS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTDirectory
            config.HS2Directory.Value = args(1)
        End If

        Dim lines As IEnumerable(Of String)
        ' A third argument is read as an input file only when it is the last argument and names an
        ' existing file. Otherwise all arguments from the third onward are joined into one line,
        ' e.g. "whitelist 12-34 A B".
        If args.Length = 3 AndAlso IO.File.Exists(args(2)) Then
            lines = IO.File.ReadAllLines(args(2))
        Else
            lines = {String.Join(" ", args, 2, args.Length - 2)}
        End If

        Dim failed As Boolean = False
        For Each line In lines
            Dim words = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length < 2 OrElse words(0).StartsWith("#") Then Continue For
            Console.WriteLine("> " & line.Trim())
            Dim request = MakeRequest(config, words)
            If request Is Nothing Then
                Console.WriteLine("  unknown kind: " & words(0))
                failed = True
                Continue For
            End If
            ' Not binds tighter than Or, so this ORs a failed answer into failed; once set, failed
            ' stays True and Main returns 1.
            failed = Not PrintAnswer(request.Send(config)) Or failed
        Next
        Return If(failed, 1, 0)
    End Function

    Private Function MakeRequest(config As GConfig, words() As String) As GRequest
        Dim request As New GRequest(config.HS2IssuerID, config.HS2ReceiverID)
        Dim serialNumber = words(1)
        Select Case words(0).ToLowerInvariant()
            Case "whitelist"
                Dim record As New GWhiteListRecord
                record.Action = GGlobal.EACHS2Action.EACHS2AInsert
                record.SetCodingAndUTID(serialNumber)
                ' Every word after the serial number becomes one permission UPId; with none, the
                ' record is sent without permissions.
                For Each upid In words.Skip(2)
                    record.AddPermission(New GPermission With {.UPId = upid})
                Next
                request.AddWhitelistRecord(record)
            Case "permissions"
                ' Both inquiry kinds derive coding and UTID from the serial number, in the same
                ' way SetCodingAndUTID does for a whitelist record.
                request.AddInquiryPermissions(GGlobal.MakeCoding(serialNumber), GGlobal.MakeUTID(serialNumber))
            Case "usage"
                request.AddInquiryTicketUsage(GGlobal.MakeCoding(serialNumber), GGlobal.MakeUTID(serialNumber))
            Case Else
                Return Nothing
        End Select
        Console.WriteLine("  request: " & request.ToString())
        Return request
    End Function

    ''' <summary>Prints status, errors and the permissions found; False unless the status is Success.</summary>
    Private Function PrintAnswer(response As GResponseView) As Boolean
        Console.WriteLine($"  status: {response.Status} ({response.ElapsedMilliSeconds} ms)")
        If response.GBError IsNot Nothing Then Console.WriteLine("  failure: " & response.GBError.ToString())
        ' With no parsed answer only the status and any failure are printed, and the line counts
        ' as failed.
        If response.HSHAnswer Is Nothing Then Return False
        For Each anError In response.HSHAnswer.Errors
            Console.WriteLine($"  error {CInt(anError.Number)} ({anError.TType}): {anError.Description}")
        Next
        Dim inquiry = response.HSHAnswer.GetFirstInquiry()
        While inquiry IsNot Nothing
            Dim ticket = inquiry.GetFirstTicket()
            While ticket IsNot Nothing
                Dim upids As New List(Of String)
                Dim permission = ticket.GetFirstPermission()
                While permission IsNot Nothing
                    upids.Add(permission.UPId & If(permission.IsBlocked, " (blocked)", ""))
                    permission = ticket.GetNextPermission()
                End While
                Console.WriteLine($"  ticket {ticket.UTID} ({ticket.DataCarrierStatus}): permissions {String.Join(", ", upids)}")
                ticket = inquiry.GetNextTicket()
            End While
            inquiry = response.HSHAnswer.GetNextInquiry()
        End While
        ' Errors listed in the answer do not by themselves cause a failure; only the response
        ' status decides.
        Return response.Status = GResponseView.StatusEnum.Success
    End Function

End Module
