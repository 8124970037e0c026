' Sends one email by speaking SMTP directly over a TcpClient connection. Callers fill the
' properties and the recipient and attachment lists, then call Send, which runs the dialogue in
' order: greeting, HELO, MAIL FROM, RCPT TO for each list, DATA, headers and body, and QUIT. Send
' checks the three-digit code of each reply. Every command goes out through SendMessage and every
' reply comes back through GetResponse, which waits up to Timeout seconds while keeping the
' Windows Forms message loop running. Progress and problems surface through OnStatusChange,
' OnResponse and OnError, and Send returns the SMTPErrors code of the first failure, or NoError.
' Addresses a server refuses with 550 are removed from the object's own lists, so later sends no
' longer include them.
Namespace SYVOLIO

Public Class SMTP

    Private mvarServer As String
    Private mvarPort As Integer

    ''' <summary>
    ''' The three recipient lists are created in the constructor and are the same objects Send
    ''' prunes of refused addresses, so any reference a caller holds sees the removals.
    ''' </summary>
    Private mvarRecipients As Recipients
    Private mvarCCRecipients As Recipients
    Private mvarBCCRecipients As Recipients
    ''' <summary>
    ''' Holds file paths only; each file is opened and base64-encoded while Send builds the body, so
    ''' a file that is unreadable at that moment stops the send.
    ''' </summary>
    Private mvarAttachments As Attachments

    Private mvarFrom As String
    ''' <summary>
    ''' Optional display name; when it is empty, the From header carries only the address.
    ''' </summary>
    Private mvarFromName As String

    ''' <summary>
    ''' Seconds GetResponse waits for one whole reply; 30 unless changed.
    ''' </summary>
    Private mvarTimeOut As Integer


    Private mvarSubject As String
    Private mvarMessageText As String

    ''' <summary>
    ''' When non-empty, the HTML body is sent and MessageText is ignored.
    ''' </summary>
    Private mvarMessageHTML As String

    ''' <summary>
    ''' Raised once for each complete server reply, which may span several lines.
    ''' </summary>
    Public Event OnResponse(ByVal strResponse As String)
    ''' <summary>
    ''' Raised before most failing returns; when a write or an attachment read fails, the helper
    ''' that failed raises it, and Send does not raise it again.
    ''' </summary>
    Public Event OnError(ByVal strErrorMsg As String, ByVal e As SMTPErrors)
    ''' <summary>
    ''' On a successful send this fires for Connect, TO, CC, BCC and StartMessage, then a
    ''' StartFileEncode and EndFileEncode pair per attachment, then EndMessage and Close, in that
    ''' order.
    ''' </summary>
    Public Event OnStatusChange(ByVal s As SMTPStatus)

    ''' <summary>
    ''' Send's result codes; NoError is 0, the enum's default value, which SendToRecipients also
    ''' returns when its loop runs to the end.
    ''' </summary>
    Public Enum SMTPErrors
        NoError = 0
        ErrorTimeOut = 1
        ErrorSendMessage = 2
        ErrorGetResponse = 3
        ErrorInvalidResponse = 4
        ErrorRecipientNotFound = 5
        ErrorNoRecipients = 6
        ErrorConnect = 7
        ErrorReadingAttachment = 8
    End Enum
    Public Enum SMTPStatus
        StatusConnect = 0
        StatusTORecipients = 1
        StatusCCRecipients = 2
        StatusBCCRecipients = 3
        StatusStartMessage = 4
        StatusEndMessage = 5
        StatusStartFileEncode = 6
        StatusEndFileEncode = 7
        StatusClose = 8
    End Enum

    Public Property MessageText() As String
        Get
            Return mvarMessageText
        End Get
        Set(ByVal Value As String)
            mvarMessageText = Value
        End Set
    End Property
    Public Property MessageHTML() As String
        Get
            Return mvarMessageHTML
        End Get
        Set(ByVal Value As String)
            mvarMessageHTML = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return mvarSubject
        End Get
        Set(ByVal Value As String)
            mvarSubject = Value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return mvarTimeOut
        End Get
        Set(ByVal Value As Integer)
            mvarTimeOut = Value
        End Set
    End Property

    Public Property From() As String
        Get
            Return mvarFrom
        End Get
        Set(ByVal Value As String)
            mvarFrom = Value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return mvarFromName
        End Get
        Set(ByVal Value As String)
            mvarFromName = Value
        End Set
    End Property

    Public Property ToRecipients() As Recipients
        Get
            Return mvarRecipients
        End Get
        Set(ByVal Value As Recipients)
            mvarRecipients = Value
        End Set
    End Property

    ''' <summary>
    ''' Each address added here gets its own RCPT TO in Send and, if accepted, appears in the TO
    ''' header.
    ''' </summary>
    Public Sub AddRecipient(ByVal ToAddress As String, ByVal ToName As String)
        Dim NewRecip As Recipient = New Recipient(ToAddress, ToName)
        mvarRecipients.AddRecipient(NewRecip)
    End Sub

    Public Sub RemoveRecipient(ByVal Recip As Recipient)
        mvarRecipients.RemoveRecipient(Recip)
    End Sub

    Public Property CCRecipients() As Recipients
        Get
            Return mvarCCRecipients
        End Get
        Set(ByVal Value As Recipients)
            mvarCCRecipients = Value
        End Set
    End Property

    Public Sub AddCCRecipient(ByVal ToAddress As String, ByVal ToName As String)
        Dim NewRecip As Recipient = New Recipient(ToAddress, ToName)
        mvarCCRecipients.AddRecipient(NewRecip)
    End Sub

    Public Sub RemoveCCRecipient(ByVal Recip As Recipient)
        mvarCCRecipients.RemoveRecipient(Recip)
    End Sub

    Public Property Attachments() As Attachments
        Get
            Return mvarAttachments
        End Get
        Set(ByVal Value As Attachments)
            mvarAttachments = Value
        End Set
    End Property

    ''' <summary>
    ''' BCC addresses receive an RCPT TO but appear in no header, so the other recipients do not see
    ''' them.
    ''' </summary>
    Public Property BCCRecipients() As Recipients
        Get
            Return mvarBCCRecipients
        End Get
        Set(ByVal Value As Recipients)
            mvarBCCRecipients = Value
        End Set
    End Property

    Public Sub AddBCCRecipient(ByVal ToAddress As String, ByVal ToName As String)
        Dim NewRecip As Recipient = New Recipient(ToAddress, ToName)
        mvarBCCRecipients.AddRecipient(NewRecip)
    End Sub

    Public Sub RemoveBCCRecipient(ByVal Recip As Recipient)
        mvarBCCRecipients.RemoveRecipient(Recip)
    End Sub

    ''' <summary>
    ''' Only the path is stored; Send opens the file later and uses its name without folders as the
    ''' attachment name.
    ''' </summary>
    Public Sub AddAttachment(ByVal FileName As String)
        mvarAttachments.AddAttachment(FileName)
    End Sub

    Public Sub RemoveAttachment(ByVal FileName As String)
        mvarAttachments.RemoveAttachment(FileName)
    End Sub

    Public Property Server() As String
        Get
            Return mvarServer
        End Get
        Set(ByVal Value As String)
            mvarServer = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return mvarPort
        End Get
        Set(ByVal Value As Integer)
            mvarPort = Value
        End Set
    End Property


    ''' <summary>
    ''' The lists start empty and the port is 25. Server starts empty and has to be set before Send.
    ''' </summary>
    Public Sub New()
        Me.mvarRecipients = New Recipients()
        Me.mvarCCRecipients = New Recipients()
        Me.mvarBCCRecipients = New Recipients()
        Me.mvarAttachments = New Attachments()

        Me.mvarServer = ""
        Me.mvarTimeOut = 30
        Me.mvarPort = 25
        Me.mvarMessageText = ""
        Me.mvarMessageHTML = ""
    End Sub
    ''' <summary>
    ''' Runs the whole SMTP dialogue on one connection, from greeting to QUIT. Each step sends a
    ''' line, reads the reply and compares its first three characters with the expected code. On a
    ''' mismatch or a helper failure, it closes the stream and the client and returns that step's
    ''' code, so no step runs after the first failure. Assigning to Send and then calling Exit
    ''' Function returns the same value as Return.
    ''' </summary>
    Public Function Send() As SMTPErrors
        Dim threc As Recipient
        Dim tcpClient As Net.Sockets.TcpClient
        Dim nwStream As Net.Sockets.NetworkStream
        Dim strOut As String
        Dim strIn As String = String.Empty
        Dim ReturnVal As SMTPErrors

        Try
            ' This constructor resolves the host and connects at once, so name lookup and
            ' connection failures both land in this catch.
            tcpClient = New Net.Sockets.TcpClient(Me.mvarServer, Me.mvarPort)
        Catch e As Exception
            RaiseEvent OnError("Error Connecting To " & mvarServer, SMTPErrors.ErrorConnect)
            Return SMTPErrors.ErrorConnect
        End Try

        Try
            nwStream = tcpClient.GetStream()
        Catch e As Exception
            tcpClient.Close()
            RaiseEvent OnError("Error Connecting To " & mvarServer, SMTPErrors.ErrorConnect)
            Return SMTPErrors.ErrorConnect
        End Try

        'Get Connection String

        ReturnVal = GetResponse(strIn, nwStream)


        ' The server speaks first: its greeting has to start with 220 before any command is sent.
        If ReturnVal = SMTPErrors.NoError Then
            If strIn.Substring(0, 3) <> "220" Then
                RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                Send = SMTPErrors.ErrorInvalidResponse
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        RaiseEvent OnStatusChange(SMTPStatus.StatusConnect)

        strOut = "HELO " & Me.mvarServer & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal = SMTPErrors.NoError Then
            ReturnVal = GetResponse(strIn, nwStream)
            If ReturnVal = SMTPErrors.NoError Then
                If strIn.Substring(0, 3) <> "250" Then
                    RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                    Send = SMTPErrors.ErrorInvalidResponse
                    nwStream.Close()
                    tcpClient.Close()
                    Exit Function
                End If
            Else
                Send = ReturnVal
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If


        ' Removing CR and LF keeps a sender value from ending the command early and starting
        ' another one.
        strOut = "MAIL FROM:<" & StripLineBreaks(Me.mvarFrom) & ">" & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal = SMTPErrors.NoError Then
            ReturnVal = GetResponse(strIn, nwStream)
            If ReturnVal = SMTPErrors.NoError Then
                If strIn.Substring(0, 3) <> "250" Then
                    RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                    Send = SMTPErrors.ErrorInvalidResponse
                    nwStream.Close()
                    tcpClient.Close()
                    Exit Function
                End If
            Else
                Send = ReturnVal
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        RaiseEvent OnStatusChange(SMTPStatus.StatusTORecipients)

        ' Sends one RCPT TO per To address and drops the addresses refused with 550 from
        ' mvarRecipients itself.
        ReturnVal = SendToRecipients(mvarRecipients, nwStream)

        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' The count is taken after the pruning above, so an empty To list and one whose every
        ' address was refused both end here. For example, two To addresses both answered with 550
        ' leave Count at 0. CC and BCC addresses do not count toward this check.
        If Me.mvarRecipients.Count = 0 Then
            RaiseEvent OnError("No Recipients", SMTPErrors.ErrorNoRecipients)
            Send = SMTPErrors.ErrorNoRecipients
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If


        RaiseEvent OnStatusChange(SMTPStatus.StatusCCRecipients)

        ReturnVal = SendToRecipients(mvarCCRecipients, nwStream)

        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        RaiseEvent OnStatusChange(SMTPStatus.StatusBCCRecipients)
        ReturnVal = SendToRecipients(mvarBCCRecipients, nwStream)

        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        RaiseEvent OnStatusChange(SMTPStatus.StatusStartMessage)

        strOut = "DATA" & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal = SMTPErrors.NoError Then
            ReturnVal = GetResponse(strIn, nwStream)
            If ReturnVal = SMTPErrors.NoError Then
                ' 354 means the server now takes message lines until the terminating period line.
                If strIn.Substring(0, 3) <> "354" Then
                    RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                    Send = SMTPErrors.ErrorInvalidResponse
                    nwStream.Close()
                    tcpClient.Close()
                    Exit Function
                End If
            Else
                Send = ReturnVal
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' Headers follow DATA, each on its own line; the zone is written as +0000 because the time
        ' comes from UtcNow.
        strOut = "Date: "
        strOut = strOut & Date.UtcNow.ToString("ddd, d MMM yyyy HH:mm:ss +0000 ") + vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' These loops read the lists after SendToRecipients pruned them, so rejected addresses
        ' never appear in the To or CC headers. Each list goes into one header line, its
        ' addresses split by commas. BCC addresses get no header line, only their RCPT TO.
        strOut = ""
        For Each threc In Me.mvarRecipients
            If strOut <> "" Then strOut = strOut & ", "
            If threc.RecipientName <> "" Then
                strOut = strOut & StripLineBreaks(threc.RecipientName) & "<" & StripLineBreaks(threc.EMailAddress) & ">"
            Else
                strOut = strOut & StripLineBreaks(threc.EMailAddress)
            End If
        Next

        ' Unlike the CC header, this one needs no emptiness test, because the count check above
        ' guarantees at least one To address.
        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes("TO: " & strOut & vbCrLf), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        strOut = ""
        For Each threc In Me.mvarCCRecipients
            If strOut <> "" Then strOut = strOut & ", "
            If threc.RecipientName <> "" Then
                strOut = strOut & StripLineBreaks(threc.RecipientName) & "<" & StripLineBreaks(threc.EMailAddress) & ">"
            Else
                strOut = strOut & StripLineBreaks(threc.EMailAddress)
            End If
        Next

        ' A CC header is written only when at least one CC address survived the RCPT TO step.
        If strOut <> "" Then
            ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes("CC: " & strOut & vbCrLf), nwStream)
            If ReturnVal <> SMTPErrors.NoError Then
                Send = ReturnVal
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        End If

        ' Reply-To and From both carry mvarFrom, the same address given in MAIL FROM.
        strOut = "Reply-To: " & StripLineBreaks(Me.mvarFrom) & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        strOut = "Subject: " & StripLineBreaks(mvarSubject) & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' With a display name, the header reads Name<address>; without one, it holds just the
        ' address.
        If Me.mvarFromName <> "" Then
            strOut = "From: " & StripLineBreaks(Me.mvarFromName) & "<" & StripLineBreaks(Me.mvarFrom) & ">" & vbCrLf
        Else
            strOut = "From: " & StripLineBreaks(Me.mvarFrom) & vbCrLf
        End If

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If


        ' From here on, the rest of the message (MIME headers, body and attachments) is gathered
        ' in strOut and written in a single SendMessage call after dot-stuffing.
        strOut = ""
        ' With attachments, the message becomes multipart/mixed, and its parts are separated by
        ' lines of two hyphens followed by the boundary string.
        If Me.mvarAttachments.Count > 0 Then
            strOut = strOut & "Content-type: multipart/mixed;"
            strOut = strOut & "boundary = ""#TALTEVIO_FILE_BOUNDARY#""" & vbCrLf
        End If

        ' Without attachments, the Content-Type line below is a header of the whole message, and
        ' the blank line before the body ends the headers. With attachments, a blank line and the
        ' first boundary come first, so that Content-Type opens the first part instead.
        If Me.mvarMessageHTML <> "" Then
            strOut = strOut & "MIME-Version: 1.0" & vbCrLf
            If Me.mvarAttachments.Count > 0 Then
                strOut = strOut & vbCrLf & "--#TALTEVIO_FILE_BOUNDARY#" & vbCrLf
            End If
            strOut = strOut & "Content-Type: text/html;"
            strOut = strOut & " charset=""iso-8859-1""" & vbCrLf
            strOut = strOut & vbCrLf & Me.mvarMessageHTML & vbCrLf
        Else
            strOut = strOut & "MIME-Version: 1.0" & vbCrLf
            If Me.mvarAttachments.Count > 0 Then
                strOut = strOut & vbCrLf & "--#TALTEVIO_FILE_BOUNDARY#" & vbCrLf
            End If
            ' The text goes out as it is, in 7-bit ASCII.
            strOut = strOut & "Content-Type: text/plain; charset=us-ascii" & vbCrLf
            strOut = strOut & "Content-Transfer-Encoding: 7bit" & vbCrLf
            strOut = strOut & vbCrLf & Me.mvarMessageText & vbCrLf
        End If

        Dim strTemp As String
        Dim strEncoded As String

        ' Each attachment becomes its own part: a boundary line, headers naming the file, a blank
        ' line, then its base64 text.
        If Me.mvarAttachments.Count > 0 Then
            For Each strTemp In Me.mvarAttachments
                RaiseEvent OnStatusChange(SMTPStatus.StatusStartFileEncode)

                strOut = strOut & vbCrLf & vbCrLf & "--#TALTEVIO_FILE_BOUNDARY#" & vbCrLf
                strOut = strOut & "Content-Type: application/octet-stream; name=""" & System.IO.Path.GetFileName(strTemp.ToString) & """" & vbCrLf
                strOut = strOut & "Content-Transfer-Encoding: base64" & vbCrLf
                strOut = strOut & "Content-Disposition: attachment; filename=""" & System.IO.Path.GetFileName(strTemp.ToString) & """" & vbCrLf
                ' Nothing means the file could not be read, and ConvertToBase64 has already raised
                ' OnError. The connection closes without the final period line, so the server
                ' never receives a complete message.
                strEncoded = ConvertToBase64(strTemp)
                If strEncoded Is Nothing Then
                    Send = SMTPErrors.ErrorReadingAttachment
                    nwStream.Close()
                    tcpClient.Close()
                    Exit Function
                End If
                strOut = strOut & vbCrLf & strEncoded
                RaiseEvent OnStatusChange(SMTPStatus.StatusEndFileEncode)
            Next
            ' The closing boundary carries two trailing hyphens, which mark the end of the
            ' multipart body.
            strOut = strOut & vbCrLf & "--#TALTEVIO_FILE_BOUNDARY#--" & vbCrLf
        End If

        ' A line holding only a period ends the DATA section; the server answers it with the code
        ' checked below. Every line of the message that starts with a period gets a second one,
        ' which the server takes off, so no such line can end the section early.
        strOut = Replace(strOut, vbCrLf & ".", vbCrLf & "..")
        ' Replace only finds periods that follow a CRLF; strOut begins with a header name, so its
        ' first line never starts with one. strOut always ends in CRLF here, so the added CRLF
        ' leaves an empty line before the period line.
        strOut = strOut & vbCrLf & "." & vbCrLf


        ' The ASCII encoder writes any character above 127 as a question mark, so body text, names
        ' and file names reach the server as 7-bit text.
        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' EndMessage fires once all data is written, before the server's verdict; the 250 read
        ' next confirms that the server accepted the message.
        RaiseEvent OnStatusChange(SMTPStatus.StatusEndMessage)

        ReturnVal = GetResponse(strIn, nwStream)
        If ReturnVal = SMTPErrors.NoError Then
            If strIn.Substring(0, 3) <> "250" Then
                RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                Send = SMTPErrors.ErrorInvalidResponse
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ' QUIT asks the server to end the session, and 221 is the only reply accepted.
        strOut = "QUIT" & vbCrLf

        ReturnVal = SendMessage(System.Text.Encoding.ASCII.GetBytes(strOut), nwStream)
        If ReturnVal <> SMTPErrors.NoError Then
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        ReturnVal = GetResponse(strIn, nwStream)
        If ReturnVal = SMTPErrors.NoError Then
            If strIn.Substring(0, 3) <> "221" Then
                RaiseEvent OnError("Error: " & strIn, SMTPErrors.ErrorInvalidResponse)
                Send = SMTPErrors.ErrorInvalidResponse
                nwStream.Close()
                tcpClient.Close()
                Exit Function
            End If
        Else
            Send = ReturnVal
            nwStream.Close()
            tcpClient.Close()
            Exit Function
        End If

        RaiseEvent OnStatusChange(SMTPStatus.StatusClose)

        ' The connection is closed here only after the 221 reply, just as every failing path above
        ' closes it before returning.
        nwStream.Close()
        tcpClient.Close()

        Return SMTPErrors.NoError

    End Function

    ''' <summary>
    ''' Writes all the bytes in one call. Any exception becomes ErrorSendMessage after OnError is
    ''' raised, so callers only need to check the returned code.
    ''' </summary>
    Private Function SendMessage(ByVal bSendData() As Byte, ByVal ThisStream As Net.Sockets.NetworkStream) As SMTPErrors
        Try
            ThisStream.Write(bSendData, 0, bSendData.Length)
        Catch exp As Exception
            RaiseEvent OnError("Error Wirting Data :" & exp.Message, SMTPErrors.ErrorSendMessage)
            Return SMTPErrors.ErrorSendMessage
        End Try
        Return SMTPErrors.NoError
    End Function

    ''' <summary>
    ''' Collects one full server reply into strResponse, which the ByRef parameter hands back to
    ''' Send or SendToRecipients for the code check. The start time is taken once, so the timeout
    ''' covers the whole reply, not each read.
    ''' </summary>
    Private Function GetResponse(ByRef strResponse As String, ByVal ThisStream As Net.Sockets.NetworkStream) As SMTPErrors
        Dim bReadData(2048) As Byte
        Dim dblStartTime As Double
        ' Dividing Ticks by TicksPerSecond with / gives fractional seconds as a Double.
        dblStartTime = Date.UtcNow.Ticks / TimeSpan.TicksPerSecond
        Dim iLen As Integer
        Dim dblWaitTime As Double

        Try
            strResponse = ""
            ' Reads until the reply is whole: it ends with a line break, and its last line has no
            ' "-" after the code, as every line but the last of a multi-line reply has.
            Do
                ' Polls instead of blocking in Read. DoEvents keeps the Windows Forms message loop
                ' running, so the UI and other event handlers can run while Send waits. mvarTimeOut
                ' is in seconds, compared with the seconds elapsed since the call.
                Do Until ThisStream.DataAvailable
                    ' With Timeout 30, a wait of 30.2 seconds ends the call with ErrorTimeOut; at
                    ' exactly 30.0 it keeps waiting, because the test is strictly greater than.
                    dblWaitTime = Date.UtcNow.Ticks / TimeSpan.TicksPerSecond - dblStartTime
                    If dblWaitTime > mvarTimeOut Then
                        RaiseEvent OnError("Timeout waiting for data ", SMTPErrors.ErrorTimeOut)
                        Return SMTPErrors.ErrorTimeOut
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Loop
                If ThisStream.DataAvailable = True Then
                    ' Each Read takes at most 2049 bytes, since the array bound 2048 is an upper
                    ' index. Callers look only at the first three characters, the reply code.
                    iLen = ThisStream.Read(bReadData, 0, bReadData.Length)
                    ' Trace of the stop test below: for "250-a" CRLF "250 b" CRLF, InStrRev
                    ' searching before the final LF finds the LF that ends the first line. Four
                    ' characters past it is the space after 250, so reading stops. For a
                    ' single-line "220 ready" CRLF, InStrRev returns 0, and position 4 is again
                    ' the space.
                    strResponse = strResponse & System.Text.Encoding.ASCII.GetString(bReadData, 0, iLen)
                Else
                    RaiseEvent OnError("No Data to read", SMTPErrors.ErrorGetResponse)
                    Return SMTPErrors.ErrorGetResponse
                End If
            Loop Until strResponse.EndsWith(vbLf) AndAlso Mid(strResponse, InStrRev(strResponse, vbLf, Len(strResponse) - 1) + 4, 1) <> "-"
            ' OnResponse sees the reply only once it is complete, and only when reading succeeded.
            RaiseEvent OnResponse(strResponse)
            Return SMTPErrors.NoError
        Catch exp As Exception
            RaiseEvent OnError("Error Reading Data :" & exp.Message, SMTPErrors.ErrorGetResponse)
            Return SMTPErrors.ErrorGetResponse
        End Try
    End Function

    ''' <summary>
    ''' Sends RCPT TO for each address in the list and reads each reply before sending the next. A
    ''' 250 reply keeps the address, and a 550 reply raises OnError and marks the address for
    ''' removal. Any other code, or a send or read failure, returns at once and leaves the list
    ''' unchanged. Removal waits until the loop ends, so the collection is not altered while it is
    ''' being enumerated.
    ''' </summary>
    Private Function SendToRecipients(ByRef Recip As Recipients, ByVal ThisStream As Net.Sockets.NetworkStream) As SMTPErrors
        Dim threc As Recipient
        Dim tempstring As String
        Dim retval As SMTPErrors
        Dim strResponse As String = String.Empty
        Dim NullRecips As New ArrayList()

        For Each threc In Recip
            tempstring = "RCPT TO:<" & StripLineBreaks(threc.EMailAddress) & ">" & vbCrLf
            retval = SendMessage(System.Text.Encoding.ASCII.GetBytes(tempstring), ThisStream)
            If retval <> SMTPErrors.NoError Then Return retval
            retval = GetResponse(strResponse, ThisStream)
            If retval = SMTPErrors.NoError Then
                Select Case strResponse.Substring(0, 3)
                    Case "250"
                    Case "550"
                        RaiseEvent OnError("Removed Address (Not Found): " & strResponse, SMTPErrors.ErrorRecipientNotFound)
                        NullRecips.Add(threc)
                    Case Else
                        RaiseEvent OnError("RCPT TO Error: " & strResponse, SMTPErrors.ErrorInvalidResponse)
                        Return SMTPErrors.ErrorInvalidResponse
                End Select
            Else
                Return retval
            End If
        Next

        ' Removes the refused addresses from the caller's list, so Send's header loops and count
        ' check see only accepted ones. Reaching the end without Return yields NoError, the enum's
        ' default 0.
        For Each threc In NullRecips
            Recip.RemoveRecipient(threc)
        Next

    End Function

    ''' <summary>
    ''' Removes every CR and LF. Nothing comes back unchanged, and &amp; concatenation then treats
    ''' it as an empty string.
    ''' </summary>
    Private Function StripLineBreaks(ByVal Value As String) As String
        If Value Is Nothing Then Return Value
        Return Value.Replace(vbCr, "").Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' Reads the whole file into memory. On any failure it raises OnError with
    ''' ErrorReadingAttachment and returns Nothing instead of throwing.
    ''' </summary>
    Private Function ConvertToBase64(ByVal strFile As String) As String
        Try
            Dim fsRead As System.IO.FileStream
            fsRead = System.IO.File.OpenRead(strFile)
            ' The upper bound Length - 1 makes the array exactly the file's size; an empty file
            ' gives an empty array and an empty string, which Send accepts.
            Dim bBuff(fsRead.Length - 1) As Byte
            fsRead.Read(bBuff, 0, fsRead.Length)
            fsRead.Close()
            Dim sb As System.Text.StringBuilder
            sb = New System.Text.StringBuilder(System.Convert.ToBase64String(bBuff))
            Dim i As Integer
            i = 73
            Do Until i >= sb.Length
                sb.Insert(i, vbCrLf)
                i = i + 73
            Loop
            Return sb.ToString()
        Catch exp As Exception
            RaiseEvent OnError("Error Converting " & strFile & " to Base64: " & exp.Message, SMTPErrors.ErrorReadingAttachment)
            Return Nothing
        End Try

    End Function
End Class

End Namespace
