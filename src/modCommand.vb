''' <summary>
''' Builds framed command packets and exchanges them with a device over FrmMain.SerialPort1 to read
''' and write EEPROM pages, program the FPGA flash, the RF remote CPU and the main CPU, and restart
''' the main CPU. The update routines open the port, run a fixed sequence of steps and close it on
''' success, setting pErrCode before each stage so a False result leaves the code of the stage that
''' failed. Every packet goes through fncSendBinary or fncSendBinary_erasePage, which write the
''' frame and pump DoEvents until code run during DoEvents fills the shared RxBuffer and
''' RxReceivedIndex and changes ComStatus. Before each send the caller clears RxBuffer and resets
''' RxReceivedIndex and ReadRequestByteCount. Reply data must be copied out of RxBuffer right after
''' the send returns, before the next exchange overwrites it.
''' </summary>
Module modCommand

    ''' <summary>
    ''' Result of a single erase exchange: ACK and NAK come from the reply status byte, TIMEOUT from
    ''' ComStatus, and NG covers any other outcome or an exception.
    ''' </summary>
    Private Enum E_RCV As Short
        ACK
        NAK
        TIMEOUT
        NG
    End Enum

    ''' <summary>
    ''' Reads one 32-byte page from the EEPROM selected by type at readAdr into pData, which must
    ''' hold at least 32 elements. Returns True only when the device ACKs; any exception, including
    ''' an out-of-range address, is caught by On Error and yields False.
    ''' </summary>
    Public Function SubPageReadTXEepRom(ByVal type As Integer, ByVal readAdr As Integer, ByRef pData() As Byte) As Boolean
        Dim i As Integer
        Dim send As Boolean = False

        Dim bin(6) As Byte
        Dim byteData(1) As Byte

        On Error GoTo L1

        ' Frame header: byte 0 is &H2, and bytes 1-2 give the big-endian count of bytes after byte
        ' 2 (here 4, bytes 3 to 6). Byte 3 is 3 in the EEPROM frames, and byte 4 is the command.
        bin(0) = &H2
        bin(1) = &H0
        bin(2) = &H4
        bin(3) = &H3
        ' Types 1, 3, 4, 5, 6, 9, 10 and 14 use the TX page-read command and type 2 the RX1 one;
        ' any other type returns False without sending.
        Select Case type
            Case 1, 3, 4, 5, 6, 9, 10, 14
                bin(4) = CMD_TX_READ_EEPROM_PAGE
            Case 2
                bin(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                send = False
                GoTo L1
        End Select
        ' The address goes out high byte first: readAdr &H1234 gives bin(5) = &H12 and bin(6) =
        ' &H34. Values above &HFFFF overflow the Byte conversion and end at L1.
        byteData(0) = readAdr \ 256
        byteData(1) = readAdr Mod 256
        bin(5) = byteData(0)
        bin(6) = byteData(1)

        ' Zero the shared receive buffer and reset the receive index and expected count, so bytes
        ' left from an earlier reply are not read as this one.
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        ' fncSendBinary returns 1 after its retries run out or on an exception; the port is then
        ' closed and the function returns False.
        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            send = False
            Exit Function
        End If
        '返信データコピー
        For i = 0 To 31
            ' On ACK fncSendBinary leaves RxBuffer intact. Page data starts at index 4, after the
            ' &H2 start byte, the two length bytes and the status byte.
            pData(i) = RxBuffer(4 + i)
        Next
        send = True

        Return send
L1:
        Return False
    End Function

    ''' <summary>
    ''' Reads 8 bytes at readAdr from the main EEPROM into pData, which needs at least 8 elements.
    ''' Returns True on ACK, and False on a failed send or any exception.
    ''' </summary>
    Public Function SubPageReadMainEepRom(ByVal readAdr As Integer, ByRef pData() As Byte) As Boolean
        Dim i As Integer
        Dim send As Boolean = False

        Dim bin(6) As Byte
        Dim byteData(1) As Byte

        On Error GoTo L0

        bin(0) = &H2
        bin(1) = &H0
        bin(2) = &H4
        bin(3) = &H3
        bin(4) = CMD_READ_MAIN_EEPROM_PAGE
        byteData(0) = readAdr \ 256
        byteData(1) = readAdr Mod 256
        ' Unlike the TX read, this command takes the address low byte first: readAdr &H1234 sends
        ' bin(5) = &H34 and bin(6) = &H12.
        bin(5) = byteData(1)
        bin(6) = byteData(0)

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            send = False
            Exit Function
        End If
        '返信データコピー
        For i = 0 To 7
            pData(i) = RxBuffer(4 + i)
        Next
        send = True

        Return send
L0:
        Return False
    End Function

    ''' <summary>
    ''' Writes 8 bytes from writeData, which must have at least 8 elements, to the main EEPROM at
    ''' writeAdr. It uses the same low-byte-first address order as the main EEPROM read. Only the
    ''' ACK is checked; no reply data is read.
    ''' </summary>
    Public Function SubPageWriteMainEepRom(ByVal writeAdr As Integer, ByVal writeData() As Byte) As Boolean
        Dim i As Integer
        Dim send As Boolean = False

        Dim bin(14) As Byte
        Dim byteData(2) As Byte

        On Error GoTo L0

        bin(0) = &H2
        bin(1) = &H0
        ' Length &HC is the 12 bytes from index 3 to 14: selector, command, two address bytes and
        ' eight data bytes.
        bin(2) = &HC
        bin(3) = &H3
        bin(4) = CMD_WRITE_MAIN_EEPROM_PAGE
        byteData(0) = writeAdr \ 256
        byteData(1) = writeAdr Mod 256
        bin(5) = byteData(1)
        bin(6) = byteData(0)

        For i = 0 To 7
            bin(7 + i) = writeData(i)
        Next i

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            send = False
            Exit Function
        End If
        send = True

        Return send
L0:
        Return False
    End Function

    ''' <summary>
    ''' Sends the page-read frame for type at srcAdr and turns the reply into a list of 16-bit
    ''' addresses in pReadAdr. There is no On Error here, so an exception such as an address above
    ''' &amp;HFFFF reaches the caller.
    ''' </summary>
    Public Function SubSendReadEepromPage_Address(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pReadAdr() As Integer) As Boolean
        Dim i As Integer
        Dim num As Integer
        Dim send As Boolean = True

        Dim bin(6) As Byte
        Dim byteData(2) As Byte

        bin(0) = &H2
        bin(1) = &H0
        bin(2) = &H4
        bin(3) = &H3
        Select Case type
            Case 1, 3, 4, 5, 6, 9, 10, 14
                bin(4) = CMD_TX_READ_EEPROM_PAGE
            Case 2
                bin(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                send = False
                GoTo L0
        End Select
        byteData(0) = srcAdr \ 256
        byteData(1) = srcAdr Mod 256
        bin(5) = byteData(0)
        bin(6) = byteData(1)

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            send = False
        Else
            '取得バイト数を配列の上限とし配列を作成
            num = RxBuffer(4)
            ' RxBuffer(4) is used as the upper bound, so ReDim gives num + 1 slots. A value of 2
            ' yields entries 0 to 2, read from bytes 5 to 10.
            ReDim pReadAdr(num)

            '返信データをコピー
            For i = 0 To num
                ' Each entry is little-endian: bytes &H34 then &H12 give &H1234.
                pReadAdr(i) = RxBuffer(5 + 2 * i) + 256 * RxBuffer(6 + 2 * i)
            Next
        End If

        Return send

L0:
        Return False
    End Function

    ''' <summary>
    ''' Sends the same page-read frame as SubSendReadEepromPage_Address and returns only reply byte
    ''' 5 in pDstSts. Like that function, it has no On Error, so exceptions reach the caller.
    ''' </summary>
    Public Function SubSendReadEepromPage_Destination(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pDstSts As Byte) As Boolean
        Dim send As Boolean = True

        Dim bin(6) As Byte
        Dim byteData(2) As Byte

        bin(0) = &H2
        bin(1) = &H0
        bin(2) = &H4
        bin(3) = &H3
        Select Case type
            Case 1, 3, 4, 5, 6, 9, 10, 14
                bin(4) = CMD_TX_READ_EEPROM_PAGE
            Case 2
                bin(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                send = False
                GoTo L0
        End Select
        byteData(0) = srcAdr \ 256
        byteData(1) = srcAdr Mod 256
        bin(5) = byteData(0)
        bin(6) = byteData(1)

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            send = False
        Else
            '返信データをコピー
            pDstSts = RxBuffer(5)
            send = True
        End If

        Return send

L0:
        Return False
    End Function

    ''' <summary>
    ''' Looks up the channel plan named by strText, loads it for tgt, and reads the device's current
    ''' channel plan pages. It rewrites them only when they differ from the loaded data. Returns
    ''' True when the contents already matched or were written; on failure pErrCode holds the code
    ''' of the failing stage.
    ''' </summary>
    Public Function SubWriteChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short, ByVal strText As String) As Boolean
        Dim idx As Integer
        Dim writeFileNum As Integer
        Dim readFirstEep As stEepromData() = Nothing
        Dim readSecondEep As stEepromData() = Nothing

        On Error GoTo L1

        ' pErrCode is set before each stage, so whichever stage jumps to L1 leaves its own code;
        ' an unknown strText therefore gives MSG_ERR_CH_DEST.
        pErrCode = MSG_ERR_CH_DEST
        Select Case strText
            Case "CE2127"
                writeFileNum = TYPE_CH_PLAN_CE2127
            Case "CE3338"
                writeFileNum = TYPE_CH_PLAN_CE3338
            Case "CE4248"
                writeFileNum = TYPE_CH_PLAN_CE4248
            Case "CE5157"
                writeFileNum = TYPE_CH_PLAN_CE5157
            Case "CE6267"
                writeFileNum = TYPE_CH_PLAN_CE6267
            Case "U1424"
                writeFileNum = TYPE_CH_PLAN_U1424
            Case "U3040"
                writeFileNum = TYPE_CH_PLAN_U3040
            Case "U4250"
                writeFileNum = TYPE_CH_PLAN_U4250
            Case "JB"
                writeFileNum = TYPE_CH_PLAN_JB
            Case "J1234B"
                writeFileNum = TYPE_CH_PLAN_J1234B
            Case "CN2935"
                writeFileNum = TYPE_CH_PLAN_CN2935
            Case "WL(TV13-24)"
                writeFileNum = TYPE_CH_PLAN_J_WL
            Case "WM(TV29-40)"
                writeFileNum = TYPE_CH_PLAN_J_WM
            Case "WH(TV41-53)"
                writeFileNum = TYPE_CH_PLAN_J_WH
            Case "1.2G"
                writeFileNum = TYPE_CH_PLAN_J_1_2G
            Case Else
                GoTo L1
        End Select

        pErrCode = MSG_ERR_RESOURCE_READ
        If Not Read_Resource_Channel_Plan(tgt, writeFileNum) Then
            GoTo L1
        End If

        '通信ポートオープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then
            GoTo L1
        End If

        ' Both read-back buffers are sized to match Eeprom, which must already hold the plan's
        ' pages. The second buffer is only filled for target type 2, which is read from both RX1
        ' and RX2.
        ReDim Preserve readFirstEep(UBound(Eeprom))
        ReDim Preserve readSecondEep(UBound(Eeprom))
        For idx = 0 To UBound(Eeprom)
            readFirstEep(idx).Initialize()
            readSecondEep(idx).Initialize()
        Next idx

        'ファームを更新するかどうかを判定。元データと書込みファイルのデータが異なればfalseとなる。
        SetProgressBarValue(0)
        PutProgressBarMsg("Channel plan update :" & vbCrLf & "Reading data ...")
        If readChannelPlan(TargetType, pErrCode, readFirstEep, readSecondEep) = False Then
            GoTo L1
        End If
        ' compareBuffer returns True only when every byte read matches. Any difference, or an
        ' unsupported type, runs the write sequence, so an unchanged plan costs only the read.
        If compareBuffer(TargetType, Eeprom, readFirstEep, readSecondEep) = False Then
            '書込みシーケンス
            SetProgressBarValue(0)
            PutProgressBarMsg("Channel plan update :" & vbCrLf & "Writing new data ...")
            If writeChannelPlan(TargetType, pErrCode) = False Then
                GoTo L1
            End If
        End If


        Call PortClose()

        Return True
L1:
        Return False
    End Function


    ''' <summary>
    ''' Programs the FPGA flash for tgt: loads the image into FlashRom, opens the port and checks
    ''' that the flash device answers. It then erases the needed sectors and sends every page from
    ''' the last FlashRom entry down to the first.
    ''' </summary>
    Public Function SubWriteFPGA(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim i As Integer
        Dim sector As Short
        Dim EndSector As Short

        On Error GoTo L1

        pErrCode = MSG_ERR_FPGA_READ

        If Not Read_Resource_FPGA(tgt) Then
            GoTo L1
        End If

        '通信ポートオープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then
            GoTo L1
        End If

        'FLASHデバイス確認
        pErrCode = MSG_ERR_FPGA_READ_FLASHTYPE
        If Not subSendReadFlashType() Then
            GoTo L1
        End If

        '書込み完了まで,Flash全体にイレースする
        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Erasing old data ...")
        pErrCode = MSG_ERR_FPGA_ERASE
        ' Targets 1 to 3 erase sectors 0 to 15, and targets 9, 10 and 14 erase sectors 0 to 7.
        ' Every other target fails with MSG_ERR_FPGA_ERASE before anything is erased.
        Select Case tgt
            Case 1, 2, 3
                EndSector = 16
            Case 9, 10, 14
                EndSector = 8
            Case 4, 5, 6, 7, 8, 11, 12, 13
                GoTo L1
            Case Else
                GoTo L1
        End Select

        For sector = 0 To EndSector - 1
            If Not subSendSectorErase(sector) Then
                GoTo L1
            End If
            ' Progress reaches 100 on the last sector: with 16 sectors, sector 15 gives 15 / 15 *
            ' 100.
            SetProgressBarValue(sector / (EndSector - 1) * 100)
        Next

        '1Page(256Byte)ずつ書き込み
        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_FPGA_WRITE
        ' Pages go from the highest index down; with UBound 99, progress runs from 0 at i = 99 to
        ' 100 at i = 0.
        For i = UBound(FlashRom) To 0 Step -1
            If Not subSendPageData(tgt, i) Then
                GoTo L1
            End If
            SetProgressBarValue((UBound(FlashRom) - i) / UBound(FlashRom) * 100)
        Next

        Call PortClose()

        Return True
L1:
        Return False

    End Function

    ''' <summary>
    ''' Programs the RF remote CPU flash: loads the B01_RM image into FlashRom, checks its flash
    ''' device and erases it with one bulk command. It then writes the pages from the highest index
    ''' down, each waiting for an ACK.
    ''' </summary>
    Public Function SubWriteRmCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim i As Integer

        On Error GoTo L1

        pErrCode = MSG_ERR_RM_READ

        If Not Read_Resource_CPU(tgt, UPDATE_TYPE_DWT_B01N.B01_RM) Then
            GoTo L1
        End If

        '通信ポートオープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then
            GoTo L1
        End If

        'FLASHデバイス確認
        pErrCode = MSG_ERR_RM_READ_FLASHTYPE
        If Not subSendReadFlashTypeForRM() Then
            GoTo L1
        End If

        '一括消去
        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Erasing old data ...")
        pErrCode = MSG_ERR_RM_ERASE
        If Not subSendBulkEraseForRM() Then
            GoTo L1
        End If

        '1Page(256Byte)ずつ書き込み
        SetProgressBarValue(0)
        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_RM_WRITE
        For i = UBound(FlashRom) To 0 Step -1
            If Not subSendPageDataForRM(i) Then
                GoTo L1
            End If
            SetProgressBarValue((UBound(FlashRom) - i) / UBound(FlashRom) * 100)
        Next

        Call PortClose()

        Return True
L1:
        Return False

    End Function

    ''' <summary>
    ''' Updates the main CPU application: switches it to its boot loader, reconnects, erases each
    ''' application page, writes FlashRom and reads every page back into ReadFlashRom. It compares
    ''' the two byte for byte, then sends the apply command and reconnects again.
    ''' </summary>
    Public Function SubWriteMainCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim j, i As Integer
        Dim iRBuf As E_RCV = E_RCV.NG
        Dim errPage(255) As Byte

        On Error GoTo L1

        pErrCode = MSG_ERR_CPU_READ
        If Not Read_Resource_CPU(tgt, UPDATE_TYPE_DWT_B01N.B01N_CPU) Then
            GoTo L1
        End If

        '通信ポートオープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then
            GoTo L1
        End If

        'ブートローダに入る
        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Entring to boot loader mode ...")
        pErrCode = MSG_ERR_CPU_BOOT1
        ' After the boot loader command the port is closed and reopened by waitComPort, which
        ' first waits about five seconds, before any erase is sent.
        If Not subSendEnterBootLoaderForMainCpu(ENTER_BOOT_LOADER) Then
            GoTo L1
        End If

        '再接続
        Call PortClose()

        '待機、接続待ち
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then
            GoTo L1
        End If

        'ページイレース
        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Erasing old data ...")
        pErrCode = MSG_ERR_CPU_ERASE
        ' Page i is erased at byte address i * &H100, so MAIN_CPU_APL_SIZE_MAX is the number of
        ' 256-byte pages erased.
        For i = 0 To MAIN_CPU_APL_SIZE_MAX - 1
            'イレース
            iRBuf = subErasePageDataForMainCpu(i)

            If iRBuf = E_RCV.ACK Then
                'なにもしない
            ElseIf iRBuf = E_RCV.NAK Then
                ' A NAK is accepted only when the page reads back as all &HFF, that is, already
                ' blank. Any other byte, a failed read, a timeout or NG aborts with
                ' MSG_ERR_CPU_ERASE.
                If Not subReadPageDataForMainCpu_ErasePage(i, errPage) Then
                    GoTo L1
                End If

                For j = 0 To 255
                    If errPage(j) <> &HFF Then
                        GoTo L1
                    End If
                Next
            Else
                GoTo L1
            End If

            SetProgressBarValue(i / (MAIN_CPU_APL_SIZE_MAX - 1) * 100)
        Next

        '256Byteずつ書き込み
        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_CPU_WRITE
        ' Pages are written from the highest FlashRom index down, and each one needs an ACK.
        For i = UBound(FlashRom) To 0 Step -1
            If Not subSendPageDataForMainCpu(i) Then
                GoTo L1
            End If
            SetProgressBarValue((UBound(FlashRom) - i) / UBound(FlashRom) * 100)
        Next

        '書込み確認
        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Reading data ...")
        pErrCode = MSG_ERR_CPU_READ_FLASH
        ' Read-back addresses come from ReadFlashRom's own PageStartAddress fields, so
        ' ReadFlashRom must already be laid out to match FlashRom.
        For i = UBound(ReadFlashRom) To 0 Step -1
            If Not subReadPageDataForMainCpu(i) Then
                GoTo L1
            End If
            SetProgressBarValue((UBound(ReadFlashRom) - i) / UBound(ReadFlashRom) * 100)
        Next

        pErrCode = MSG_ERR_CPU_VERIFY
        ' Every page is compared over the length of FlashRom(0).data, so ReadFlashRom needs at
        ' least as many pages as FlashRom. The first mismatch fails with MSG_ERR_CPU_VERIFY.
        For j = 0 To UBound(FlashRom)
            For i = 0 To UBound(FlashRom(0).data)
                If ReadFlashRom(j).data(i) <> FlashRom(j).data(i) Then
                    GoTo L1
                End If
            Next
        Next

        'スタートアップへの移行(リセット)
        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")
        pErrCode = MSG_ERR_CPU_BOOT2
        ' ENTER_APPLY starts the new application. The port is then closed, reopened by waitComPort
        ' to check that it opens again, and closed once more.
        If Not subSendEnterBootLoaderForMainCpu(ENTER_APPLY) Then
            GoTo L1
        End If

        '再接続
        Call PortClose()

        '待機、接続待ち
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then
            GoTo L1
        End If

        '再接続
        PortClose()

        Return True

L1:
        Return False

    End Function

    ''' <summary>
    ''' Restarts the main CPU through its boot loader: enters boot loader mode, waits for the port
    ''' to reopen, then sends the apply command. Unlike SubWriteMainCPU, it does not wait for the
    ''' port after applying.
    ''' </summary>
    Public Function SubResetMainCPU(ByRef pErrCode As Short) As Boolean

        On Error GoTo L1

        '通信ポートオープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then
            GoTo L1
        End If

        'ブートローダからブートローダモードでリセット
        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")
        pErrCode = MSG_ERR_CPU_BOOT1
        If Not subSendEnterBootLoaderForMainCpu(ENTER_BOOT_LOADER) Then
            GoTo L1
        End If

        '再接続
        PortClose()

        '待機、接続待ち
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then
            GoTo L1
        End If

        'スタートアップへの移行(リセット)
        pErrCode = MSG_ERR_CPU_BOOT2
        If Not subSendEnterBootLoaderForMainCpu(ENTER_APPLY) Then
            GoTo L1
        End If

        '再接続
        Call PortClose()

        Return True

L1:
        Return False

    End Function

    ''' <summary>
    ''' Sends one framed command and waits for a complete reply, retrying up to MAX_SEND_RETRY times
    ''' on NAK or timeout. Returns 0 on ACK, leaving the reply in RxBuffer for the caller, and 1
    ''' when retries run out or an exception occurs.
    ''' </summary>
    Private Function fncSendBinary(ByRef bin() As Byte) As Short
        Dim tryCount As Short

        '----- Labels
        On Error GoTo L1

        Dim ret As Short = 1
        While tryCount < MAX_SEND_RETRY
            Application.DoEvents()

            ' Both port buffers are emptied so leftovers from an earlier exchange are neither sent
            ' again nor read as this reply.
            FrmMain.SerialPort1.DiscardOutBuffer()
            FrmMain.SerialPort1.DiscardInBuffer()
            FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
            ' ReadRequestByteCount holds 1000 until three header bytes have arrived; the loop then
            ' replaces it with the length from the header.
            ReadRequestByteCount = 1000
            ComStatus = Sts_Wait
            ' The loop below exits only when ComStatus leaves Sts_Wait. Sts_TimeOut is not set in
            ' this module, so it comes from code run during DoEvents.
            FrmMain.TimTimeout.Start()
            Do
                Application.DoEvents()

                ' A reply is a start byte and two big-endian length bytes, followed by that many
                ' bytes beginning with a status byte. For example, a 32-byte page reply with
                ' header length &H21 (33) is complete once 36 bytes are in.
                If RxReceivedIndex >= 3 Then
                    ReadRequestByteCount = RxBuffer(1) * &H100 + RxBuffer(2)
                    If RxReceivedIndex >= (ReadRequestByteCount + 3) Then
                        ' Status &H41 means ACK and &H4E means NAK. Any other status byte leaves
                        ' ComStatus at Sts_Wait, so the loop keeps waiting.
                        Select Case RxBuffer(3)
                            Case &H41
                                ComStatus = Sts_ACK
                                RxReceivedIndex = 0
                            Case &H4E
                                ComStatus = Sts_NAK
                                RxReceivedIndex = 0
                        End Select
                    End If
                End If

            Loop While ComStatus = Sts_Wait

            Select Case ComStatus
                Case Sts_ACK
                    ret = 0
                    FrmMain.TimTimeout.Stop()
                    ' RxReceivedIndex and ReadRequestByteCount are reset but RxBuffer is not
                    ' cleared, which is what lets callers copy the reply data afterwards.
                    RxReceivedIndex = 0
                    ReadRequestByteCount = -1
                    Exit While

                ' A NAK counts as one attempt, and the whole frame is sent again.
                Case Sts_NAK
                    tryCount = tryCount + 1

                    FrmMain.TimTimeout.Stop()
                    RxReceivedIndex = 0
                    ReadRequestByteCount = -1

                ' A timeout also counts as one attempt and resends the frame.
                Case Sts_TimeOut
                    tryCount = tryCount + 1
                    RxReceivedIndex = 0

            End Select
        End While

        ' ret stays 1 unless an ACK ended the loop.
        Return ret
L1:
        Return 1
    End Function

    ''' <summary>
    ''' Performs a single send-and-wait like fncSendBinary but without retries. It reports ACK, NAK,
    ''' TIMEOUT and NG separately, so the erase caller can tell a refused erase from a lost reply.
    ''' </summary>
    Private Function fncSendBinary_erasePage(ByRef bin() As Byte) As E_RCV
        On Error GoTo L0

        Dim iRBuf As E_RCV = E_RCV.NG

        Application.DoEvents()

        FrmMain.SerialPort1.DiscardOutBuffer()
        FrmMain.SerialPort1.DiscardInBuffer()
        FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
        ReadRequestByteCount = 1000
        ComStatus = Sts_Wait
        FrmMain.TimTimeout.Start()
        Do
            Application.DoEvents()

            If RxReceivedIndex >= 3 Then
                ReadRequestByteCount = RxBuffer(1) * &H100 + RxBuffer(2)
                If RxReceivedIndex >= (ReadRequestByteCount + 3) Then
                    Select Case RxBuffer(3)
                        Case &H41
                            ComStatus = Sts_ACK
                            RxReceivedIndex = 0
                        Case &H4E
                            ComStatus = Sts_NAK
                            RxReceivedIndex = 0
                    End Select
                End If
            End If

        Loop While ComStatus = Sts_Wait

        Select Case ComStatus
            Case Sts_ACK
                iRBuf = E_RCV.ACK
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0
                ReadRequestByteCount = -1

            Case Sts_NAK
                iRBuf = E_RCV.NAK
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0
                ReadRequestByteCount = -1

            Case Sts_TimeOut
                iRBuf = E_RCV.TIMEOUT
                RxReceivedIndex = 0

            ' Any ComStatus other than ACK, NAK or timeout maps to NG.
            Case Else
                iRBuf = E_RCV.NG
                RxReceivedIndex = 0

        End Select

        Return iRBuf

L0:
        Return E_RCV.NG

    End Function

    ''' <summary>
    ''' Erases one FPGA flash sector. Byte 5 carries SectorNumber, so a value outside 0 to 255 fails
    ''' the Byte conversion and returns False.
    ''' </summary>
    Private Function subSendSectorErase(ByRef SectorNumber As Short) As Boolean
        Dim bin(7) As Byte

        On Error GoTo L0

        bin(0) = &H2
        bin(1) = &H0
        bin(2) = &H5
        bin(3) = &H1
        bin(4) = &H1
        bin(5) = CType(SectorNumber, Byte)
        bin(6) = &H0
        bin(7) = &H0

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    Private Function subSendPageData(ByVal tgt As Short, ByRef SendIndex As Integer) As Boolean

        Dim bin(263) As Byte

        '----- Labels
        On Error GoTo L0

        ' Length &H105 (261) covers bytes 3 to 263: selector 1, command 3, three address bytes and
        ' 256 data bytes.
        bin(0) = &H2 : bin(1) = &H1 : bin(2) = &H5 : bin(3) = &H1
        bin(4) = &H3

        Dim i As Short

        Dim m_page As String

        ' PageStartAddress is formatted as six hex digits and split into three bytes, high first:
        ' &H12AB0 becomes "012AB0" and is sent as &H01, &H2A, &HB0. An address longer than six
        ' digits makes Left$ fail, and the function returns False.
        m_page = Left$("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)

        ' The trailing & makes Val read the two hex digits as a Long, so CByte receives a value
        ' from 0 to 255.
        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_page, 5, 2) + "&"))

        Select Case tgt
            Case 1, 2, 3
                ' The data loop uses the page's own UBound, so a page longer than 256 bytes runs
                ' past bin and returns False through L0.
                For i = 0 To UBound(FlashRom(SendIndex).data)
                    bin(i + 8) = CType(FlashRom(SendIndex).data(i), Byte)
                Next

            ' Targets 9, 10 and 14 have every byte bit-reversed by fncChangeMsbLsb before sending;
            ' all other targets send the bytes unchanged.
            Case 9, 10, 14
                For i = 0 To UBound(FlashRom(SendIndex).data)
                    bin(i + 8) = fncChangeMsbLsb(CType(FlashRom(SendIndex).data(i), Byte))
                Next

            Case Else
                For i = 0 To UBound(FlashRom(SendIndex).data)
                    bin(i + 8) = CType(FlashRom(SendIndex).data(i), Byte)
                Next

        End Select

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Reverses the bit order of a byte: bit 0 moves to bit 7 and so on, so &amp;H01 gives &amp;H80
    ''' and &amp;H12 (00010010) gives &amp;H48 (01001000).
    ''' </summary>
    Private Function fncChangeMsbLsb(ByVal in_data As Byte) As Byte

        Dim bitTable() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
        Dim i As Integer

        Dim tmp As Byte

        tmp = 0
        For i = 0 To UBound(bitTable)
            ' Each set bit i of in_data sets bit 7 - i of tmp.
            If bitTable(i) And in_data Then
                tmp = tmp Or bitTable(UBound(bitTable) - i)
            End If
        Next
        fncChangeMsbLsb = tmp

    End Function

    ''' <summary>
    ''' Sends the FPGA flash-type query. Only the ACK is checked; the reply contents are not
    ''' examined.
    ''' </summary>
    Private Function subSendReadFlashType() As Boolean
        Dim bin(4) As Byte

        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H2
        bin(3) = &H1 : bin(4) = &H0

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' The same query as subSendReadFlashType, with selector byte 2 for the RF remote CPU.
    ''' </summary>
    Private Function subSendReadFlashTypeForRM() As Boolean
        Dim bin(4) As Byte

        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H2
        bin(3) = &H2 : bin(4) = &H0

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Writes one FlashRom page to the RF remote CPU, using the same layout as subSendPageData with
    ''' selector 2 and no bit reversal. It always sends exactly 256 data bytes, so each page needs
    ''' at least 256.
    ''' </summary>
    Private Function subSendPageDataForRM(ByRef SendIndex As Integer) As Boolean

        Dim bin(263) As Byte
        Dim i As Short

        Dim m_page As String

        '----- Labels
        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H1 : bin(2) = &H5 : bin(3) = &H2
        bin(4) = &H3

        m_page = Left$("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)

        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_page, 5, 2) + "&"))

        For i = 0 To 255
            bin(i + 8) = CType(FlashRom(SendIndex).data(i), Byte)
        Next

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    Private Function subSendBulkEraseForRM() As Boolean
        Dim bin(4) As Byte

        On Error GoTo L0

        ' One frame with command byte 2 under selector 2 erases the whole remote flash; the ACK is
        ' the only check.
        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H2
        bin(3) = &H2 : bin(4) = &H2

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Writes every Eeprom page of the loaded channel plan to the device, highest index first. The
    ''' module-level Target picks the command byte in subSendWritePageDataForChannelPlan, so it must
    ''' be set before each call.
    ''' </summary>
    Private Function writeChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean
        On Error GoTo L1

        Dim i As Integer

        Select Case tgt
            Case 1, 3, 4, 5, 6, 9, 10, 14
                Target = CHANNEL_PLAN
                For i = UBound(Eeprom) To 0 Step -1
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(i) = False Then
                        GoTo L1
                    End If
                    SetProgressBarValue((UBound(Eeprom) - i) / UBound(Eeprom) * 100)
                Next

            Case 2
                ' Target 2 writes each page twice, first to RX1 then to RX2, switching Target
                ' before each call; progress advances once per pair.
                For i = UBound(Eeprom) To 0 Step -1
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(i) = False Then
                        GoTo L1
                    End If
                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(i) = False Then
                        GoTo L1
                    End If
                    SetProgressBarValue((UBound(Eeprom) - i) / UBound(Eeprom) * 100)
                Next

            ' Targets 7, 8, 11, 12, 13 and any unlisted value return False without writing.
            Case 7, 8, 11, 12, 13
                GoTo L1

            Case Else
                GoTo L1
        End Select

        Return True
L1:
        Return False
    End Function

    ''' <summary>
    ''' Sends one 32-byte Eeprom page to the area chosen by Target, addressed by the page's
    ''' PageStartAddress. There is no On Error here, so an exception goes to the caller's handler.
    ''' </summary>
    Private Function subSendWritePageDataForChannelPlan(ByRef SendIndex As Integer) As Boolean
        Dim bin(39) As Byte
        Dim m_page As String
        Dim i As Short

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H22 : bin(3) = &H3
        ' A Target value other than these three leaves command byte 4 at 0.
        Select Case Target
            Case CHANNEL_PLAN
                bin(4) = &HA
            Case CHANNEL_PLAN_RX1
                bin(4) = &H1E
            Case CHANNEL_PLAN_RX2
                bin(4) = &H20
        End Select

        ' The EEPROM address is four hex digits sent as two bytes, high first: &H3A0 becomes
        ' "03A0" and is sent as &H03 and &HA0.
        m_page = Left$("0000", Len("0000") - Len(Hex(Eeprom(SendIndex).PageStartAddress))) + Hex(Eeprom(SendIndex).PageStartAddress)

        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))

        ' Data fills bytes 7 to 38, and bin(39) is sent as 0.
        For i = 0 To 31
            bin(i + 7) = CType(Eeprom(SendIndex).data(i), Byte)
        Next

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the device copy of every channel plan page, lowest index first, into pReadEep1, and
    ''' for target 2 also into pReadEep2, for compareBuffer. Unsupported targets return False.
    ''' </summary>
    Private Function readChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short, ByRef pReadEep1() As stEepromData, ByRef pReadEep2() As stEepromData) As Boolean
        On Error GoTo L1

        Dim idx As Integer

        Select Case tgt
            Case 1, 3, 4, 5, 6, 9, 10, 14
                Target = CHANNEL_PLAN
                For idx = 0 To UBound(Eeprom)
                    '現在のEEPROMデータを取得
                    pErrCode = MSG_ERR_CH_READ
                    If subSendReadPageDataForChannelPlan(idx, pReadEep1) = False Then
                        GoTo L1
                    End If
                    SetProgressBarValue(idx / UBound(Eeprom) * 100)
                Next

            Case 2
                ' For target 2, the RX1 copy lands in pReadEep1 and the RX2 copy in pReadEep2.
                For idx = 0 To UBound(Eeprom)
                    '現在のEEPROMデータを取得
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_READ
                    If subSendReadPageDataForChannelPlan(idx, pReadEep1) = False Then
                        GoTo L1
                    End If
                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_READ
                    If subSendReadPageDataForChannelPlan(idx, pReadEep2) = False Then
                        GoTo L1
                    End If
                    SetProgressBarValue(idx / UBound(Eeprom) * 100)
                Next

            Case 7, 8, 11, 12, 13
                GoTo L1

            Case Else
                GoTo L1
        End Select

        Return True
