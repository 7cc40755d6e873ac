''' <summary>
''' Splits a line of space-separated two-digit hex tokens into ISO 9141 frames and raises
''' MessageDecoded with a clsISO9141Message for each frame that reaches its checksum byte. Decode
''' makes one pass over the tokens. It waits for a 0x48 or 0x68 header, then takes a target address,
''' a source address, data bytes and finally a checksum. A running byte sum is kept in
''' lngChecksumCount through CalculateChecksum and ResetChecksum. Because the frames carry no length
''' byte, the end of the data is inferred from token positions and that running sum, and the private
''' lookup helpers turn address and service identifier bytes into description text stored on the
''' message.
''' </summary>
Friend Class clsDecodeISO9141
    Implements IOBDDecoderFactory
    Private Const HEADER_BYTES As Integer = 3

    Private dmDetectionMethod As enumDetectionMethod
    ''' <summary>
    ''' Holds the trimmed text of the latest Decode call, so InputString returns what was last
    ''' decoded unless a caller sets it afterwards.
    ''' </summary>
    Private strRawELMData As String
    Private bEOL As Boolean
    ''' <summary>
    ''' Running sum of the current frame's bytes, kept as a Long so adding many bytes cannot
    ''' overflow a Byte; it is reduced to 0-255 only when read in CalculateChecksum.
    ''' </summary>
    Private lngChecksumCount As Long

    ''' <summary>
    ''' Raised once for every frame whose checksum token is reached, whether or not the checksum
    ''' matches, so handlers must read ChecksumValid.
    ''' </summary>
    Public Event MessageDecoded As IOBDDecoderFactory.MessageDecodedEventHandler Implements IOBDDecoderFactory.MessageDecoded

    ''' <summary>
    ''' TestForAddressMode in this class yields only ExceptionModeCARB or PhysicalAddressing.
    ''' </summary>
    Public Enum enumAddressMode
        NoAddressInformation = 0
        ExceptionModeCARB = 1
        PhysicalAddressing = 2
        FunctionalAddressing = 3
    End Enum

    Public Enum enumDetectionMethod
        CompleteMessagesOnly = 0
        ValidHeaderOnly = 1
        UseKeywords = 2
    End Enum

    Public Property DetectionMethod() As enumDetectionMethod
        Get
            Return dmDetectionMethod
        End Get
        Set(value As enumDetectionMethod)
            dmDetectionMethod = value
        End Set
    End Property

    Public Property InputString() As String
        Get
            Return strRawELMData
        End Get
        Set(value As String)
            strRawELMData = value
        End Set
    End Property

    ReadOnly Property EOL() As Boolean
        Get
            Return bEOL
        End Get
    End Property

    ''' <summary>
    ''' A state machine over the flags below: header, target, source, data, then checksum. After
    ''' each checksum all flags are cleared, so one string can yield several frames. It returns True
    ''' even when no frame was found, and a frame cut off before its checksum is dropped without an
    ''' event.
    ''' </summary>
    Public Function Decode(ByVal StringToDecode As String) As Boolean Implements IOBDDecoderFactory.Decode
        Dim lngCounter As Integer
        Dim lngHexCounter As Integer

        Dim lngStartCounter As Integer
        Dim lngEndCounter As Integer

        Dim bytValue As Byte
        Dim bHeaderFound As Boolean
        Dim bTargetAddressFound As Boolean
        Dim bSourceAddressFound As Boolean
        Dim bDataByteCountOK As Boolean
        Dim bFirstDataBytefound As Boolean
        Dim bCheckSumByteFound As Boolean
        Dim bytData() As Byte
        Dim bytChecksum As Byte

        Dim objISO9141Message As clsISO9141Message

        Try
            lngHexCounter = 0
            ' Seven slots (indices 0 to 6) hold the data bytes. A frame reaching an eighth data
            ' byte indexes past the array, and the Catch turns that into a False return, although
            ' events already raised for earlier frames stay delivered.
            ReDim bytData(6)

            strRawELMData = Trim(StringToDecode)

            ' Convert the passed String into the RawMessage Array
            Dim astrRawMessage() As String = Split(strRawELMData, " ")

            ' lngChecksumCount is a field, so a sum left by an earlier call that stopped mid-frame
            ' would otherwise leak into this one.
            Call ResetChecksum()
            For lngCounter = astrRawMessage.GetLowerBound(0) To astrRawMessage.GetUpperBound(0)
                ' Tokens that are not exactly two characters, such as the empty ones produced by
                ' double spaces, are skipped without touching the state, but they still occupy
                ' positions that the end-of-data lookahead counts.
                If Len(astrRawMessage(lngCounter)) = 2 Then
                    ' If this is an hexidecimal char
                    If IsNumeric("&H" & astrRawMessage(lngCounter)) Then
                        bytValue = "&H" & astrRawMessage(lngCounter)

                        ' Collect the Checksum only if it has not yet been found
                        If bCheckSumByteFound = False Then
                            ' Header, addresses and data are all summed. Once the data has ended,
                            ' bytChecksum is frozen, so the checksum token is compared with the
                            ' sum rather than added to it.
                            bytChecksum = CalculateChecksum(bytValue)
                        End If

                        If bHeaderFound = False Then
                            ' A fresh message object is made for every byte until a header is
                            ' seen, so bytes before the header are dropped from the message and
                            ' from the running sum.
                            objISO9141Message = New clsISO9141Message

                            ' This should be 0x48
                            If bytValue = &H48 Or bytValue = &H68 Then
                                ' The header byte is already part of the sum, because
                                ' CalculateChecksum ran before this test.
                                objISO9141Message.HeaderType = bytValue
                                bHeaderFound = True
                                ' CompleteMessage is built from the header through the checksum.
                                lngStartCounter = lngCounter
                            Else
                                ' Clearing the sum for every rejected byte means the next accepted
                                ' header starts the frame's sum from zero.
                                Call ResetChecksum()
                            End If
                        Else
                            ' Target Address
                            If bTargetAddressFound = False Then
                                objISO9141Message.TargetAddress = bytValue
                                objISO9141Message.TargetAddressDescription = DecodeAddress(bytValue)
                                ' The address mode is chosen from the target byte alone; for
                                ' example, 0x6B gives ExceptionModeCARB.
                                objISO9141Message.AddressMode = TestForAddressMode(bytValue)
                                bTargetAddressFound = True
                            Else
                                ' Source Address
                                If bSourceAddressFound = False Then
                                    ' The source address is stored as a one-element array rather
                                    ' than as a single byte.
                                    Dim bytSourceAddress(0) As Byte
                                    bytSourceAddress(0) = bytValue
                                    objISO9141Message.SourceAddress = bytSourceAddress
                                    objISO9141Message.SourceAddressDescription = DecodeAddress(bytValue)
                                    bSourceAddressFound = True
                                Else
                                    ' Get the DataBytes
                                    If bCheckSumByteFound = False Then
                                        ' Service Identifier - Decode the 1st Data Byte as this is this service identifer
                                        If bFirstDataBytefound = False Then
                                            bFirstDataBytefound = True
                                            ' The first data byte serves as the service identifier
                                            ' and is still stored as bytData(0) below.
                                            objISO9141Message.ServiceIdentifier = bytValue
                                            objISO9141Message.ServiceIdentifierDescription = DecodeServiceIdentifier(bytValue)
                                        End If

                                        bytData(lngHexCounter) = bytValue

                                        ' There is no length byte. The data ends at the token before
                                        ' the line's last, or where the next token is this message's
                                        ' checksum and the one after it repeats its header. For
                                        ' "48 6B 10 41 00 04 48 6B 18 ..." 00 ends the data, since 04
                                        ' is the sum so far and 48 follows it.
                                        If lngCounter = astrRawMessage.GetUpperBound(0) - 1 OrElse
                                            (lngCounter + 2 <= astrRawMessage.GetUpperBound(0) AndAlso UCase(astrRawMessage(lngCounter + 1)) = bytChecksum.ToString("X2") AndAlso astrRawMessage(lngCounter + 2) = astrRawMessage(lngStartCounter)) Then
                                            ' Either end rule fires on the current data byte. The
                                            ' next token is upper-cased before it is matched
                                            ' against the two-digit uppercase hex of the sum,
                                            ' while the repeated header is matched as exact text.
                                            ' For "48 6B 10 41 00 04", data ends at 00 with
                                            ' lngHexCounter = 1, so the array is trimmed to the
                                            ' two bytes 41 00.
                                            ReDim Preserve bytData(lngHexCounter)
                                            objISO9141Message.DataByte = bytData
                                            ' From here the next hex token is routed to the
                                            ' checksum branch instead of the data.
                                            bCheckSumByteFound = True
                                        End If
                                        lngHexCounter = lngHexCounter + 1
                                    Else
                                        ' If we reach here then we are ready to decode the Checksum value
                                        If bDataByteCountOK = False Then
                                            ' bDataByteCountOK stays False throughout Decode, so
                                            ' the first hex token after the data is always taken
                                            ' as the checksum.
                                            objISO9141Message.Checksum = bytValue

                                            ' Example: 48 6B 10 41 0D 20 sums to
                                            ' 72+107+16+65+13+32 = 305, and 305 Mod 256 = 49 =
                                            ' 0x31, so a checksum token of 31 marks the frame
                                            ' valid.
                                            If bytValue = bytChecksum Then
                                                objISO9141Message.ChecksumValid = True
                                                ' Raise a MessageDecoded Event
                                                For lngEndCounter = lngStartCounter To lngCounter
                                                    If Len(astrRawMessage(lngEndCounter)) = 2 Then
                                                        ' If this is an hexidecimal char
                                                        If IsNumeric("&H" & astrRawMessage(lngEndCounter)) Then
                                                            objISO9141Message.CompleteMessage = objISO9141Message.CompleteMessage & astrRawMessage(lngEndCounter) & " "
                                                        End If
                                                    End If
                                                Next
                                                objISO9141Message.CompleteMessage = Trim(objISO9141Message.CompleteMessage)
                                                RaiseEvent MessageDecoded(objISO9141Message)
                                            Else
                                                ' An invalid frame still gets its full text and is
                                                ' still raised, so a listener can log the bad bytes.
                                                objISO9141Message.ChecksumValid = False
                                                For lngEndCounter = lngStartCounter To lngCounter
                                                    If Len(astrRawMessage(lngEndCounter)) = 2 Then
                                                        ' If this is an hexidecimal char
                                                        If IsNumeric("&H" & astrRawMessage(lngEndCounter)) Then
                                                            objISO9141Message.CompleteMessage = objISO9141Message.CompleteMessage & astrRawMessage(lngEndCounter) & " "
                                                        End If
                                                    End If
                                                Next

                                                objISO9141Message.CompleteMessage = Trim(objISO9141Message.CompleteMessage)
                                                ' Raise a MessageDecoded Event
                                                RaiseEvent MessageDecoded(objISO9141Message)
                                            End If
                                            ' Every flag, the data buffer, its index and both
                                            ' checksum values are cleared so the next header
                                            ' starts a fresh frame; the next byte also creates a
                                            ' new message object.
                                            bHeaderFound = False
                                            bTargetAddressFound = False
                                            bSourceAddressFound = False
                                            bDataByteCountOK = False
                                            bCheckSumByteFound = False
                                            bytChecksum = 0
                                            bFirstDataBytefound = False
                                            lngHexCounter = 0
                                            ReDim bytData(6)
                                            Call ResetChecksum()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Reaching here only means no exception occurred, not that any frame was decoded.
            Return True
        Catch ex As Exception
            ' Any conversion or indexing failure ends the pass and discards the frame in progress.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the target bytes 0x6A and 0x6B count as the exception mode; every other byte is
    ''' reported as physical addressing.
    ''' </summary>
    Private Function TestForAddressMode(ByVal byteToTest As Byte) As enumAddressMode
        Select Case byteToTest
            Case &H6AS, &H6BS
                Return enumAddressMode.ExceptionModeCARB
            Case Else
                Return enumAddressMode.PhysicalAddressing
                'see SAE J1939 for Functional Addressing Info
        End Select
    End Function

    ''' <summary>
    ''' Tests the low six bits of a format byte: 0x83 And 0x3F = 3 gives True, while 0xC0 And 0x3F =
    ''' 0 gives False.
    ''' </summary>
    Private Function TestForLengthInFormatByte(ByVal byteToTest As Byte) As Boolean
        If (byteToTest And &H3FS) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops the top two bits and returns the low six, so 0x83 gives a length of 3 and the largest
    ''' possible value is 63.
    ''' </summary>
    Private Function GetLengthFromFormatByte(ByVal byteToTest As Byte) As Byte
        Return (byteToTest And &H3FS)
    End Function

    ''' <summary>
    ''' A length byte of zero is taken to mean that no length is present.
    ''' </summary>
    Private Function TestForLengthInLengthByte(ByVal byteToTest As Byte) As Boolean
        If byteToTest > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True for exactly the six bytes listed, from 0x10 to 0xF1; any other byte gives False.
    ''' </summary>
    Private Function TestForPhysicalAddress(ByVal byteToTest As Byte) As Boolean
        Select Case byteToTest
            Case &H10S
                Return True
            Case &H18S
                Return True
            Case &H28S
                Return True
            Case &H58S
                Return True
            Case &HFCS
                Return True
            Case &HF1S
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function TestForFunctionalAddress(ByVal byteToTest As Byte) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds the byte to the running sum and returns its low byte. For example, 0x48 + 0x6B = 179 =
    ''' 0xB3, then adding 0x10 gives 195 = 0xC3.
    ''' </summary>
    Private Function CalculateChecksum(ByVal byteToAdd As Byte) As Byte
        lngChecksumCount = lngChecksumCount + byteToAdd
        Return lngChecksumCount Mod 256
    End Function

    ''' <summary>
    ''' Zeroes the running sum. Decode calls it before the loop, after every byte rejected as a
    ''' header and after each checksum, so each frame's sum starts at its header.
    ''' </summary>
    Private Function ResetChecksum()
        lngChecksumCount = 0
    End Function

    Private Function ResetMessage()

    End Function

    ''' <summary>
    ''' The ranges run contiguously from 0 to 255, so every byte lands in a named case and the empty
    ''' Case Else is never reached. For example, 0x10 = 16 gives the engine entry and 0xF1 = 241 the
    ''' off-board tester entry.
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
    ''' The first matching Case wins, and 127 is tested before the ranges. None of the single codes
    ''' further down fall inside a range, so none is hidden; for example, 0x41 = 65 gives the J1979
    ''' response while 0x50 = 80 reaches startDiagnosticSessionResponse. Unlisted values such as
    ''' 0x16 fall to the empty Case Else and return Nothing.
    ''' </summary>
    Private Function DecodeServiceIdentifier(ByVal byteToDecode As Byte) As String
        Select Case byteToDecode
            Case 127
                Return "Negative Response"
            Case 0 To 15
                Return "SAE J1979 Request"
            Case 64 To 79
                Return "SAE J1979 Response"
            Case 144 To 159
                Return "Request reserved for future exp. as needed"
            Case 208 To 223
                Return "Response reserved for future exp. as needed"
            Case 160 To 191
                Return "Request defined by vehicle manufacturer"
            Case 224 To 255
                Return "Response defined by vehicle manufacturer"
            Case &H81S
                Return "startCommunication"
            Case &HC1S
                Return "startCommunicationResponse"
            Case &H82S
                Return "stopCommunication"
            Case &HC2S
                Return "stopCommunicationResponse"
            Case &H83S
                Return "accessTimingParemeter"
            Case &HC3S
                Return "accessTimingParemeterResponse"
            Case &H10S
                Return "startDiagnosticSession"
            Case &H50S
                Return "startDiagnosticSessionResponse"
            Case &H11S
                Return "ecuReset"
            Case &H51S
                Return "ecuResetResponse"
            Case &H12S
                Return "readFreezeFrameData"
            Case &H52S
                Return "readFreezeFrameDataResponse"
            Case &H13S
                Return "readDiagnosticTroubleCodes"
            Case &H53S
                Return "readDiagnosticTroubleCodesResponse"
            Case &H14S
                Return "clearDiagnosticInformation"
            Case &H54S
                Return "clearDiagnosticInformationResponse"
            Case &H17S
                Return "readStatusOfDiagnosticTroubleCodes"
            Case &H57S
                Return "readStatusOfDiagnosticTroubleCodesResponse"
            Case &H18S
                Return "readDiagnosticTroubleCodesByStatus"
            Case &H58S
                Return "readDiagnosticTroubleCodesByStatusResponse"
            Case &H1AS
                Return "readEcuIdentification"
            Case &H5AS
                Return "readEcuIdentificationResponse"
            Case &H20S
                Return "stopDiagnosticSession"
            Case &H60S
                Return "stopDiagnosticSessionResponse"
            Case &H21S
                Return "readDataByLocalIdentifier"
            Case &H61S
                Return "readDataByLocalIdentifierResponse"
            Case &H22S
                Return "readDataByCommonIdentifier"
            Case &H62S
                Return "readDataByCommonIdentifierReponse"
            Case &H23S
                Return "readMemoryByAddress"
            Case &H63S
                Return "readMemoryByAddressResponse"
            Case &H26S
                Return "setDataRates"
            Case &H66S
                Return "setDataRatesResponse"
            Case &H27S
                Return "securityAccess"
            Case &H67S
                Return "securityAccessReponse"
            Case &H2CS
                Return "DynamicallyDefineLocalIdentifier"
            Case &H6CS
                Return "DynamicallyDefineLocalIdentifierResponse"
            Case &H2ES
                Return "writeDataByCommonIdentifier"
            Case &H6ES
                Return "writeDataByCommonIdentifierResponse"
            Case &H2FS
                Return "inputOutputControlByCommonIdentifier"
            Case &H6FS
                Return "inputOutputControlByCommonIdentifierResponse"
            Case &H30S
                Return "inputOutputControlByLocalIdentifier"
            Case &H70S
                Return "inputOutputControlByLocalIdentifierResponse"
            Case &H31S
                Return "startRoutineByLocalIdentifier"
            Case &H71S
                Return "startRoutineByLocalIdentifierReponse"
            Case &H32S
                Return "stopRoutineByLocalIdentifier"
            Case &H72S
                Return "stopRoutineByLocalIdentifierResponse"
            Case &H33S
                Return "requestRoutineResultsByLocalIdentifier"
            Case &H73S
                Return "requestRoutineResultsByLocalIdentifierResponse"
            Case &H34S
                Return "requestDownload"
            Case &H74S
                Return "requestDownloadResponse"
            Case &H35S
                Return "requestUpload"
            Case &H75S
                Return "requestUploadResponse"
            Case &H36S
                Return "transferData"
            Case &H76S
                Return "transferDataResponse"
            Case &H37S
                Return "requestTransferExit"
            Case &H77S
                Return "requestTransferExitResponse"
            Case &H38S
                Return "startRoutineByAddress"
            Case &H78S
                Return "startRoutineByAddressResponse"
            Case &H39S
                Return "stopRoutineByAddress"
            Case &H79S
                Return "stopRoutineByAddressResponse"
            Case &H3AS
                Return "requestRoutineResultsByAddress"
            Case &H7AS
                Return "requestRoutineResultsByAddressResponse"
            Case &H3BS
                Return "writeDataByLocalIdentifier"
            Case &H7BS
                Return "writeDataByLocalIdentifierResponse"
            Case &H3DS
                Return "writeMemoryByAddress"
            Case &H7DS
                Return "writeMemoryByAddressResponse"
            Case &H3ES
                Return "testerPresent"
            Case &H7ES
                Return "testerPresentResponse"
            Case &H80S
                Return "escCode (Not part of Diagnostic Services Specification; KWP 2000 only)"
            Case &HC0S
                Return "escCodeResponse (Not part of Diagnostic Services Specification; KWP 2000 only)"
            Case Else

        End Select
    End Function

End Class
