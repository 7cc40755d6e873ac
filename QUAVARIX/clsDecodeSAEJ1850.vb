''' <summary>
''' Turns a line of space-separated two-digit hex tokens into SAE J1850 message objects and reports
''' each one through the MessageDecoded event. Decode walks the tokens as a state machine kept in
''' local flags. The first byte of a message is the header, whose bits are split out with the mask
''' constants and the Test helpers. Then come the target and source addresses, the data bytes and a
''' checksum byte, which is checked with Crc_sae. Each message that reaches its checksum is raised
''' once, whether valid or not, and DecodeServiceIdentifier labels its first data byte.
''' </summary>
Friend Class clsDecodeSAEJ1850
    Implements IOBDDecoderFactory

    ''' <summary>
    ''' Selects the top three header bits; Decode shifts the masked value right by 5 to get a
    ''' priority from 0 to 7.
    ''' </summary>
    Private Const constPriorityMask As Byte = &HE0    'Digital 224
    ''' <summary>
    ''' Selects header bit 4, which TestForHeaderFormat reads.
    ''' </summary>
    Private Const constHeaderMask As Byte = &H10     'Digital 16
    ''' <summary>
    ''' Selects header bit 3. TestInFrameResponse returns the masked value itself, 0 or 8, not 0 or
    ''' 1.
    ''' </summary>
    Private Const constInFrameResponseKBitMask As Byte = &H8  'Digital 8
    ''' <summary>
    ''' Selects header bit 2, so TestForAddressMode yields 0 or 4.
    ''' </summary>
    Private Const constAddressingTypeYBitMask As Byte = &H4  'Digital 4
    ''' <summary>
    ''' Selects the low four header bits, which includes the bit also covered by the addressing
    ''' mask. MessageType therefore changes with the addressing mode: a header of &amp;H68 gives 8,
    ''' and &amp;H6C gives 12.
    ''' </summary>
    Private Const constMessageTypeYZZBitsMask As Byte = &HF   'Digital 15

    ''' <summary>
    ''' Raised once for each message whose checksum byte is reached, with ChecksumValid set either
    ''' way. A message cut off at the end of the input never raises it.
    ''' </summary>
    Public Event MessageDecoded As IOBDDecoderFactory.MessageDecodedEventHandler Implements IOBDDecoderFactory.MessageDecoded


    Public Enum enumDetectionMethod
        CompleteMessagesOnly
        ValidHeaderOnly
        UseKeywords
    End Enum
    Public Property DetectionMethod As enumDetectionMethod
        Get
            Return dmDetectionMethod
        End Get
        Set(value As enumDetectionMethod)
            dmDetectionMethod = value
        End Set
    End Property
    Dim dmDetectionMethod As enumDetectionMethod


    Dim uintHeaderBytes As UInt16
    Dim strRawELMData As String
    ''' <summary>
    ''' Decode overwrites the backing field with its trimmed argument, so after a call this returns
    ''' the last input rather than anything set here before.
    ''' </summary>
    Public Property InputString As String
        Get
            Return strRawELMData
        End Get
        Set(value As String)
            strRawELMData = value
        End Set
    End Property

    Public ReadOnly Property EOL As Boolean
        Get
            Return bEOL
        End Get
    End Property
    Dim bEOL As Boolean


    ''' <summary>
    ''' Running total used by CalculateChecksum; it persists between calls until ResetChecksum
    ''' zeroes it.
    ''' </summary>
    Dim lngChecksumCount As Long

    ''' <summary>
    ''' Returns True when every token was walked without an exception, even if no message was found.
    ''' Messages are delivered only through MessageDecoded during the call, never through the return
    ''' value. The parsing state lives in local variables, so a message split across two calls is
    ''' not joined.
    ''' </summary>
    Public Function Decode(ByVal StringToDecode As String) As Boolean Implements IOBDDecoderFactory.Decode
        Try
            Dim objDecodedJ1850Message As clsSAEJ1850Message
            ' The flags mark how far the current message has got: header, target, source, data,
            ' then checksum. They are set in that order and cleared together after the checksum
            ' byte.
            Dim bStartFound As Boolean
            Dim bPriorityFound As Boolean
            Dim bInFrameResponseKBitFound As Boolean
            Dim bAddressingModeYBitFound As Boolean
            Dim bMessageTypeSelectFound As Boolean
            Dim bTargetAddressFound As Boolean
            Dim bSourceAddressFound As Boolean
            Dim bServiceIdentifier As Boolean
            Dim bEndFound As Boolean
            Dim bChecksumFound As Boolean
            Dim bb As Byte
            Dim intLoop As Integer
            Dim intMessageByteCount As Integer
            Dim intMessageStartLoop As Integer
            Dim bJ1850MessageHeaderFormatFound As Boolean
            intMessageByteCount = 0

            'this is the buffer that will find a message 
            Dim byteData(6) As Byte

            ' Split with no delimiter breaks only on single spaces. Leading and trailing blanks
            ' are trimmed here so that they do not add empty tokens at either end.
            strRawELMData = Trim(StringToDecode)

            Dim byteBuffer As Byte

            Dim strDataArray As String()

            strDataArray = Split(strRawELMData)

            Dim byteDataBytes() As Byte
            ' The array always keeps one spare slot past the bytes stored. Each new byte is
            ' written into the spare slot, and then the array grows by one, so Length - 1 is the
            ' count of bytes held.
            ReDim byteDataBytes(0)

            ' Tokens that are not exactly two hex digits are skipped, but after a message's start
            ' they still count as positions in the end test, so stray words or doubled spaces there
            ' move where the data is thought to end.
            For intLoop = strDataArray.GetLowerBound(0) To strDataArray.GetUpperBound(0)
                If Len(strDataArray(intLoop)) = 2 Then
                    If IsNumeric("&H" & strDataArray(intLoop)) Then
                        bb = CByte("&H" & strDataArray(intLoop))
                        ' Once the data end is found, the checksum byte is not appended, so the
                        ' CRC covers the header through the last data byte only.
                        If bEndFound = False Then
                            byteDataBytes(byteDataBytes.GetUpperBound(0)) = bb
                            ReDim Preserve byteDataBytes(byteDataBytes.GetUpperBound(0) + 1)
                        End If

                        ' Any accepted byte that arrives while no message is open is taken as the
                        ' header of a new message, and its token index is kept.
                        If bStartFound = False Then
                            objDecodedJ1850Message = New clsSAEJ1850Message
                            bStartFound = True
                            ' This index is used later both to copy the message text from the
                            ' header onward and to spot this header repeating in the end test.
                            intMessageStartLoop = intLoop
                            If bJ1850MessageHeaderFormatFound = False Then
                                ' TestForHeaderFormat returns ConsolidatedHeaderOneByteForm
                                ' whether or not bit 4 is set, so the Select below always takes
                                ' that branch.
                                objDecodedJ1850Message.J1850HeaderFormat = Me.TestForHeaderFormat(bb)
                                bJ1850MessageHeaderFormatFound = True
                            End If


                            Select Case objDecodedJ1850Message.J1850HeaderFormat
                                Case clsSAEJ1850Message.enumJ1850HeaderFormat.ConsolidatedHeaderOneByteForm

                                    If bPriorityFound = False Then
                                        ' Example: header &H68 And &HE0 gives &H60, and shifting
                                        ' right by 5 gives 3.
                                        objDecodedJ1850Message.Priority = (bb And constPriorityMask) >> 5
                                        bPriorityFound = True
                                    End If
                                    ' Example for the three fields read here: header &H68 gives
                                    ' in-frame response &H68 And 8 = 8, addressing mode &H68 And 4
                                    ' = 0, and message type &H68 And &HF = 8.
                                    If bInFrameResponseKBitFound = False Then objDecodedJ1850Message.InFrameResponse = Me.TestInFrameResponse(bb)

                                    If bAddressingModeYBitFound = False Then objDecodedJ1850Message.AddressingMode = Me.TestForAddressMode(bb)

                                    If bMessageTypeSelectFound = False Then objDecodedJ1850Message.MessageType = Me.TestForMessageType(bb)

                                Case Else
                            End Select
                        Else
                            Select Case objDecodedJ1850Message.J1850HeaderFormat

                                Case clsSAEJ1850Message.enumJ1850HeaderFormat.ConsolidatedHeaderOneByteForm
                                    ' Every byte after the header lands here. Bytes that belong to
                                    ' a message leave through Continue For, so the start flags
                                    ' below are cleared only after the checksum or for unhandled
                                    ' message types.
                                    uintHeaderBytes = 3

                                    ' Only these two message types are parsed further. For any
                                    ' other type, the byte after the header does nothing but reach
                                    ' the flag reset below, so the following byte is read as a
                                    ' fresh header.
                                    Select Case objDecodedJ1850Message.MessageType
                                        Case clsSAEJ1850Message.enumMessageType.Required_InFrame_Functional_Broadcast, clsSAEJ1850Message.enumMessageType.Not_Allowed_Functional_Function_Command_Status

                                            If bTargetAddressFound = False Then
                                                objDecodedJ1850Message.TargetAddress = bb
                                                bTargetAddressFound = True
                                                ' Continue For skips the flag reset at the end of
                                                ' the branch, keeping the message open for the next
                                                ' token.
                                                Continue For
                                            ElseIf bSourceAddressFound = False Then
                                                ' The one source byte is stored both as a
                                                ' one-element address array and as the message
                                                ' identifier.
                                                objDecodedJ1850Message.SourceAddress = New Byte() {bb}
                                                objDecodedJ1850Message.ConsolidatedHeaderThreeByteMessageIdentifier = bb
                                                bSourceAddressFound = True
                                                Continue For
                                            ElseIf bEndFound = False Then


                                                ' The first data byte is labelled as the service
                                                ' identifier, but it is still stored in the data
                                                ' bytes as well.
                                                If bServiceIdentifier = False Then
                                                    bServiceIdentifier = True
                                                    objDecodedJ1850Message.ServiceIdentifier = bb
                                                    objDecodedJ1850Message.ServiceIdentifierDescription = DecodeServiceIdentifier(bb)
                                                End If


                                                ' byteData has slots 0 to 6. An eighth data byte
                                                ' before the end test succeeds throws, the exception
                                                ' is caught, and Decode returns False, stopping any
                                                ' later messages in the line.
                                                byteData(intMessageByteCount) = bb

                                                ' The end is found by token position, not by the
                                                ' count of accepted bytes: the last data byte is the
                                                ' one at the second-to-last token, leaving the final
                                                ' token as checksum, or the one whose next token is
                                                ' the CRC so far and is followed by this message's
                                                ' header again. For "68 6A F1 01 00 17" (upper bound
                                                ' 5), data byte 00 is at token 4 = 5 - 1, so 17
                                                ' becomes the checksum.
                                                If intLoop = strDataArray.GetUpperBound(0) - 1 OrElse
                                                    (intLoop + 2 <= strDataArray.GetUpperBound(0) AndAlso UCase(strDataArray(intLoop + 1)) = Crc_sae(byteDataBytes, byteDataBytes.Length - 1).ToString("X2") AndAlso strDataArray(intLoop + 2) = strDataArray(intMessageStartLoop)) Then
                                                    ' Cuts the data buffer to the bytes actually
                                                    ' received. After two data bytes the count is 1, so
                                                    ' slots 0 and 1 are kept.
                                                    ReDim Preserve byteData(intMessageByteCount)
                                                    objDecodedJ1850Message.DataByte = byteData
                                                    bEndFound = True
                                                End If
                                                intMessageByteCount += 1
                                                Continue For
                                            ElseIf bChecksumFound = False Then
                                                ' The checksum is the token after the last data
                                                ' byte. Dropping the spare slot makes Length the
                                                ' exact count of header, address and data bytes. For
                                                ' "68 6A F1 01 00 17" that is five bytes.
                                                objDecodedJ1850Message.Checksum = bb
                                                ReDim Preserve byteDataBytes(byteDataBytes.GetUpperBound(0) - 1)
                                                If bb = Crc_sae(byteDataBytes, byteDataBytes.Length) Then
                                                    objDecodedJ1850Message.ChecksumValid = True

                                                    Dim intLoopData As Integer

                                                    ' The text copy starts at the header token; each
                                                    ' byte is followed by a space, trimmed after.
                                                    For intLoopData = intMessageStartLoop To intLoop
                                                        If Len(strDataArray(intLoopData)) = 2 Then
                                                            If IsNumeric("&H" & strDataArray(intLoopData)) Then
                                                                objDecodedJ1850Message.CompleteMessage = objDecodedJ1850Message.CompleteMessage & strDataArray(intLoopData) & " "
                                                            End If

                                                        End If

                                                    Next
                                                    objDecodedJ1850Message.CompleteMessage = Trim(objDecodedJ1850Message.CompleteMessage)


                                                    ' Subscribers get the object directly. A new object
                                                    ' is made for the next header, so this one is not
                                                    ' reused by Decode.
                                                    RaiseEvent MessageDecoded(objDecodedJ1850Message)
                                                Else
                                                    ' An invalid checksum still yields a full message
                                                    ' with its text, so callers must check ChecksumValid
                                                    ' themselves.
                                                    objDecodedJ1850Message.ChecksumValid = False
                                                    Dim intLoopData As Integer
                                                    For intLoopData = intMessageStartLoop To intLoop
                                                        If Len(strDataArray(intLoopData)) = 2 Then
                                                            If IsNumeric("&H" & strDataArray(intLoopData)) Then
                                                                objDecodedJ1850Message.CompleteMessage = objDecodedJ1850Message.CompleteMessage & strDataArray(intLoopData) & " "
                                                            End If

                                                        End If

                                                    Next
                                                    objDecodedJ1850Message.CompleteMessage = Trim(objDecodedJ1850Message.CompleteMessage)
                                                    RaiseEvent MessageDecoded(objDecodedJ1850Message)
                                                End If
                                                ' Clears the per-message flags. Control then falls
                                                ' through to the start-flag reset, so the next
                                                ' accepted byte starts a new message.
                                                bSourceAddressFound = False
                                                bTargetAddressFound = False
                                                bEndFound = False
                                                bChecksumFound = False
                                                bServiceIdentifier = False
                                                byteBuffer = Nothing
                                                intMessageByteCount = 0
                                                ' Restores the one-spare-slot array and the
                                                ' seven-slot data buffer for the next message.
                                                ReDim byteDataBytes(0)
                                                ReDim byteData(6)
                                            End If
                                    End Select

                                Case clsSAEJ1850Message.enumJ1850HeaderFormat.SingleByteHeader
                            End Select


                            ' Reached after a checksum byte, or for a byte following the header of
                            ' an unhandled message type. Either way, the next accepted byte is
                            ' treated as a header.
                            bStartFound = False
                            bJ1850MessageHeaderFormatFound = False
                            bPriorityFound = False
                            bInFrameResponseKBitFound = False
                            bAddressingModeYBitFound = False
                            bMessageTypeSelectFound = False
                        End If
                    End If
                End If

            Next
            ' A message still waiting for its end or checksum when the tokens run out is dropped
            ' without an event.
            Return True
        Catch ex As Exception
            ' Any exception ends the walk here. Events already raised for earlier messages in the
            ' same line stand.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests bit 4 of the header byte. Both branches return the same format, so the result does not
    ''' depend on the byte.
    ''' </summary>
    Private Function TestForHeaderFormat(ByVal byteToTest As Byte) As clsSAEJ1850Message.enumJ1850HeaderFormat
        Dim bolValue As Boolean
        bolValue = Convert.ToBoolean(byteToTest And constHeaderMask)

        If bolValue = True Then
            Return clsSAEJ1850Message.enumJ1850HeaderFormat.ConsolidatedHeaderOneByteForm
        Else
            Return clsSAEJ1850Message.enumJ1850HeaderFormat.ConsolidatedHeaderOneByteForm
        End If
    End Function

    Private Function TestInFrameResponse(ByVal byteToTest As Byte) As clsSAEJ1850Message.enumInFrameResponse
        Return byteToTest And constInFrameResponseKBitMask
    End Function

    Private Function TestForAddressMode(ByVal byteToTest As Byte) As clsSAEJ1850Message.enumAddressingMode
        Return byteToTest And constAddressingTypeYBitMask
    End Function

    Private Function TestForMessageType(ByVal byteToTest As Byte) As clsSAEJ1850Message.enumMessageType
        Return byteToTest And constMessageTypeYZZBitsMask
    End Function

    ''' <summary>
    ''' Adds the byte to the running total and returns the low eight bits of the sum. For example,
    ''' adding &amp;HF0 and then &amp;H20 gives &amp;H110 Mod 256 = &amp;H10. Call ResetChecksum
    ''' before each new sequence.
    ''' </summary>
    Private Function CalculateChecksum(ByVal byteToAdd As Byte) As Byte
        'Caulculate the checksum value
        lngChecksumCount += byteToAdd

        'Obtain the remainder of the checksum
        Return lngChecksumCount Mod 256
    End Function

    Private Function ResetChecksum()
        lngChecksumCount = 0
    End Function

    ''' <summary>
    ''' SAE J1850 CRC-8 with polynomial &amp;H1D, an initial value of &amp;HFF and a complemented
    ''' result, taken over Data(0) to Data(length - 1). Decode calls it with the current byte count
    ''' both in the end test and at the checksum.
    ''' </summary>
    Public Function Crc_sae(ByRef Data As Byte(), ByVal length As Byte) As Byte

        Dim Crc As Integer = 255
        Dim I As Integer, J As Integer
        length = length - 1
        For I = 0 To length
            ' Example first step: &HFF Xor &H68 = &H97. Bit 7 is set, so the shift gives &H12E,
            ' and the Xor with &H1D gives &H133. Only the low eight bits feed the next bit test.
            Crc = Crc Xor Data(I)
            For J = 0 To 7
                If (Crc And &H80) <> 0 Then
                    Crc = Crc << 1
                    Crc = Crc Xor &H1D
                Else
                    Crc = Crc << 1
                End If
            Next J
        Next I
        ' Crc is an Integer, so bits shifted past bit 7 pile up above it. They never reach the bit
        ' 7 test, and the final And &HFF discards them.
        Crc_sae = (Not Crc) And &HFF

    End Function
    Private Function ResetMessage()

    End Function


    ''' <summary>
    ''' Maps a node address to a category label by inclusive decimal ranges, matching the first Case
    ''' in order. For example, &amp;HF1 = 241 falls in 240 To 253, giving the off-board tester
    ''' label.
    ''' </summary>
    Private Function DecodeAddress(ByVal byteToDecode As Byte) As String
        Select Case byteToDecode
            Case 0 To 15
                Return "Integration/Manufacturer Expansion"
            Case 16 To 23
                Return "Engine(Controllers)"
            Case 24 To 31
                Return "Transmission Controllers"
            Case 32 To 39
                Return "Integration/Manufacturer Expansion"
            Case 40 To 47
                Return "Brake Controllers"
            Case 48 To 55
                Return "Steering Controllers"
            Case 56 To 63
                Return "Suspension Controllers"
            Case 64 To 87
                Return "Integration/Manufacturer Expansion"
            Case 88 To 95
                Return "Restraints"
            Case 96 To 111
                Return "Driver Information/Displays"
            Case 112 To 127
                Return "Lightning"
            Case 128 To 143
                Return "Entertainment/Audio"
            Case 144 To 151
                Return "Personal Communication"
            Case 152 To 159
                Return "Climate Control (HVAC)"
            Case 160 To 191
                Return "Convenience (Doors,Seats,Windows,etc)"
            Case 192 To 199
                Return "Security"
            Case 200 To 207
                Return "Future(Expansion)"
            Case 208 To 239
                Return "Manufacturer Specific"
            Case 240 To 253
                Return "Off-Board Tester/Diagnostic Tools"
            Case 254
                Return "All Nodes"
            Case 255
                Return "Null Nodes"
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' The first matching Case wins. For example, &amp;H41 falls in &amp;H40 To &amp;H4F, while
    ''' &amp;H50 lies outside it and gets its own label. A value that matches nothing, such as
    ''' &amp;H3C, falls to the empty Case Else, and the function returns Nothing.
    ''' </summary>
    Private Function DecodeServiceIdentifier(ByVal byteToDecode As Byte) As String

        Select Case byteToDecode
            Case &H7F
                Return "Negative Response"
            Case &H0 To &HF
                Return "SAE J1979 Request"
            Case &H40 To &H4F
                Return "SAE J1979 Response"
            Case &H90 To &H9F
                Return "Request reserved for future exp. as needed"
            Case &HD0 To &HDF
                Return "Response reserved for future exp. as needed"
            Case &HA0 To &HBF
                Return "Request defined by vehicle manufacturer"
            Case &HE0 To &HFF
                Return "Response defined by vehicle manufacturer"
            Case &H81
                Return "startCommunication"
            Case &HC1
                Return "startCommunicationResponse"
            Case &H82
                Return "stopCommunication"
            Case &HC2
                Return "stopCommunicationResponse"
            Case &H83
                Return "accessTimingParemeter"
            Case &HC3
                Return "accessTimingParemeterResponse"
            Case &H10
                Return "startDiagnosticSession"
            Case &H50
                Return "startDiagnosticSessionResponse"
            Case &H11
                Return "ecuReset"
            Case &H51
                Return "ecuResetResponse"
            Case &H12
                Return "readFreezeFrameData"
            Case &H52
                Return "readFreezeFrameDataResponse"
            Case &H13
                Return "readDiagnosticTroubleCodes"
            Case &H53
                Return "readDiagnosticTroubleCodesResponse"
            Case &H14
                Return "clearDiagnosticInformation"
            Case &H54
                Return "clearDiagnosticInformationResponse"
            Case &H17
                Return "readStatusOfDiagnosticTroubleCodes"
            Case &H57
                Return "readStatusOfDiagnosticTroubleCodesResponse"
            Case &H18
                Return "readDiagnosticTroubleCodesByStatus"
            Case &H58
                Return "readDiagnosticTroubleCodesByStatusResponse"
            Case &H1A
                Return "readEcuIdentification"
            Case &H5A
                Return "readEcuIdentificationResponse"
            Case &H20
                Return "stopDiagnosticSession"
            Case &H60
                Return "stopDiagnosticSessionResponse"
            Case &H21
                Return "readDataByLocalIdentifier"
            Case &H61
                Return "readDataByLocalIdentifierResponse"
            Case &H22
                Return "readDataByCommonIdentifier"
            Case &H62
                Return "readDataByCommonIdentifierReponse"
            Case &H23
                Return "readMemoryByAddress"
            Case &H63
                Return "readMemoryByAddressResponse"
            Case &H26
                Return "setDataRates"
            Case &H66
                Return "setDataRatesResponse"
            Case &H27
                Return "securityAccess"
            Case &H67
                Return "securityAccessReponse"
            Case &H2C
                Return "DynamicallyDefineLocalIdentifier"
            Case &H6C
                Return "DynamicallyDefineLocalIdentifierResponse"
            Case &H2E
                Return "writeDataByCommonIdentifier"
            Case &H6E
                Return "writeDataByCommonIdentifierResponse"
            Case &H2F
                Return "inputOutputControlByCommonIdentifier"
            Case &H6F
                Return "inputOutputControlByCommonIdentifierResponse"
            Case &H30
                Return "inputOutputControlByLocalIdentifier"
            Case &H70
                Return "inputOutputControlByLocalIdentifierResponse"
            Case &H31
                Return "startRoutineByLocalIdentifier"
            Case &H71
                Return "startRoutineByLocalIdentifierReponse"
            Case &H32
                Return "stopRoutineByLocalIdentifier"
            Case &H72
                Return "stopRoutineByLocalIdentifierResponse"
            Case &H33
                Return "requestRoutineResultsByLocalIdentifier"
            Case &H73
                Return "requestRoutineResultsByLocalIdentifierResponse"
            Case &H34
                Return "requestDownload"
            Case &H74
                Return "requestDownloadResponse"
            Case &H35
                Return "requestUpload"
            Case &H75
                Return "requestUploadResponse"
            Case &H36
                Return "transferData"
            Case &H76
                Return "transferDataResponse"
            Case &H37
                Return "requestTransferExit"
            Case &H77
                Return "requestTransferExitResponse"
            Case &H38
                Return "startRoutineByAddress"
            Case &H78
                Return "startRoutineByAddressResponse"
            Case &H39
                Return "stopRoutineByAddress"
            Case &H79
                Return "stopRoutineByAddressResponse"
            Case &H3A
                Return "requestRoutineResultsByAddress"
            Case &H7A
                Return "requestRoutineResultsByAddressResponse"
            Case &H3B
                Return "writeDataByLocalIdentifier"
            Case &H7B
                Return "writeDataByLocalIdentifierResponse"
            Case &H3D
                Return "writeMemoryByAddress"
            Case &H7D
                Return "writeMemoryByAddressResponse"
            Case &H3E
                Return "testerPresent"
            Case &H7E
                Return "testerPresentResponse"
            Case &H80
                Return "escCode (Not part of Diagnostic Services Specification; KWP 2000 only)"
            Case &HC0
                Return "escCodeResponse (Not part of Diagnostic Services Specification; KWP 2000 only)"
            Case Else

        End Select

    End Function


End Class
