' Parses Intel HEX text from embedded resources into arrays of fixed-size pages. Each public
' reader first resets the module fields and its output array. It then picks a resource by target
' and type, replaces CRLF with LF, and pulls one record line at a time through IsReadComplete
' until no LF remains. Channel plans fill 32-byte pages in Eeprom and FPGA images fill 256-byte
' pages in FlashRom, both through a staging buffer that is committed when full, when a record
' moves to another page, or at the end record. CPU images write bytes straight into FlashRom pages
' indexed by address. The private fields hold parse state between records, are shared by all three
' readers, and are reset on entry to each.
Option Explicit On

Module modFile

    ''' <summary>
    ''' Upper address part: in the page readers, the value of the last type 4 record, which is
    ''' multiplied by 0x10000; in the CPU reader, the type 2 segment already multiplied by 16.
    ''' </summary>
    Private OffsetAddress As Integer    'HEXファイルのオフセットアドレス
    ''' <summary>
    ''' In the page readers, the low 16-bit address of the next byte to store; in the CPU reader,
    ''' the full byte address.
    ''' </summary>
    Private CurrentAddress As Integer   'データ格納アドレス
    Private StartAddress As Integer     'ページスタートアドレス
    ''' <summary>
    ''' Slot in the staging buffer for the next byte; 0 means the buffer is empty or was just
    ''' committed.
    ''' </summary>
    Private PageDataIndex As Integer    'ページに格納するインデックス
    ''' <summary>
    ''' 256-entry staging buffer for FPGA pages; each entry holds one byte value.
    ''' </summary>
    Private PageData(255) As Short      'FLASHに書き込むためのSHORTデータ
    ''' <summary>
    ''' 32-entry staging buffer for channel plan pages.
    ''' </summary>
    Private PageDataEeprom(31) As Short 'EEPROM/FRAM一時データ格納
