' Frames either a string or a keep-alive probe into a binary telegram, sends it over a fresh TCP
' connection and reads back one framed answer. PrepareSend builds a 12-byte big-endian header and
' appends the payload; SendAndReceive_ connects, writes, then reads the answer header and body in
' a loop. SendAndReceive decodes the body as UTF-16 text, while IsAlive only reports whether a
' well-formed answer came back. Every failure becomes a GError through TreatSocketError.
Option Explicit On
Option Strict On

Imports GBasic


Public Class GSocket
    Private Const MAGIC_WORD As Short = 4098S

    '
    ' Prepare string for sending
    '  strSend -> MagicWord (2 byte Short)
    '  + TelegramID (4 byte)
    '  + Command (2 byte Short)
    '  + Length (4 byte int)
    '  + telegram data (Unicode 2byte/char)

    ' IMPORTANT: EACH JAVA SOCKET DATA IS WRITTEN IN REVERSE ORDER...
    Private Shared TelegramID As Integer

    Private Function PrepareSend(ByVal KeepAlive As Boolean, ByVal strSend As String) As Byte()
        Dim tResult() As Byte
        Dim bCommand As Short
        Dim tData() As Byte

        ' A keep-alive uses command 0 and the nine ASCII bytes of KEEPALIVE, giving a 21-byte
        ' telegram; ordinary data uses command 1 and two bytes per character, so "AB" gives 4
        ' payload bytes and a 16-byte telegram.
        If KeepAlive Then
            bCommand = 0
            tData = System.Text.Encoding.ASCII.GetBytes("KEEPALIVE")
        Else
            bCommand = 1
            tData = System.Text.Encoding.Unicode.GetBytes(strSend)
        End If

        ' Room for the 12-byte header plus the payload; ReDim takes the upper bound, hence the
        ' minus one.
        ReDim tResult(tData.Length + 12 - 1)

        ' Telegram id
        TelegramID = TelegramID + 1
        ' Keeps the id within 28 bits: after 268435455 the next telegram is numbered 1 again,
        ' never 0.
        If TelegramID > 268435455 Then
            TelegramID = 1
        End If

        ' Header layout: magic word at 0, telegram id at 2, command at 6, payload length in bytes
        ' at 8, each written most significant byte first, so 4098 goes out as bytes 16 and 2.
        SetInt16(tResult, 0, MAGIC_WORD)
        SetInt32(tResult, 2, TelegramID)
        SetInt16(tResult, 6, bCommand)
        SetInt32(tResult, 8, tData.Length)

        Array.Copy(tData, 0, tResult, 12, tData.Length)

        Return tResult
    End Function

    Public Function SendAndReceive(ByVal ServerName As String, ByVal ServerPort As Integer, ByVal strSend As String, ByRef strReceive As String, ByRef GBErr As GBasic.GError, ByVal receiveTimeout As Integer) As Boolean
        Dim tSend() As Byte = PrepareSend(False, strSend)
        Dim tAnswer() As Byte = Nothing
        ' On failure strReceive keeps whatever the caller passed in and GBErr holds the reason.
        SendAndReceive = SendAndReceive_(ServerName, ServerPort, tSend, tAnswer, GBErr, receiveTimeout)
        If SendAndReceive Then
            strReceive = System.Text.Encoding.Unicode.GetString(tAnswer)
        End If
    End Function

    Public Function IsAlive(ByVal ServerName As String, ByVal ServerPort As Integer, ByRef GBErr As GBasic.GError, ByVal receiveTimeout As Integer) As Boolean
        ' The answer body is still read so the exchange completes, then discarded.
        Dim tSend() As Byte = PrepareSend(True, Nothing)
        Dim tAnswer() As Byte = Nothing
        IsAlive = SendAndReceive_(ServerName, ServerPort, tSend, tAnswer, GBErr, receiveTimeout)
    End Function

    ''' <summary>
    ''' Opens a new connection per call and closes it on both exit paths. Returns True only when an
    ''' answer with the expected magic word, a non-negative length and that many body bytes has been
    ''' read into tAnswer.
    ''' </summary>
    Private Function SendAndReceive_(ByVal ServerName As String, ByVal ServerPort As Integer, ByVal tSend() As Byte, ByRef tAnswer() As Byte, ByRef GBErr As GBasic.GError, ByVal receiveTimeout As Integer) As Boolean
        Dim tcpClient As New System.Net.Sockets.TcpClient()
        Dim netstream As System.Net.Sockets.NetworkStream
        Dim tAnswerHeader() As Byte
        Dim iReadAnswerHeaderIndex As Integer
        Dim iReadAnswerIndex As Integer
        Dim iAnswerLen As Integer
        Dim bAnswerHeaderOk As Boolean

        tcpClient.SendBufferSize = 32768
        tcpClient.ReceiveBufferSize = 32768
        tcpClient.SendTimeout = GGlobal.SocketSendTimeOut
        ' The timeout applies to each Read separately, not to the whole answer, so a slow but
        ' steady server can take longer in total.
        tcpClient.ReceiveTimeout = receiveTimeout

        Try
            tcpClient.Connect(ServerName, ServerPort)
        Catch ex As Exception
            GBErr = TreatSocketError(ex, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket connection error", ServerName & " " & ServerPort.ToString())
            GoTo Exit_error
        End Try
        netstream = tcpClient.GetStream()

        Try
            netstream.Write(tSend, 0, tSend.Length)
        Catch ex As Exception
            GBErr = TreatSocketError(ex, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket write error")
            GoTo Exit_error
        End Try

        ' INPUT
        ReDim tAnswerHeader(11)
        iReadAnswerHeaderIndex = 0
        iReadAnswerIndex = 0
        iAnswerLen = 0
        bAnswerHeaderOk = False
        tAnswer = Nothing


        ' Timing starts after the request is written, so the logged figure covers only waiting for
        ' and reading the answer.
        Dim start As Date = Now()

        Do
            If Not bAnswerHeaderOk Then
                Dim iReadCount As Integer
                Try
                    ' A Read may return fewer bytes than asked for, so the header is accumulated
                    ' across iterations until all 12 bytes are in.
                    iReadCount = netstream.Read(tAnswerHeader, iReadAnswerHeaderIndex, tAnswerHeader.Length - iReadAnswerHeaderIndex)
                Catch ex As Exception
                    GBErr = TreatSocketError(ex, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (header)")
                    GoTo Exit_error
                End Try
                If iReadCount = 0 Then
                    GBErr = TreatSocketError(Nothing, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (connection closed)")
                    GoTo Exit_error
                End If
                iReadAnswerHeaderIndex = iReadAnswerHeaderIndex + iReadCount
                If iReadAnswerHeaderIndex = tAnswerHeader.Length Then
                    ' Header is complete, now I know the length of the data
                    If GetInt16(tAnswerHeader, 0) <> MAGIC_WORD Then
                        ' Here I don't know the length of the answer, I can't read any more data 
                        GBErr = TreatSocketError(Nothing, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (magic word)")
                        GoTo Exit_error
                    End If
                    ' Only the magic word and the length are checked; the telegram id and command
                    ' in the answer are not compared with the request.
                    iAnswerLen = GetInt32(tAnswerHeader, 8)
                    If iAnswerLen < 0 Then
                        GBErr = TreatSocketError(Nothing, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (length)")
                        GoTo Exit_error
                    End If
                    ' The buffer grows with the data actually received
                    ReDim tAnswer(Math.Min(iAnswerLen, tcpClient.ReceiveBufferSize) - 1)
                    bAnswerHeaderOk = True
                End If
            End If
            If bAnswerHeaderOk Then
                ' Read the data
                Dim iReadCount As Integer
                ' When the buffer is full but data remains, it doubles without passing the
                ' announced length: for 100000 bytes it goes 32768, 65536, then 100000. Long
                ' arithmetic keeps the doubling from overflowing.
                If iReadAnswerIndex = tAnswer.Length AndAlso iReadAnswerIndex < iAnswerLen Then
                    Dim iNewLen As Integer = CInt(Math.Min(CLng(iAnswerLen), CLng(tAnswer.Length) * 2))
                    Array.Resize(tAnswer, iNewLen)
                End If
                Try
                    iReadCount = netstream.Read(tAnswer, iReadAnswerIndex, tAnswer.Length - iReadAnswerIndex)
                Catch ex As Exception
                    GBErr = TreatSocketError(ex, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (data)")
                    GoTo Exit_error
                End Try
                ' Zero bytes before the announced length is reached means the peer closed early.
                If iReadCount = 0 AndAlso iReadAnswerIndex < iAnswerLen Then
                    GBErr = TreatSocketError(Nothing, System.Reflection.MethodBase.GetCurrentMethod().Name, "Socket read error (connection closed)")
                    GoTo Exit_error
                End If
                iReadAnswerIndex = iReadAnswerIndex + iReadCount
            End If
        Loop Until bAnswerHeaderOk And iReadAnswerIndex >= iAnswerLen

        tcpClient.Close()

        ' When the global switch is on, the log file is opened, written and closed for every
        ' exchange.
        If GGlobal.bLogSocketTime Then
            Dim oLog As New GBasic.GLogFile()
            oLog.Init("GHandshakeSocket.log")
            oLog.Log(String.Format("SocketRead: {0,5:0} ms", Now.Subtract(start).TotalMilliseconds), True, True)
            oLog.CloseLog()
        End If

        Return True

        ' ERROR
Exit_error:
        ' Close errors are ignored so GBErr keeps the original failure.
        Try
            tcpClient.Close()
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a Major GError naming this class and the method. A SocketException, raised directly
    ''' or wrapped as the inner exception of a stream error such as a read timeout, supplies message
    ''' and error code; other exceptions give only their message, and Nothing (protocol errors)
    ''' leaves details empty and code 0. The type test is exact, so SocketException subclasses count
    ''' as other exceptions.
    ''' </summary>
    Private Function TreatSocketError(ByVal ex As Exception, ByVal MethodName As String, ByVal msg As String, Optional ByVal info As String = Nothing) As GBasic.GError
        Dim details As String = ""
        Dim errorCode As Integer = 0

        Dim sockEx As System.Net.Sockets.SocketException = Nothing
        If ex IsNot Nothing Then
            If ex.GetType = GetType(System.Net.Sockets.SocketException) Then
                sockEx = CType(ex, System.Net.Sockets.SocketException)
            ElseIf ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType = GetType(System.Net.Sockets.SocketException) Then
                ' For example if I set a timeout...
                sockEx = CType(ex.InnerException, System.Net.Sockets.SocketException)
            End If
            If sockEx Is Nothing Then
                details = ex.Message
            Else
                details = sockEx.Message
                errorCode = sockEx.ErrorCode
            End If
        End If

        Dim err As New GBasic.GError()
        err.InitWithString(msg, GDeclaration.EErrorLevel.Major, Me.GetType.Name, MethodName, info, details, errorCode, "")
        Return err
    End Function

