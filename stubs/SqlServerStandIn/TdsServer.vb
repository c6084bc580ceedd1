''' <summary>
''' Part of the SQL Server stand-in: listens on 127.0.0.1 and speaks enough TDS (MS-TDS) for
''' System.Data.SqlClient to log in, run SQL batches and sp_executesql calls, and begin, commit and
''' roll back transactions, all against one StandInDatabase.
''' </summary>
Public Class TdsServer
  Private Const PACKET_SIZE As Integer = 4096
  Private Shared ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

  Private ReadOnly tlListener As TcpListener
  Private ReadOnly dbDatabase As New StandInDatabase
  Private lngLastDescriptor As Long

  ''' <summary>
  ''' Port 0 takes a free port, which Port then reports.
  ''' </summary>
  Public Sub New(ByVal intPort As Integer)
    tlListener = New TcpListener(IPAddress.Loopback, intPort)
  End Sub

  Public ReadOnly Property Port As Integer
    Get
      Return CType(tlListener.LocalEndpoint, IPEndPoint).Port
    End Get
  End Property

  Public Sub Start()
    tlListener.Start()
    Dim thAccept As New Thread(AddressOf AcceptConnections) With {.IsBackground = True}
    thAccept.Start()
  End Sub

  Public Sub [Stop]()
    tlListener.Stop()
  End Sub

  Private Sub AcceptConnections()
    Try
      Do
        Dim tcClient As TcpClient = tlListener.AcceptTcpClient()
        Dim thConnection As New Thread(Sub() Serve(tcClient)) With {.IsBackground = True}
        thConnection.Start()
      Loop
    Catch ex As SocketException
      ' The listener was stopped while waiting.
    Catch ex As InvalidOperationException
      ' The listener was stopped between two connections.
    End Try
  End Sub

  ''' <summary>
  ''' Answers one connection's messages in turn. A connection that closes inside a transaction
  ''' has it rolled back, as SQL Server does.
  ''' </summary>
  Private Sub Serve(ByVal tcClient As TcpClient)
    Dim lstSnapshot As List(Of StandInTable) = Nothing
    Dim lngDescriptor As Long = 0

    Using tcClient
      Dim nsStream As NetworkStream = tcClient.GetStream()
      Try
        Do
          Dim bytType As Byte
          Dim ayMessage As Byte() = ReadMessage(nsStream, bytType)
          Dim msReply As New MemoryStream
          Dim bwReply As New BinaryWriter(msReply)

          SyncLock dbDatabase
            Select Case bytType
              Case &H12
                ' Pre-login: encryption not supported, so no TLS follows.
                bwReply.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
              Case &H10
                ' LOGIN7: any login is accepted.
                WriteEnvChange(bwReply, 7, COLLATION, {})
                Dim ayProgram As Byte() = Encoding.Unicode.GetBytes("SqlServerStandIn")
                bwReply.Write(CByte(&HAD))
                bwReply.Write(CUShort(10 + ayProgram.Length))
                bwReply.Write(New Byte() {1, &H74, 0, 0, 4, CByte(ayProgram.Length \ 2)})
                bwReply.Write(ayProgram)
                bwReply.Write(New Byte() {16, 0, 0, 0})
                WriteDone(bwReply, 0, 0)
              Case &H1, &H3
                RunRequest(bwReply, bytType, ayMessage)
              Case &HE
                ' Transaction manager request: begin takes a snapshot that rollback puts back.
                Select Case BitConverter.ToUInt16(ayMessage, BitConverter.ToInt32(ayMessage, 0))
                  Case 5
                    lstSnapshot = dbDatabase.Snapshot()
                    lngLastDescriptor += 1
                    lngDescriptor = lngLastDescriptor
                    WriteEnvChange(bwReply, 8, BitConverter.GetBytes(lngDescriptor), {})
                  Case 7
                    lstSnapshot = Nothing
                    WriteEnvChange(bwReply, 9, {}, BitConverter.GetBytes(lngDescriptor))
                  Case 8
                    If lstSnapshot IsNot Nothing Then dbDatabase.Restore(lstSnapshot)
                    lstSnapshot = Nothing
                    WriteEnvChange(bwReply, &HA, {}, BitConverter.GetBytes(lngDescriptor))
                End Select
                WriteDone(bwReply, 0, 0)
              Case &H6
                ' Attention: acknowledged.
                WriteDone(bwReply, &H20, 0)
            End Select
          End SyncLock

          SendReply(nsStream, msReply.ToArray())
        Loop
      Catch ex As IOException
        ' The client closed the connection (EndOfStreamException is one).
      End Try
    End Using

    If lstSnapshot IsNot Nothing Then
      SyncLock dbDatabase
        dbDatabase.Restore(lstSnapshot)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Runs a SQL batch (type 1) or an sp_executesql call (type 3), writing its rows or its error.
  ''' </summary>
  Private Sub RunRequest(ByVal bwReply As BinaryWriter, ByVal bytType As Byte, ByVal ayMessage As Byte())
    Try
      ' Both start with ALL_HEADERS, whose first four bytes give its length.
      Dim brReader As New BinaryReader(New MemoryStream(ayMessage))
      brReader.BaseStream.Position = brReader.ReadUInt32()
      Dim dicParameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Dim strSql As String

      If bytType = 1 Then
        strSql = Encoding.Unicode.GetString(brReader.ReadBytes(ayMessage.Length))
      Else
        Dim intNameLength As Integer = brReader.ReadUInt16()
        brReader.ReadBytes(If(intNameLength = &HFFFF, 2, intNameLength * 2))
        brReader.ReadUInt16()
        ' @stmt and @params come first, unnamed; the named parameters follow.
        Dim lstUnnamed As New List(Of String)
        Do While brReader.BaseStream.Position < ayMessage.Length
          Dim strName As String = Encoding.Unicode.GetString(brReader.ReadBytes(brReader.ReadByte() * 2))
          brReader.ReadByte()
          Dim strValue As String = ReadParameterValue(brReader)
          If strName = "" Then
            lstUnnamed.Add(strValue)
          Else
            dicParameters(strName) = strValue
          End If
        Loop
        strSql = lstUnnamed(0)
      End If

      Dim qrResult As QueryResult = dbDatabase.Execute(strSql, dicParameters)
      If qrResult Is Nothing Then
        WriteDone(bwReply, 0, 0)
      Else
        WriteResult(bwReply, qrResult)
        WriteDone(bwReply, &H10, qrResult.Rows.Count)
      End If
    Catch ex As StandInException
      Dim ayMessageText As Byte() = Encoding.Unicode.GetBytes(ex.Message)
      Dim ayServer As Byte() = Encoding.Unicode.GetBytes("StandIn")
      bwReply.Write(CByte(&HAA))
      bwReply.Write(CUShort(4 + 1 + 1 + 2 + ayMessageText.Length + 1 + ayServer.Length + 1 + 4))
      bwReply.Write(ex.Number)
      bwReply.Write(New Byte() {1, 16})
      bwReply.Write(CUShort(ayMessageText.Length \ 2))
      bwReply.Write(ayMessageText)
      bwReply.Write(CByte(ayServer.Length \ 2))
      bwReply.Write(ayServer)
      bwReply.Write(CByte(0))
      bwReply.Write(1)
      WriteDone(bwReply, 2, 0)
    End Try
  End Sub

  ''' <summary>
  ''' Reads one RPC parameter value: nvarchar (PLP when its maximum length is FFFF) or ntext.
  ''' </summary>
  Private Shared Function ReadParameterValue(ByVal brReader As BinaryReader) As String
    Select Case brReader.ReadByte()
      Case &HE7
        Dim intMaxLength As Integer = brReader.ReadUInt16()
        brReader.ReadBytes(5)
        If intMaxLength <> &HFFFF Then
          Dim intLength As Integer = brReader.ReadUInt16()
          Return If(intLength = &HFFFF, Nothing, Encoding.Unicode.GetString(brReader.ReadBytes(intLength)))
        End If
        If brReader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim msValue As New MemoryStream
        Do
          Dim intChunk As Integer = brReader.ReadInt32()
          If intChunk = 0 Then Exit Do
          msValue.Write(brReader.ReadBytes(intChunk))
        Loop
        Return Encoding.Unicode.GetString(msValue.ToArray())
      Case &H63
        brReader.ReadBytes(4 + 5)
        Dim intLength As Integer = brReader.ReadInt32()
        Return If(intLength = -1, Nothing, Encoding.Unicode.GetString(brReader.ReadBytes(intLength)))
      Case Else
        Throw New StandInException(8016, "The stand-in takes only nvarchar parameters.")
    End Select
  End Function

  ''' <summary>
  ''' Writes COLMETADATA and the rows. Every column is nullable, so int, tinyint and bit go as
  ''' INTN and BITN with a length byte in each row.
  ''' </summary>
  Private Shared Sub WriteResult(ByVal bwReply As BinaryWriter, ByVal qrResult As QueryResult)
    bwReply.Write(CByte(&H81))
    bwReply.Write(CUShort(qrResult.Names.Length))
    For intColumn As Integer = 0 To qrResult.Names.Length - 1
      bwReply.Write(0UI)
      bwReply.Write(CUShort(1))
      Dim tType As Type = qrResult.Types(intColumn)
      If tType Is GetType(String) Then
        bwReply.Write(New Byte() {&HE7, &H40, &H1F})
        bwReply.Write(COLLATION)
      Else
        bwReply.Write(New Byte() {If(tType Is GetType(Boolean), &H68, &H26), If(tType Is GetType(Integer), 4, 1)})
      End If
      Dim ayName As Byte() = Encoding.Unicode.GetBytes(qrResult.Names(intColumn))
      bwReply.Write(CByte(ayName.Length \ 2))
      bwReply.Write(ayName)
    Next

    For Each aoRow As Object() In qrResult.Rows
      bwReply.Write(CByte(&HD1))
      For intColumn As Integer = 0 To qrResult.Names.Length - 1
        Dim oValue As Object = aoRow(intColumn)
        If qrResult.Types(intColumn) Is GetType(String) Then
          If oValue Is Nothing Then
            bwReply.Write(&HFFFFUS)
          Else
            Dim ayValue As Byte() = Encoding.Unicode.GetBytes(CStr(oValue))
            bwReply.Write(CUShort(ayValue.Length))
            bwReply.Write(ayValue)
          End If
        ElseIf oValue Is Nothing Then
          bwReply.Write(CByte(0))
        ElseIf TypeOf oValue Is Integer Then
          bwReply.Write(CByte(4))
          bwReply.Write(CInt(oValue))
        Else
          bwReply.Write(CByte(1))
          bwReply.Write(Convert.ToByte(oValue))
        End If
      Next
    Next
  End Sub

  Private Shared Sub WriteEnvChange(ByVal bwReply As BinaryWriter, ByVal bytType As Byte, ByVal ayNew As Byte(), ByVal ayOld As Byte())
    bwReply.Write(CByte(&HE3))
    bwReply.Write(CUShort(3 + ayNew.Length + ayOld.Length))
    bwReply.Write(bytType)
    bwReply.Write(CByte(ayNew.Length))
    bwReply.Write(ayNew)
    bwReply.Write(CByte(ayOld.Length))
    bwReply.Write(ayOld)
  End Sub

  Private Shared Sub WriteDone(ByVal bwReply As BinaryWriter, ByVal intStatus As Integer, ByVal lngRows As Long)
    bwReply.Write(CByte(&HFD))
    bwReply.Write(CUShort(intStatus))
    bwReply.Write(CUShort(0))
    bwReply.Write(lngRows)
  End Sub

  ''' <summary>
  ''' Reads packets up to the one marked end of message and returns their payloads joined.
  ''' </summary>
  Private Shared Function ReadMessage(ByVal sStream As Stream, ByRef bytType As Byte) As Byte()
    Dim msMessage As New MemoryStream
    Dim ayHeader(7) As Byte
    Do
      sStream.ReadExactly(ayHeader)
      bytType = ayHeader(0)
      Dim ayPayload(ayHeader(2) * 256 + ayHeader(3) - 9) As Byte
      sStream.ReadExactly(ayPayload)
      msMessage.Write(ayPayload)
      If (ayHeader(1) And 1) = 1 Then Return msMessage.ToArray()
    Loop
  End Function

  ''' <summary>
  ''' Sends a reply as tabular result packets, the last one marked end of message.
  ''' </summary>
  Private Shared Sub SendReply(ByVal sStream As Stream, ByVal ayReply As Byte())
    Dim intOffset As Integer = 0
    Dim blnLast As Boolean
    Do
      Dim intCount As Integer = Math.Min(PACKET_SIZE - 8, ayReply.Length - intOffset)
      blnLast = intOffset + intCount = ayReply.Length
      Dim ayPacket(intCount + 7) As Byte
      ayPacket(0) = 4
      ayPacket(1) = If(blnLast, CByte(1), CByte(0))
      ayPacket(2) = CByte((intCount + 8) >> 8)
      ayPacket(3) = CByte((intCount + 8) And &HFF)
      ayPacket(6) = 1
      Array.Copy(ayReply, intOffset, ayPacket, 8, intCount)
      sStream.Write(ayPacket)
      intOffset += intCount
    Loop Until blnLast
  End Sub

End Class