#Region "Read_Resource_Channel_Plan"
    ''' <summary>
    ''' Builds Eeprom from the channel plan image selected by tgt and type. Returns True after the
    ''' last LF-terminated line. Returns False for an unknown tgt or type, for a data record whose
    ''' start address is out of range, or for any runtime error; Eeprom is then left partly filled.
    ''' </summary>
    Public Function Read_Resource_Channel_Plan(ByVal tgt As Short, ByVal type As Integer) As Boolean
        Dim src As String = ""
        Dim tmp As String
        Dim i As Integer
        Dim RecordLength As Short
        Dim b As Short
        Dim RecordType As Short
        Dim StartIndex As Long
        Dim BackGetSize As Long

        ' *****************************************
        '   Initialize
        ' *****************************************
        On Error GoTo HError

        ' Eeprom restarts with one entry; its last element is always the page being filled, and
        ' each commit appends a fresh one.
        ReDim Eeprom(0)
        Eeprom(0).Initialize()

        ' The staging buffer and the first page both start as 0xFF, so bytes that no record writes
        ' stay 0xFF.
        For b = 0 To UBound(PageDataEeprom)
            PageDataEeprom(b) = &HFF
            Eeprom(UBound(Eeprom)).data(b) = PageDataEeprom(b)
        Next

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0
        tmp = ""

        StartIndex = 1

        ' *****************************************
        '   18F67K40
        ' *****************************************
        Select Case tgt
            Case UPDATE_TARGET.B01
                Select Case type
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WL
                        src = My.Resources.Resource1.Channel_Plan_WL__V2_130918A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WM
                        src = My.Resources.Resource1.Channel_Plan_WM__V2_130820A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WH
                        src = My.Resources.Resource1.Channel_Plan_WH__V2_130820A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.S1_2G
                        src = My.Resources.Resource1.Channel_Plan_1_2G__V2_130918A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27
                        src = My.Resources.Resource1.Channel_Plan_CE21_27__V2_150714A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE33_38
                        src = My.Resources.Resource1.Channel_Plan_CE33_38__V2_150226A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE42_48
                        src = My.Resources.Resource1.Channel_Plan_CE42_48__V2_150226A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U14_25
                        src = My.Resources.Resource1.Channel_Plan_U14_25__V2_150226A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U30_41
                        src = My.Resources.Resource1.Channel_Plan_U30_41__V2_150226A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U42_51
                        src = My.Resources.Resource1.Channel_Plan_U42_51__V2_150226A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CN29_35
                        src = My.Resources.Resource1.Channel_Plan_CN29_35__V2_130321A

                    Case Else
                        GoTo HError
                End Select
            Case UPDATE_TARGET.B01N_MNT
                Select Case type
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WL
                        src = My.Resources.Resource1.Channel_Plan_WL__V2_130918A1
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WM
                        src = My.Resources.Resource1.Channel_Plan_WM__V2_130820A1
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.WH
                        src = My.Resources.Resource1.Channel_Plan_WH__V2_130820A1
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.JB
                        src = My.Resources.Resource1.Channel_Plan_JB__V2_130321A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.S1_2G
                        src = My.Resources.Resource1.Channel_Plan_1_2G__V2_130918A1
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27
                        src = My.Resources.Resource1.Channel_Plan_CE21_27__V2_150714A1
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE33_38
                        src = My.Resources.Resource1.Channel_Plan_CE33_38__V2_130321A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.CE42_48
                        src = My.Resources.Resource1.Channel_Plan_CE42_48__V2_130321A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U14_25
                        src = My.Resources.Resource1.Channel_Plan_U14_25__V2_130321A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U30_41
                        src = My.Resources.Resource1.Channel_Plan_U30_41__V2_130321A
                    Case UPDATE_TYPE_DWT_B01N_Channel_Plan.U42_51
                        src = My.Resources.Resource1.Channel_Plan_U42_51__V2_130321A
                    Case Else
                        GoTo HError
                End Select
            Case Else
                GoTo HError
        End Select


        '改行コードの統一
        src = src.Replace(vbCrLf, vbLf)

        ' Lines are split on LF alone, hence the CRLF to LF replacement. Fields are read by
        ' position after the leading colon: length at 2-3, address at 4-7, type at 8-9, data from
        ' 10. The trailing & makes Val read the hex as a Long, so "FFFF" gives 65535 rather than
        ' -1.
        Do While IsReadComplete(src, tmp, StartIndex, BackGetSize) = False
            RecordType = Val("&H" & Mid(tmp, 8, 2) & "&")

            Select Case RecordType
                Case 4
                    ' Type 4 (extended linear address) sets the upper 16 bits; for example, 0001
                    ' makes later pages start at 0x10000 plus the record address.
                    OffsetAddress = Val("&H" & Mid(tmp, 10, 4) & "&")
                    PageDataIndex = 0
                    CurrentAddress = 0
                Case 0
                    ' CurrentAddress is the record's 16-bit address, and it is range-checked before
                    ' any byte is stored.
                    RecordLength = Val("&H" & Mid(tmp, 2, 2) & "&")
                    ' A record that starts in another page first commits the partial page, which
                    ' starts PageDataIndex bytes before CurrentAddress.
                    If PageDataIndex <> 0 And (Val("&H" & Mid(tmp, 4, 4) & "&") And Not &H1F) <> CurrentAddress - PageDataIndex Then
                        Eeprom(UBound(Eeprom)).PageStartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex
                        For b = 0 To UBound(PageDataEeprom)
                            Eeprom(UBound(Eeprom)).data(b) = PageDataEeprom(b)
                            PageDataEeprom(b) = &HFF
                        Next
                        ReDim Preserve Eeprom(UBound(Eeprom) + 1)
                        Eeprom(UBound(Eeprom)).Initialize()
                    End If
                    CurrentAddress = Val("&H" & Mid(tmp, 4, 4) & "&")
                    ' Addresses below 0x200, or above 0xFFF for MAIN, SUB_CPU and CPU and above
                    ' 0x1FFF otherwise, end parsing with False; only the record's first address is
                    ' tested.
                    If tgt = UPDATE_TARGET.MAIN Or tgt = UPDATE_TARGET.SUB_CPU Or tgt = UPDATE_TARGET.CPU Then
                        If CurrentAddress < &H200 Or CurrentAddress > &HFFF Then
                            '範囲外
                            Return False
                        End If
                    Else
                        If CurrentAddress < &H200 Or CurrentAddress > &H1FFF Then
                            '範囲外
                            Return False
                        End If
                    End If
                    ' The low five bits pick the slot. For example, a 16-byte record at 0x0240
                    ' fills slots 0-15 and leaves CurrentAddress at 0x0250. A following record at
                    ' 0x0250 has page base 0x0240, which equals 0x0250 - 16, so there is no early
                    ' commit and it fills slots 16-31.
                    PageDataIndex = Val("&H" & Mid(tmp, 4, 4) & "&") And &H1F
                    For i = 0 To RecordLength - 1
                        PageDataEeprom(PageDataIndex) = Val("&H" & Mid(tmp, 10 + i * 2, 2) & "&")
                        PageDataIndex = PageDataIndex + 1
                        If PageDataIndex = &H20 Then
                            PageDataIndex = 0
                            ' When slot 31 is filled, CurrentAddress still holds that byte's
                            ' address, so subtracting 0x1F gives the page base; in the example,
                            ' 0x025F - 0x1F = 0x0240.
                            StartAddress = OffsetAddress * &H10000 + CurrentAddress - &H1F
                            'LENをプラス
                            Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
                            'データの書き込み
                            For b = 0 To UBound(PageDataEeprom)
                                Eeprom(UBound(Eeprom)).data(b) = PageDataEeprom(b)
                                PageDataEeprom(b) = &HFF
                            Next
                            ReDim Preserve Eeprom(UBound(Eeprom) + 1)
                            Eeprom(UBound(Eeprom)).Initialize()
                        End If
                        CurrentAddress = CurrentAddress + 1
                    Next

                Case 1
                    ' The end record (type 1) writes the partial page into the last element
                    ' without appending a new one, and CurrentAddress - PageDataIndex is its base.
                    ' If the previous record ended exactly on a page boundary, PageDataIndex is 0
                    ' and this stores an all-0xFF page at the next page's address.
                    StartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex
                    Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
                    'データの書き込み
                    For b = 0 To UBound(PageDataEeprom)
                        Eeprom(UBound(Eeprom)).data(b) = PageDataEeprom(b)
                        PageDataEeprom(b) = &HFF
                    Next
                    ' When the address after the last byte is past the limit, the entry just
                    ' written is removed from Eeprom.
                    If tgt = UPDATE_TARGET.MAIN Or tgt = UPDATE_TARGET.SUB_CPU Or tgt = UPDATE_TARGET.CPU Then
                        If CurrentAddress > &HFFF Then
                            ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                            '範囲外
                        End If
                    Else
                        If CurrentAddress > &H1FFF Then
                            ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                            '範囲外
                        End If
                    End If
                    PageDataIndex = 0
            End Select
        Loop

        Return True

HError:
        Return False

    End Function
#End Region

#Region "Read_Resource_CPU"
    ''' <summary>
    ''' Builds FlashRom from the CPU image chosen by tgt and type, and grows ReadFlashRom to the
    ''' same page count. Returns True when every line is read, and False for an unknown tgt or type
    ''' or any runtime error.
    ''' </summary>
    Public Function Read_Resource_CPU(ByVal tgt As Short, ByVal type As Integer) As Boolean
        Dim src As String
        Dim tmp As String
        Dim BitData As Short
        Dim RecordType As Short
        Dim StartIndex As Long
        Dim BackGetSize As Long
        Dim i As Integer
        Dim j As Short

        ' *****************************************
        '   Initialize
        ' *****************************************
        On Error GoTo HError

        ReDim FlashRom(0)
        FlashRom(0).Initialize()

        ' ReadFlashRom page 0 is zero-filled, while pages appended later are filled with 0xFF.
        ReDim ReadFlashRom(0)
        ReadFlashRom(0).Initialize()

        For BitData = 0 To UBound(PageData)
            PageData(BitData) = &HFF
            FlashRom(0).data(BitData) = PageData(BitData)
            ReadFlashRom(0).data(BitData) = &H0
        Next

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0
        tmp = ""

        StartIndex = 1

        ' *****************************************
        '   18F67K40
        ' *****************************************
        Select Case tgt
            Case UPDATE_TARGET.B01
                Select Case type
                    Case UPDATE_TYPE_DWT_B01N.B01N_CPU
                        src = My.Resources.Resource1.DWT_B01N_CPU_V1_14_180510A
                    Case UPDATE_TYPE_DWT_B01N.B01_RM
                        src = My.Resources.Resource1.DWT_B01_RM_130805A
                    Case Else
                        GoTo HError
                End Select
            Case UPDATE_TARGET.B01N_MNT
                Select Case type
                    Case UPDATE_TYPE_DWT_B01N.B01N_CPU
                        src = My.Resources.Resource1.DWT_B01N_CPU_V2_04_161025A
                    Case UPDATE_TYPE_DWT_B01N.B01_RM
                        src = My.Resources.Resource1.DWT_B01_RM_130805A1
                    Case Else
                        GoTo HError
                End Select

            Case Else
                GoTo HError
        End Select


        '改行コードの統一
        src = src.Replace(vbCrLf, vbLf)

        Do While IsReadComplete(src, tmp, StartIndex, BackGetSize) = False
            RecordType = Val("&H" & Mid(tmp, 8, 2) & "&")

            ' Only types 2 and 0 change state. Other record types, including the end record, are
            ' passed over, and the loop ends when no LF remains.
            Select Case RecordType
                Case 2
                    ' Type 2 (extended segment address) gives a base of segment × 16; for example,
                    ' segment 1000 gives 0x10000.
                    OffsetAddress = Val("&H" & Mid(tmp, 10, 4) & "&") * &H10
                Case 0
                    BitData = Val("&H" & Mid(tmp, 2, 2) & "&")
                    CurrentAddress = Val("&H" & Mid(tmp, 4, 4) & "&") + OffsetAddress
                    For i = 0 To BitData - 1
                        ' Pages are appended, filled with 0xFF and given PageStartAddress = index
                        ' × 0x100 until the byte's page exists. Gaps between records therefore
                        ' become 0xFF pages, and both arrays keep the same length.
                        Do While (UBound(FlashRom) < (CurrentAddress \ &H100))
                            ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                            FlashRom(UBound(FlashRom)).Initialize()
                            ReDim Preserve ReadFlashRom(UBound(ReadFlashRom) + 1)
                            ReadFlashRom(UBound(ReadFlashRom)).Initialize()
                            For j = 0 To &HFF
                                FlashRom(UBound(FlashRom)).data(j) = &HFF
                                ReadFlashRom(UBound(ReadFlashRom)).data(j) = &HFF
                            Next
                            FlashRom(UBound(FlashRom)).PageStartAddress = UBound(FlashRom) * &H100
                            ReadFlashRom(UBound(ReadFlashRom)).PageStartAddress = UBound(ReadFlashRom) * &H100
                        Loop
                        ' The address splits into page and slot; for example, 0x1234 goes to page
                        ' 0x12, slot 0x34. There is no staging buffer, so records may arrive in
                        ' any address order.
                        FlashRom(CurrentAddress \ &H100).data(CurrentAddress Mod &H100) = Val("&H" & Mid(tmp, 10 + i * 2, 2) & "&")
                        CurrentAddress = CurrentAddress + 1
                    Next

            End Select
        Loop

        Return True