L1:
        Return False
    End Function

    ''' <summary>
    ''' Reads one 32-byte page into pReadEep(index).data, whose data array must already have at
    ''' least 32 elements.
    ''' </summary>
    Private Function subSendReadPageDataForChannelPlan(ByVal index As Integer, ByRef pReadEep() As stEepromData) As Boolean
        Dim bin(6) As Byte
        Dim i As Integer
        Dim page As Integer

        ' The read address is computed, not taken from PageStartAddress: EEP_CH_PLAN_ADR plus
        ' index steps of MAX_TX_EEPROM_PAGE.
        page = EEP_CH_PLAN_ADR + index * MAX_TX_EEPROM_PAGE

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H4 : bin(3) = &H3
        Select Case Target
            Case CHANNEL_PLAN
                bin(4) = CMD_TX_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX1
                bin(4) = CMD_RX1_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX2
                bin(4) = &H1F
        End Select

        ' High byte first. An address above &HFFFF overflows the Byte conversion; with no On Error
        ' here, readChannelPlan catches it and returns False.
        bin(5) = page \ 256
        bin(6) = page Mod 256

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        '返信データをコピー
        For i = 0 To 31
            ' Reply data starts at RxBuffer(4), as in the other page reads.
            pReadEep(index).data(i) = RxBuffer(4 + i)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns True only when all 32 bytes of every page in readResource equal the device copy.
    ''' Target 2 needs both readEep1 and readEep2 to match, and any other target returns False.
    ''' </summary>
    Private Function compareBuffer(ByVal targetType As Short, ByVal readResource() As stEepromData, ByVal readEep1() As stEepromData, ByVal readEep2() As stEepromData) As Boolean
        Dim pageIdx As Integer
        Dim i As Integer
        Dim ret As Boolean = True

        On Error GoTo L1

        Select Case targetType
            Case 1, 3, 4, 5, 6, 9, 10, 14
                For pageIdx = 0 To UBound(Eeprom)
                    For i = 0 To 31
                        If readResource(pageIdx).data(i) <> readEep1(pageIdx).data(i) Then
                            GoTo L1
                        End If
                    Next
                Next

            Case 2
                For pageIdx = 0 To UBound(Eeprom)
                    For i = 0 To 31
                        If readResource(pageIdx).data(i) <> readEep1(pageIdx).data(i) Then
                            GoTo L1
                        End If
                    Next
                    For i = 0 To 31
                        If readResource(pageIdx).data(i) <> readEep2(pageIdx).data(i) Then
                            GoTo L1
                        End If
                    Next
                Next

            Case Else
                ret = False
        End Select

        Return ret

