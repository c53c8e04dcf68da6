Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace OASTCP
''' <summary>
''' Synchronous request/response client. Each call frames one request with CreateDataMessage, then
''' reads until the header's body length is reached. The start/complete counters make each call wait
''' for all earlier calls to finish, and handshake state carries over from one message to the next.
''' </summary>
Friend Class OASTCPClient
    Implements IOPCWCF

    Dim client As TcpClient = Nothing
    Const defaultport As Integer = 58727
    Const defaulthost As String = "localhost"
    ''' <summary>
    ''' Values are in milliseconds: 120000 is two minutes and 10 * 60000 is ten minutes. The longer
    ''' value is also used as the send timeout for frames over 1,024,000 bytes.
    ''' </summary>
    Const commtimeout As Integer = 120000  '2 minutes
    Const receivecommtimeout As Integer = 10 * 60000  'ten minutes

    'Persistent variables to manage the handshake algorithm
    Private m_UseProtobuf As Boolean = False
    Private m_FENREVELVersion As Short
    Private m_ClientHandshake As Integer = 0
    Private m_Handshake As Integer = 0
    Private m_HandshakeOffset As Short = 0

    Private m_tempRnd As New Random

    ''' <summary>
    ''' m_msgStartCount counts requests begun and m_msgCompleteCount counts requests finished. Every
    ''' exit from a send must add one to the completion count, or later callers spin in the wait
    ''' loop forever.
    ''' </summary>
    Private m_msgStartCount As Long = 0
    Private m_msgCompleteCount As Long = 0
    Private m_activeA As String = ""
    Private m_activeB As String = ""
    Private m_ABSent As Boolean = False

    Private m_BaseInstanceID As String = ""

    Public Sub Connect(hostname As String, port As Integer)

        Dim addr As IPAddress = Nothing

        'resolve the hostname to an IPv4 address
        Try
            ' Only the first IPv4 address is used. A name with only IPv6 addresses, or a lookup
            ' that throws, ends in the "Could not resolve" exception below.
            For Each ipaddr In Dns.GetHostAddresses(hostname)
                If ipaddr.AddressFamily = AddressFamily.InterNetwork Then
                    addr = ipaddr
                    Exit For
                End If
            Next
        Catch exc As Exception

        End Try

        If addr Is Nothing Then
            Throw New ApplicationException("Could not resolve hostname to IP: " & hostname)
        Else
            Connect(New IPEndPoint(addr, port))
            'On reconnect set msgCompleteCount to current, e.g. first messages
            'were already sent so no reason to wait for them as messages won't come in.
            m_msgCompleteCount = m_msgStartCount
        End If

    End Sub


    Public Sub Connect(remoteHost As IPEndPoint)

        Try
            ' Drops any previous socket and resets the counters before a new connection is opened.
            Me.Close()
            client = New TcpClient()
            With client
                .ReceiveTimeout = receivecommtimeout
                .SendTimeout = commtimeout
            End With
            client.Connect(remoteHost)
        Catch ex As Exception
            Throw
        End Try

        'On initial connection set msgCompleteCount to current, e.g. first messages
        'were already sent so no reason to wait for them as messages won't come in.
        'Should not be issue, but do just in case.
        m_msgCompleteCount = m_msgStartCount
    End Sub


    Public Sub Close()
        If client IsNot Nothing Then
            Try
                client.Close()
            Catch ex As Exception
                'don't care as we were closing anyway
            End Try
        End If
        'if close then things are back to clean state, do not want outstanding sends to cause deadlock
        m_msgCompleteCount = m_msgStartCount
    End Sub

    ''' <summary>
    ''' A startHeader of 0 sends a plain length-prefixed frame, and a value above 0 sends an options
    ''' header carrying the handshake. Returns the body without its header, or Nothing when the
    ''' server reports a length of 0. Throws ApplicationException when the A/B check fails.
    ''' </summary>
    Protected Function SendData(sdata() As Byte, startHeader As Integer, A As String, B As String, IsLDC As Boolean) As Byte()

        If True Then
            'Only complete when all previous send messages have been received.  Prevents too many outstanding messages being sent to the server
            Dim currentCount As Long = Interlocked.Increment(m_msgStartCount) - 1
            ' The count is taken before incrementing, so the call waits until every earlier
            ' request has completed. Example: with 2 started and 1 completed, this call waits
            ' until the completed count reaches 2.
            Do While currentCount > Interlocked.Read(m_msgCompleteCount)
                Threading.Thread.Sleep(100)
            Loop
        End If
        'Only perform an A/B check if required
        If CheckAB(A, B, IsLDC) = False Then
            ' This call already took a slot, so it is marked complete before throwing.
            m_msgCompleteCount += 1
            Throw New ApplicationException("Network Error")
        End If


        Try
            Dim netstream As NetworkStream = client.GetStream()
            Dim dataMsg() As Byte = CreateDataMessage(sdata, startHeader)

            ' Frames over 1,024,000 bytes get the ten-minute send timeout, and all others get two
            ' minutes.
            If dataMsg.Length > (1024 * 1000) Then
                client.SendTimeout = receivecommtimeout
            Else
                client.SendTimeout = commtimeout
            End If

            netstream.Write(dataMsg, 0, dataMsg.Length)

            'Receive
            'Read in presumed length with one read, then if need more substantiate a new buffer of larger size

            client.ReceiveBufferSize = 1024
            Dim buffer(client.ReceiveBufferSize - 1) As Byte

            Dim bytesRead As Integer = 0
            Dim ms As New List(Of Byte)
            Dim bytesReadInMessage As Integer = 0
            Dim length As Double = 0
            Dim bytesInMessage As Integer

            ' The first read must hold the whole header. ReadOptionsLength requires 12 bytes plus
            ' the options within this 1024-byte read.
            bytesRead = netstream.Read(buffer, 0, buffer.Length)
            Do While bytesRead > 0
                bytesInMessage = 0
                'must decode header each time. Bytes read will generally equal initial data header + data.  If not many reads, then need to find the header start.
                '  Since we currently synchronously handle one call at a time, could do two reads per message, but this will not generally be the case.

                If bytesReadInMessage = 0 Then
                    'If buffer read is only one byte then this will be an exception
                    length = BitConverter.ToDouble(buffer, 0)

                    ' A length of 0 means an empty response. Completion is still counted before
                    ' returning Nothing.
                    If length = 0 Then
                        m_msgCompleteCount += 1
                        Return Nothing
                    End If

                    bytesInMessage = 8

                    ' A value of 1 means an options header follows: a 4-byte length at offset 8,
                    ' then a protobuf Server_Send at offset 12. The real body length comes from
                    ' options.Length, and any other value is the body length itself.
                    If length = 1 Then
                        Dim optionsLen As Integer = ReadOptionsLength(buffer, bytesRead)
                        Dim optsBuf(optionsLen - 1) As Byte
                        For i = 0 To optionsLen - 1
                            optsBuf(i) = buffer(12 + i)
                        Next

                        Dim options As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(optsBuf))

                        m_FENREVELVersion = options.FENREVELVersion
                        Dim ServerHandshake As Integer = options.Handshake
                        ' The offset is set only while it is still 0, so it is taken from the
                        ' first options header and kept afterwards; Close does not clear it. If
                        ' options.Offset equals 4811 it stays 0 and is computed again on the next
                        ' header.
                        If m_HandshakeOffset = 0 Then
                            m_HandshakeOffset = options.Offset - 4811
                        End If

                        ' Combines the server value, the stored offset and the client handshake
                        ' just sent. CreateDataMessage returns this value plus 2184 on the next
                        ' request. Example: server 5000, offset 10, client 3000 gives 2010, so
                        ' 4194 is sent next.
                        m_Handshake = ServerHandshake + m_HandshakeOffset - m_ClientHandshake
                        length = options.Length
                        m_UseProtobuf = True
                        bytesInMessage = 12 + optionsLen
                    Else
                        ' A plain header sets the version to 0, which disables CheckAB because
                        ' that check needs version 311 or higher.
                        m_FENREVELVersion = 0
                        m_UseProtobuf = False
                    End If
                End If

                'Assumes message and header fully complete and buffer is longer than the end of the message.

                Dim numBytesN As Integer = bytesRead - bytesInMessage
                ' bytesInMessage is non-zero only on the first read of a message. A read holding
                ' only the header gives an empty array here.
                Dim bufferN(numBytesN - 1) As Byte

                Array.Copy(buffer, bytesInMessage, bufferN, 0, numBytesN)

                ms.AddRange(bufferN)

                bytesReadInMessage += bufferN.Length

                ' The loop ends only when nothing is pending and at least length body bytes have
                ' been collected. A read that returns 0 also ends the loop, and whatever was
                ' gathered is returned.
                If netstream.DataAvailable = False Then
                    'Not the best as hopes next message has all arrived in the same network packet
                    If bytesReadInMessage >= length Then
                        Exit Do
                    End If
                End If

                'read into a larger buffer the rest of the message if not all read effectively setting buffersize to the messagesize to the length of the array
                client.ReceiveBufferSize = NextReadSize(length)
                ReDim buffer(client.ReceiveBufferSize - 1)
                bytesRead = netstream.Read(buffer, 0, buffer.Length)
            Loop

            'Only perform an A/B check if required
            If CheckAB(A, B, IsLDC) = False Then
                Throw New ApplicationException("Network Error")
            End If

            m_msgCompleteCount += 1
            Return ms.ToArray

        Catch ex As Exception
            m_msgCompleteCount += 1
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Sends data to the FENREVEL Server with optional progress reporting for large uploads
    ''' </summary>
    ''' <param name="sdata">The data to send</param>
    ''' <param name="startHeader">The message type header</param>
    ''' <param name="A">A value for security check</param>
    ''' <param name="B">B value for security check</param>
    ''' <param name="IsLDC">Whether this is LDC traffic</param>
    ''' <param name="progressCallback">Optional callback for upload progress (bytesProcessed, totalBytes)</param>
    ''' <returns>The response data from the server</returns>
    Protected Function SendDataWithProgress(sdata() As Byte, startHeader As Integer, A As String, B As String, IsLDC As Boolean, progressCallback As Action(Of Integer, Integer)) As Byte()
        ' Same initialization logic as standard SendData
        Dim currentCount As Long = Interlocked.Increment(m_msgStartCount) - 1
        ' Uses the same wait-for-earlier-requests gate as SendData.
        Do While currentCount > Interlocked.Read(m_msgCompleteCount)
            Threading.Thread.Sleep(100)
        Loop
        
        If CheckAB(A, B, IsLDC) = False Then
            m_msgCompleteCount += 1
            Throw New ApplicationException("Network Error")
        End If

        Try
            Dim netstream As NetworkStream = client.GetStream()
            Dim dataMsg() As Byte = CreateDataMessage(sdata, startHeader)

            ' Chunked send with progress reporting for large data
            Dim CHUNK_SIZE As Integer = 65536  ' 64KB chunks
            ' Progress counts bytes of the framed message, including its header, not sdata.
            ' Example: a 150,000-byte frame reports 65536, 131072, then 150000. SendTimeout is not
            ' adjusted here and keeps whatever value was last set.
            Dim totalBytesSent As Integer = 0
            Dim totalLen As Integer = dataMsg.Length
            
            ' Configure socket send buffer for optimal throughput
            client.SendBufferSize = Math.Min(CHUNK_SIZE, totalLen)
            
            ' SendBufferSize was set just above to the smaller of 64 KB and the frame length.
            While totalBytesSent < totalLen
                Dim bytesToSend As Integer = Math.Min(CHUNK_SIZE, totalLen - totalBytesSent)
                netstream.Write(dataMsg, totalBytesSent, bytesToSend)
                totalBytesSent += bytesToSend
                
                ' Report progress if callback provided
                If progressCallback IsNot Nothing Then
                    ' The callback runs on the calling thread. An exception it throws reaches the
                    ' catch below, which marks completion and rethrows.
                    progressCallback(totalBytesSent, totalLen)
                End If
            End While

            'Receive - same as SendData
            client.ReceiveBufferSize = 1024
            Dim buffer(client.ReceiveBufferSize - 1) As Byte
            Dim bytesRead As Integer = 0
            Dim ms As New List(Of Byte)
            Dim bytesReadInMessage As Integer = 0
            Dim length As Double = 0
            Dim bytesInMessage As Integer

            bytesRead = netstream.Read(buffer, 0, buffer.Length)
            Do While bytesRead > 0
                bytesInMessage = 0
                If bytesReadInMessage = 0 Then
                    length = BitConverter.ToDouble(buffer, 0)

                    If length = 0 Then
                        m_msgCompleteCount += 1
                        Return Nothing
                    End If

                    bytesInMessage = 8

                    If length = 1 Then
                        Dim optionsLen As Integer = ReadOptionsLength(buffer, bytesRead)
                        Dim optsBuf(optionsLen - 1) As Byte
                        For i = 0 To optionsLen - 1
                            optsBuf(i) = buffer(12 + i)
                        Next

                        Dim options As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(optsBuf))

                        m_FENREVELVersion = options.FENREVELVersion
                        Dim ServerHandshake As Integer = options.Handshake
                        If m_HandshakeOffset = 0 Then
                            m_HandshakeOffset = options.Offset - 4811
                        End If

                        m_Handshake = ServerHandshake + m_HandshakeOffset - m_ClientHandshake
                        length = options.Length
                        m_UseProtobuf = True
                        bytesInMessage = 12 + optionsLen
                    Else
                        m_FENREVELVersion = 0
                        m_UseProtobuf = False
                    End If
                End If

                Dim numBytesN As Integer = bytesRead - bytesInMessage
                Dim bufferN(numBytesN - 1) As Byte
                Array.Copy(buffer, bytesInMessage, bufferN, 0, numBytesN)
                ms.AddRange(bufferN)
                bytesReadInMessage += bufferN.Length

                If netstream.DataAvailable = False Then
                    If bytesReadInMessage >= length Then
                        Exit Do
                    End If
                End If

                client.ReceiveBufferSize = NextReadSize(length)
                ReDim buffer(client.ReceiveBufferSize - 1)
                bytesRead = netstream.Read(buffer, 0, buffer.Length)
            Loop

            If CheckAB(A, B, IsLDC) = False Then
                Throw New ApplicationException("Network Error")
            End If

            m_msgCompleteCount += 1
            Return ms.ToArray

        Catch ex As Exception
            m_msgCompleteCount += 1
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs only when m_FENREVELVersion is at least 311 and IsLDC is False. It starts a challenge
    ''' exchange when no pair has been accepted yet or when A or B differ from the accepted pair.
    ''' Returns False on a zero-length reply or any exception. When the reply is not the 1,1,1,1
    ''' acknowledgement it still returns True, but no pair stays accepted (the service dropped the
    ''' earlier one too), so the next call generates again.
    ''' </summary>
    Protected Function CheckAB(A As String, B As String, IsLDC As Boolean) As Boolean

        'Only perform an A/B check if required
        If m_FENREVELVersion >= 311 Then

            Dim bGenerate As Boolean = False

            If IsLDC = False Then
                If m_ABSent = False Then
                    bGenerate = True
                Else
                    If A <> m_activeA Then
                        bGenerate = True
                    ElseIf B <> m_activeB Then
                        bGenerate = True
                    End If
                End If

            End If

            If bGenerate = True Then
                Try

                    'Perform AB check
                    If Not IsLDC Then
                        ' The challenge request is a one-byte payload sent with an options header.
                        ' CreateDataMessage advances m_ClientHandshake here as well.
                        Dim payload(0) As Byte
                        payload(0) = 10
                        Dim netstream As NetworkStream = client.GetStream()
                        Dim dataMsg() As Byte = CreateDataMessage(payload, 1)

                        If dataMsg.Length > (1024 * 1000) Then
                            client.SendTimeout = receivecommtimeout
                        Else
                            client.SendTimeout = commtimeout
                        End If

                        client.SendBufferSize = dataMsg.Length
                        netstream.Write(dataMsg, 0, dataMsg.Length)

                        'Get Header
                        'Read in presumed length with one read, then if need more substantiate a new buffer of larger size
                        client.ReceiveBufferSize = 1024
                        Dim buffer(client.ReceiveBufferSize - 1) As Byte
                        Dim bytesRead As Integer = 0
                        Dim ms As New List(Of Byte)
                        Dim bytesReadInMessage As Integer = 0
                        Dim length As Double = 0
                        Dim bytesInMessage As Integer

                        bytesRead = netstream.Read(buffer, 0, buffer.Length)
                        Do While bytesRead > 0
                            bytesInMessage = 0
                            If bytesReadInMessage = 0 Then
                                length = BitConverter.ToDouble(buffer, 0)

                                If length = 0 Then
                                    Return False
                                End If

                                bytesInMessage = 8

                                If length = 1 Then
                                    Dim optionsLen As Integer = ReadOptionsLength(buffer, bytesRead)
                                    Dim optsBuf(optionsLen - 1) As Byte
                                    For i = 0 To optionsLen - 1
                                        optsBuf(i) = buffer(12 + i)
                                    Next

                                    Dim options As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(optsBuf))

                                    m_FENREVELVersion = options.FENREVELVersion
                                    Dim ServerHandshake As Integer = options.Handshake
                                    If m_HandshakeOffset = 0 Then
                                        m_HandshakeOffset = options.Offset - 4811
                                    End If

                                    m_Handshake = ServerHandshake + m_HandshakeOffset - m_ClientHandshake
                                    length = options.Length
                                    m_UseProtobuf = True
                                    bytesInMessage = 12 + optionsLen
                                Else
                                    m_FENREVELVersion = 0
                                    m_UseProtobuf = False
                                End If
                            End If

                            Dim numBytesN As Integer = bytesRead - bytesInMessage
                            Dim bufferN(numBytesN - 1) As Byte
                            Array.Copy(buffer, bytesInMessage, bufferN, 0, numBytesN)
                            ms.AddRange(bufferN)
                            bytesReadInMessage += bufferN.Length

                            If netstream.DataAvailable = False Then
                                If bytesReadInMessage >= length Then
                                    Exit Do
                                End If
                            End If
                            client.ReceiveBufferSize = NextReadSize(length)
                            ReDim buffer(client.ReceiveBufferSize - 1)
                            bytesRead = netstream.Read(buffer, 0, buffer.Length)
                        Loop

                        'Compute reply, send solution, read response with results
                        Dim addData As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ms.ToArray))
                        ' The reply is a protobuf string array. Fewer than two elements throws,
                        ' and the catch turns that into False. Element 1 becomes the base instance
                        ' ID returned by BaseInstanceID.
                        Dim PValue As String = addData(0)
                        m_BaseInstanceID = addData(1)


                        Dim ABstring As String = ABFunctions.ComputeABAsString(A, B)

                        Dim solution As Byte() = ABFunctions.ComputeAB(PValue, ABstring)

                        ReDim buffer(client.ReceiveBufferSize - 1)
                        bytesRead = 0
                        ms = New List(Of Byte)
                        bytesReadInMessage = 0
                        length = 0

                        Dim solutionData() As Byte = New Byte(35) {}
                        ' The payload is 36 bytes: four marker bytes of 1 at offsets 0-3, then the
                        ' solution from offset 4. A solution longer than 32 bytes throws in
                        ' CopyTo, and the check returns False.
                        solution.CopyTo(solutionData, 4)
                        solutionData(0) = 1
                        solutionData(1) = 1
                        solutionData(2) = 1
                        solutionData(3) = 1

                        Dim dataMsg2() As Byte = CreateDataMessage(solutionData, 1)

                        If dataMsg2.Length > (1024 * 1000) Then
                            client.SendTimeout = receivecommtimeout
                        Else
                            client.SendTimeout = commtimeout
                        End If

                        client.SendBufferSize = dataMsg2.Length
                        netstream.Write(dataMsg2, 0, dataMsg2.Length)

                        'Get Header
                        'Read in presumed length with one read, then if need more substantiate a new buffer of larger size
                        client.ReceiveBufferSize = 1024
                        ReDim buffer(client.ReceiveBufferSize - 1)
                        bytesRead = 0
                        ms = New List(Of Byte)
                        bytesReadInMessage = 0
                        length = 0

                        bytesRead = netstream.Read(buffer, 0, buffer.Length)
                        Do While bytesRead > 0
                            bytesInMessage = 0
                            If bytesReadInMessage = 0 Then
                                length = BitConverter.ToDouble(buffer, 0)

                                If length = 0 Then
                                    Return False
                                End If

                                bytesInMessage = 8

                                If length = 1 Then
                                    Dim optionsLen As Integer = ReadOptionsLength(buffer, bytesRead)
                                    Dim optsBuf(optionsLen - 1) As Byte
                                    For i = 0 To optionsLen - 1
                                        optsBuf(i) = buffer(12 + i)
                                    Next

                                    Dim options As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(optsBuf))

                                    m_FENREVELVersion = options.FENREVELVersion
                                    Dim ServerHandshake As Integer = options.Handshake
                                    If m_HandshakeOffset = 0 Then
                                        m_HandshakeOffset = options.Offset - 4811
                                    End If

                                    m_Handshake = ServerHandshake + m_HandshakeOffset - m_ClientHandshake
                                    length = options.Length
                                    m_UseProtobuf = True
                                    bytesInMessage = 12 + optionsLen
                                Else
                                    m_FENREVELVersion = 0
                                    m_UseProtobuf = False
                                End If
                            End If

                            Dim numBytesN As Integer = bytesRead - bytesInMessage
                            Dim bufferN(numBytesN - 1) As Byte
                            Array.Copy(buffer, bytesInMessage, bufferN, 0, numBytesN)
                            ms.AddRange(bufferN)
                            bytesReadInMessage += bufferN.Length

                            If netstream.DataAvailable = False Then
                                If bytesReadInMessage >= length Then
                                    Exit Do
                                End If
                            End If
                            client.ReceiveBufferSize = NextReadSize(length)
                            ReDim buffer(client.ReceiveBufferSize - 1)
                            bytesRead = netstream.Read(buffer, 0, buffer.Length)
                        Loop

                        'Verify response
                        Dim checkData As Byte() = ms.ToArray
                        ' Only an exact 4-byte reply of 1,1,1,1 records the pair as accepted.
                        m_ABSent = False
                        If checkData.Length = 4 Then
                            If checkData(0) = 1 AndAlso checkData(1) = 1 AndAlso checkData(2) = 1 AndAlso checkData(3) = 1 Then
                                m_activeA = A
                                m_activeB = B
                                m_ABSent = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Return False
                End Try

            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Both the 12-byte header and the options must lie inside the bytes of the first read,
    ''' otherwise InvalidDataException is thrown.
    ''' </summary>
    Private Shared Function ReadOptionsLength(buffer As Byte(), bytesRead As Integer) As Integer
        If bytesRead < 12 Then
            Throw New InvalidDataException("Message header is incomplete")
        End If
        Dim optionsLen As Integer = BitConverter.ToInt32(buffer, 8)
        If optionsLen < 0 OrElse optionsLen > bytesRead - 12 Then
            Throw New InvalidDataException("Message options length is out of range")
        End If
        Return optionsLen
    End Function

    ''' <summary>
    ''' Example: a length of 5,000,000 gives 1,024,000, and 300 gives 300. NaN or anything below 1
    ''' gives 1, so a buffer is always at least one byte.
    ''' </summary>
    Private Shared Function NextReadSize(length As Double) As Integer
        If Double.IsNaN(length) OrElse length < 1 Then
            Return 1
        End If
        Return CInt(Math.Min(length, 1024 * 1000))
    End Function

    ''' <summary>
    ''' The layout with startHeader above 0 is [8-byte double startHeader][4-byte options
    ''' length][Client_Send][data], otherwise [8-byte double data.Length][data]. BitConverter writes
    ''' in machine byte order. Example: 100 data bytes with 20 option bytes give 132 bytes, with the
    ''' data at offset 32.
    ''' </summary>
    Private Function CreateDataMessage(data As Byte(), startHeader As Integer) As Byte()

        Dim intheader As Integer = 8
        If startHeader > 0 Then
            ' Random.Next returns 0 to 1073736820. A 0 is bumped to 1, so the client handshake
            ' sent is never 0.
            m_ClientHandshake = m_tempRnd.Next(1073736821)
            If m_ClientHandshake = 0 Then
                m_ClientHandshake = 1
            End If

            Dim ms As New MemoryStream
            Dim sendMsg As New Client_Send
            sendMsg.Version = 1
            sendMsg.ClientHandshake = m_ClientHandshake
            ' Stays 0 until a response has carried an options header that set m_Handshake.
            If m_Handshake = 0 Then
                sendMsg.Handshake = 0
            Else
                sendMsg.Handshake = m_Handshake + 2184
            End If
            ' Length covers only the body, not the 12-byte header or the options.
            sendMsg.Length = data.Length

            ProtoBuf.Serializer.Serialize(Of Client_Send)(ms, sendMsg)

            Dim options() As Byte = ms.ToArray
            intheader = options.Length + 12
            Dim returndata(data.Length + (intheader - 1)) As Byte
            'Message bytes as double which includes this length and all body message, here 1 as 1 indicates more data to follow (the options header)
            'already have +8 rather than data.length as the header comes first without the starting length of the entire message.
            Array.Copy(BitConverter.GetBytes(CDbl(startHeader)), returndata, 8)
            'Next include the length of the options header as an integer
            Array.Copy(BitConverter.GetBytes(options.Length), 0, returndata, 8, 4)
            'Add header to rest previous entry
            Array.Copy(options, 0, returndata, 12, options.Length)
            Array.Copy(data, 0, returndata, intheader, data.Length)
            Return returndata

        Else
            Dim returndata(data.Length + (intheader - 1)) As Byte
            'Message bytes as double which includes this length and all body message
            Array.Copy(BitConverter.GetBytes(CDbl(data.Length)), returndata, 8)
            Array.Copy(data, 0, returndata, intheader, data.Length)
            Return returndata
        End If

    End Function

    ''' <summary>
    ''' Uses the plain frame with empty A and B, so no handshake fields are sent.
    ''' </summary>
    Public Function SecureWelreZo(Value As Byte()) As Byte() Implements IOPCWCF.SecureWelreZo

        Return SendData(Value, 0, "", "", False)

    End Function

    Public Function SecureFENREVELProtobuf(Value As Byte(), A As String, B As String, IsLDC As Boolean) As Byte() Implements IOPCWCF.SecureFENREVELProtobuf

        Return SendData(Value, 1, A, B, IsLDC)

    End Function

    ''' <summary>
    ''' Sends large data to the FENREVEL Server with progress reporting via callback
    ''' </summary>
    ''' <param name="Value">The data to send</param>
    ''' <param name="A">A value for security check</param>
    ''' <param name="B">B value for security check</param>
    ''' <param name="IsLDC">Whether this is LDC traffic</param>
    ''' <param name="progressCallback">Callback receiving (bytesProcessed, totalBytes) after each chunk sent</param>
    ''' <returns>The response data from the server</returns>
    Public Function SecureFENREVELProtobufWithProgress(Value As Byte(), A As String, B As String, IsLDC As Boolean, progressCallback As Action(Of Integer, Integer)) As Byte() Implements IOPCWCF.SecureFENREVELProtobufWithProgress

        Return SendDataWithProgress(Value, 1, A, B, IsLDC, progressCallback)

    End Function

    ''' <summary>
    ''' Reflects the last response header: True after an options header, False after a plain one.
    ''' </summary>
    Friend Function UseProtobuf() As Boolean

        Return m_UseProtobuf

    End Function

    Private Function UseProtobufIOPCWCF() As Boolean Implements IOPCWCF.UseProtobuf
        Return UseProtobuf()
    End Function


    Friend Function FENREVELVersion() As Short
        Return m_FENREVELVersion
    End Function

    Private Function FENREVELVersion_IOPCWCF() As Short Implements IOPCWCF.FENREVELVersion
        Return FENREVELVersion()
    End Function
    Friend Function BaseInstanceID() As String
        Return m_BaseInstanceID
    End Function

    Private Function BaseInstanceID_IOPCWCF() As String Implements IOPCWCF.BaseInstanceID
        Return BaseInstanceID()
    End Function

End Class
End Namespace