HError:
        Return False
    End Function
#End Region

#Region "Read_Resource_FPGA"
    ''' <summary>
    ''' Builds FlashRom from the FPGA image for tgt, filling 256-byte pages the same way the channel
    ''' plan reader fills 32-byte ones but with no address range check. Returns True at the end, and
    ''' False for an unknown tgt or any runtime error.
    ''' </summary>
    Public Function Read_Resource_FPGA(ByVal tgt As Short) As Boolean
        Dim src As String = ""
        Dim tmp As String
        Dim BitData As Short
        Dim RecordType As Short
        Dim StartIndex As Long
        Dim BackGetSize As Long
        Dim i As Integer
        Dim j As Short

        ' *****************************************
        '   Initialize
        ' *****************************************
        On Error GoTo HError

        ReDim FlashRom(0)
        FlashRom(0).Initialize()

        For BitData = 0 To UBound(PageData)
            PageData(BitData) = &HFF
            FlashRom(0).data(BitData) = PageData(BitData)
        Next

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0
        tmp = ""

        StartIndex = 1

        ' *****************************************
        '   18F67K40
        ' *****************************************
        Select Case tgt
            Case UPDATE_TARGET.B01
                src = My.Resources.Resource1.DWT_B01N_FPGA_171017A
            Case UPDATE_TARGET.B01N_MNT
                src = My.Resources.Resource1.DWT_B01N_FPGA_151002AI
            Case Else
                GoTo HError
        End Select

        '改行コードの統一
        src = src.Replace(vbCrLf, vbLf)

        Do While IsReadComplete(src, tmp, StartIndex, BackGetSize) = False
            RecordType = Val("&H" & Mid(tmp, 8, 2) & "&")
            Select Case RecordType
                Case 4
                    OffsetAddress = Val("&H" & Mid(tmp, 10, 4) & "&")
                    PageDataIndex = 0
                    CurrentAddress = 0
                Case 0
                    BitData = Val("&H" & Mid(tmp, 2, 2) & "&")

                    ' As in the channel plan reader, a record whose page base (its address with
                    ' the low byte cleared) differs from the buffered page's base commits the
                    ' partial page first.
                    If PageDataIndex <> 0 And (Val("&H" & Mid(tmp, 4, 4) & "&") And Not &HFF) <> CurrentAddress - PageDataIndex Then
                        FlashRom(UBound(FlashRom)).PageStartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex
                        For j = 0 To UBound(PageData)
                            FlashRom(UBound(FlashRom)).data(j) = PageData(j)
                            PageData(j) = &HFF
                        Next
                        ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                        FlashRom(UBound(FlashRom)).Initialize()
                    End If
                    CurrentAddress = Val("&H" & Mid(tmp, 4, 4) & "&")
                    ' The low byte picks the slot in the page buffer. A page is committed when the
                    ' buffer fills, when a record starts in another page, or at the end record, so
                    ' records are expected in ascending address order.
                    PageDataIndex = Val("&H" & Mid(tmp, 4, 4) & "&") And &HFF

                    For i = 0 To BitData - 1
                        PageData(PageDataIndex) = Val("&H" & Mid(tmp, 10 + i * 2, 2) & "&")
                        PageDataIndex = PageDataIndex + 1
                        If PageDataIndex = &H100 Then
                            PageDataIndex = 0
                            ' The page base is the last byte's address minus 0xFF; for example,
                            ' filling slot 0xFF at 0x12FF gives 0x1200.
                            StartAddress = OffsetAddress * &H10000 + CurrentAddress - &HFF
                            'LENをプラス
                            FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
                            'データの書き込み
                            For j = 0 To UBound(PageData)
                                FlashRom(UBound(FlashRom)).data(j) = PageData(j)
                                PageData(j) = &HFF
                            Next
                            ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                            FlashRom(UBound(FlashRom)).Initialize()
                        End If
                        CurrentAddress = CurrentAddress + 1
                    Next
                Case 1
                    ' The end record commits the partial page into the last element without
                    ' appending another.
                    StartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex
                    FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
                    'データの書き込み
                    For j = 0 To UBound(PageData)
                        FlashRom(UBound(FlashRom)).data(j) = PageData(j)
                        PageData(j) = &HFF
                    Next

                    PageDataIndex = 0
            End Select
        Loop

        Return True

HError:
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Returns False while a line is available. It sets pTmp to the text from pStartIndex up to,
    ''' but not including, the next LF, and moves pStartIndex past that LF; pBackGetSize becomes the
    ''' line length plus one. Returns True once no LF remains, so a last line without a trailing LF
    ''' is never returned. For example, ":00000001FF" plus LF read from index 1 finds the LF at 12,
    ''' giving size 12, an 11-character pTmp and a next start of 13.
    ''' </summary>
    Private Function IsReadComplete(ByRef pStrRsrc As String, ByRef pTmp As String, ByRef pStartIndex As Long, ByRef pBackGetSize As Long) As Boolean
        Dim tmpSize As Long
        tmpSize = InStr(pStartIndex, pStrRsrc, vbLf, CompareMethod.Text)
        pBackGetSize = tmpSize - pStartIndex + 1
        If tmpSize > 0 Then
            pTmp = Mid(pStrRsrc, pStartIndex, pBackGetSize - 1)
            pStartIndex += pBackGetSize
            Return False
        Else
            Return True
        End If
    End Function

End Module