L1:
        Return False
    End Function

    ''' <summary>
    ''' Writes one 256-byte FlashRom page to the main CPU: selector 5, command 3, three address
    ''' bytes high first, then exactly 256 data bytes.
    ''' </summary>
    Private Function subSendPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean

        Dim bin(263) As Byte
        Dim i As Short

        Dim m_page As String

        '----- Labels
        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H1 : bin(2) = &H5 : bin(3) = &H5
        bin(4) = &H3

        m_page = Left$("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)

        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_page, 5, 2) + "&"))

        For i = 0 To 255
            bin(i + 8) = CType(FlashRom(SendIndex).data(i), Byte)
        Next

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Reads the 256 bytes at ReadFlashRom(SendIndex).PageStartAddress with command 4 and stores
    ''' them in that entry's data, which needs at least 256 elements.
    ''' </summary>
    Private Function subReadPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean

        Dim bin(7) As Byte

        Dim i As Integer

        Dim m_page As String

        '----- Labels
        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H5 : bin(3) = &H5
        bin(4) = &H4

        m_page = Left$("000000", Len("000000") - Len(Hex(ReadFlashRom(SendIndex).PageStartAddress))) + Hex(ReadFlashRom(SendIndex).PageStartAddress)

        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_page, 5, 2) + "&"))

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        '返信データをコピー
        For i = 0 To 255
            ReadFlashRom(SendIndex).data(i) = RxBuffer(4 + i)
        Next

        Return True