#Region "Sockets conversion"
    ' Each Window socket data is written in reverse order...
    Private Sub Swap4(ByVal arr() As Byte)
        ' Reverses four bytes in place, so 1,2,3,4 becomes 4,3,2,1.
        Dim bSwap As Byte = arr(0)
        arr(0) = arr(3)
        arr(3) = bSwap
        bSwap = arr(1)
        arr(1) = arr(2)
        arr(2) = bSwap
    End Sub

    Private Sub Swap2(ByVal arr() As Byte)
        Dim bSwap As Byte = arr(0)
        arr(0) = arr(1)
        arr(1) = bSwap
    End Sub

    ''' <summary>
    ''' Copies the two bytes out first so the caller's array is not reordered; on a big-endian host
    ''' no swap is needed.
    ''' </summary>
    Private Function GetInt16(ByVal arr() As Byte, ByVal index As Integer) As Short
        Dim t(0 To 1) As Byte
        Array.Copy(arr, index, t, 0, 2)
        If BitConverter.IsLittleEndian Then Swap2(t)
        Return BitConverter.ToInt16(t, 0)
    End Function

    Private Function GetInt32(ByVal arr() As Byte, ByVal index As Integer) As Integer
        Dim t(0 To 3) As Byte
        Array.Copy(arr, index, t, 0, 4)
        If BitConverter.IsLittleEndian Then Swap4(t)
        Return BitConverter.ToInt32(t, 0)
    End Function

    Private Sub SetInt16(ByVal arr() As Byte, ByVal index As Integer, ByVal value As Short)
        Dim t() As Byte = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Swap2(t)
        Array.Copy(t, 0, arr, index, 2)
    End Sub

    Private Sub SetInt32(ByVal arr() As Byte, ByVal index As Integer, ByVal value As Integer)
        Dim t() As Byte = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Swap4(t)
        Array.Copy(t, 0, arr, index, 4)
    End Sub

#End Region

End Class