L0:
        Return False
    End Function

    ''' <summary>
    ''' Erases the main CPU page numbered pageTopAdr and returns the final E_RCV status. NG and
    ''' TIMEOUT are resent until MAX_SEND_RETRY failures; ACK and NAK end the loop at once, and the
    ''' caller judges a NAK.
    ''' </summary>
    Private Function subErasePageDataForMainCpu(ByVal pageTopAdr As Integer) As E_RCV

        Dim bin(7) As Byte
        Dim iRBuf As E_RCV = E_RCV.NG
        Dim i As Integer
        Dim errCnt As Integer

        Dim m_pageTopAdr As String

        On Error GoTo L1

        'ページデータ送信
        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H5 : bin(3) = &H5
        bin(4) = &H1

        ' The page number times &H100 gives the byte address: page &H12 is &H1200, formatted as
        ' "001200" and sent as &H00, &H12, &H00.
        m_pageTopAdr = Left$("000000", Len("000000") - Len(Hex(pageTopAdr * &H100))) + Hex(pageTopAdr * &H100)

        bin(5) = CByte(Val("&H" + Mid(m_pageTopAdr, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_pageTopAdr, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_pageTopAdr, 5, 2) + "&"))

        '返信データをクリア
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        '受信バッファ入力インデックス、要求バイト数をクリア
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        ' When MAX_SEND_RETRY failures are reached, the last result, NG or TIMEOUT, is returned.
        While True
            iRBuf = fncSendBinary_erasePage(bin)
            Select Case iRBuf
                Case E_RCV.ACK

                    Exit While
                Case E_RCV.NAK

                    Exit While
                Case E_RCV.NG
                    errCnt = errCnt + 1

                Case E_RCV.TIMEOUT
                    errCnt = errCnt + 1

            End Select
            If errCnt = MAX_SEND_RETRY Then Exit While
        End While

        '通信ポートクローズ
        If (iRBuf = E_RCV.NG) Or (iRBuf = E_RCV.TIMEOUT) Then
            ' Only a final NG or TIMEOUT closes the port; after ACK or NAK it stays open for the
            ' next page or the blank check.
            Call PortClose()
        End If

        Return iRBuf
L1:
        Return E_RCV.NG

    End Function

    ''' <summary>
    ''' Reads back the 256 bytes of page pageTopAdr into pErasePage, which needs at least 256
    ''' elements. SubWriteMainCPU uses it to check whether a page that refused erasing is already
    ''' all &amp;HFF.
    ''' </summary>
    Private Function subReadPageDataForMainCpu_ErasePage(ByVal pageTopAdr As Integer, ByRef pErasePage() As Byte) As Boolean

        Dim bin(7) As Byte

        Dim i As Integer

        Dim m_page As String

        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H5 : bin(3) = &H5
        bin(4) = &H4

        ' Same page-number-to-address conversion as the erase command: page n is sent as byte
        ' address n * &H100.
        m_page = Left$("000000", Len("000000") - Len(Hex(pageTopAdr * &H100))) + Hex(pageTopAdr * &H100)

        bin(5) = CByte(Val("&H" + Mid(m_page, 1, 2) + "&"))
        bin(6) = CByte(Val("&H" + Mid(m_page, 3, 2) + "&"))
        bin(7) = CByte(Val("&H" + Mid(m_page, 5, 2) + "&"))

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        '返信データをコピー
        For i = 0 To 255
            pErasePage(i) = RxBuffer(4 + i)
        Next

        Return True

L0:
        Return False
    End Function

    ''' <summary>
    ''' Sends command &amp;HC for ENTER_BOOT_LOADER or &amp;HB for ENTER_APPLY to the main CPU under
    ''' selector 5; any other Mode sends command byte 0.
    ''' </summary>
    Private Function subSendEnterBootLoaderForMainCpu(ByRef Mode As Short) As Boolean
        Dim bin(4) As Byte

        On Error GoTo L0

        bin(0) = &H2 : bin(1) = &H0 : bin(2) = &H2
        bin(3) = &H5

        Select Case Mode
            Case ENTER_BOOT_LOADER
                bin(4) = &HC
            Case ENTER_APPLY
                bin(4) = &HB
        End Select

        '受信バッファを初期化
        Call clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(bin) = 1 Then
            Call PortClose()
            Return False
        End If

        Return True

L0:
        Return False

    End Function

    ''' <summary>
    ''' Hides the progress bar and sets its value back to 0.
    ''' </summary>
    Private Sub subWriteErrorJob()

        Call ControlVisibleProgressBar(False)
        Call SetProgressBarValue(0)

    End Sub

    ''' <summary>
    ''' Zeros every element of RxBuffer; callers reset RxReceivedIndex and ReadRequestByteCount
    ''' themselves afterwards.
    ''' </summary>
    Private Sub clearRxBuffer()
        Dim i As Integer

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Waits about five seconds in ten 500 ms steps, moving progress to 100. It then tries to
    ''' reopen the port up to MAX_PORT_OPEN times, 500 ms apart, and returns False only if the last
    ''' attempt also fails.
    ''' </summary>
    Private Function waitComPort() As Boolean
        Dim j As Short = 0

        On Error GoTo L1

        While j < 10
            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            ' The wait ends only when TimComportWait is no longer Enabled, so code run during
            ' DoEvents, such as the timer's own handler, must stop it.
            While FrmMain.TimComportWait.Enabled
                Application.DoEvents()
            End While
            j = j + 1
            SetProgressBarValue(j / 10 * 100)
        End While

        For j = 0 To MAX_PORT_OPEN - 1
            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            While FrmMain.TimComportWait.Enabled
                Application.DoEvents()
            End While
            ' The first successful PortOpen leaves the port open for the caller.
            If PortOpen(ParityNONE, 1) Then
                Exit For
            Else
                If j = MAX_PORT_OPEN - 1 Then
                    GoTo L1
                End If
            End If
        Next

        Return True

L1:
        Return False

    End Function

    ''' <summary>
    ''' Busy-waits by pumping DoEvents for ten million and one iterations, so the delay depends on
    ''' machine speed and message load.
    ''' </summary>
    Public Sub DebugWait()
        Dim cnt As ULong
        While True
            Application.DoEvents()
            cnt = cnt + 1
            If cnt > 10000000 Then
                cnt = 0
                Exit Sub
            End If
        End While

    End Sub

End Module
