''' <summary>
''' The update job as the form runs it (Btn_Write_Job), on the transmitter stand-in.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Ui.Run joins caption and box text with ": ", so this is the caption and the opening of the
    ''' completion text; each test appends the version it expects.
    ''' </summary>
    Private Const COMPLETE As String = "DWT-B01N Updater: Firmware of DWT-B01N was updated to "

    Private Shared Function Write() As String
        ' The job runs on the form's thread; Nothing means it showed no box.
        Return Ui.Run(AddressOf Btn_Write_Job)
    End Function

    ''' <summary>
    ''' The pages of an image, as its reader parses them, stand in memory; FPGA bytes are stored
    ''' bit-reversed.
    ''' </summary>
    Private Shared Sub Holds(ByVal memory() As Byte, ByVal pages As IEnumerable(Of Short()), ByVal starts As IEnumerable(Of Integer), Optional ByVal reversed As Boolean = False)
        ' Zip stops at the shorter sequence, so pages and starts must come from the same page
        ' array in the same order.
        For Each page In pages.Zip(starts, Function(data, start) New With {data, start})
            ' CByte throws for a Short above 255; reversed pages are compared after their bits are
            ' mirrored.
            Assert.Equal(page.data.Select(Function(b) If(reversed, Reverse(b), CByte(b))), memory.Skip(page.start).Take(page.data.Length))
        Next
    End Sub

    ''' <summary>
    ''' Mirrors the low eight bits, bit 0 to bit 7: &amp;HA0 (bits 5 and 7) gives &amp;H05, and 1
    ''' gives &amp;H80.
    ''' </summary>
    Private Shared Function Reverse(ByVal b As Short) As Byte
        Dim bit As Integer
        Dim reversed As Byte
        For bit = 0 To 7
            reversed = reversed Or ((b >> bit) And 1) << (7 - bit)
        Next
        Return reversed
    End Function

    ''' <summary>
    ''' Each read refills Eeprom or FlashRom, so every check must follow its own read; FlashRom
    ''' serves the main CPU, remote and FPGA images in turn.
    ''' </summary>
    Private Shared Sub HoldsImages(ByVal unit As Transmitter, ByVal tgt As Short, ByVal plan As Integer)
        Assert.True(Read_Resource_Channel_Plan(tgt, plan))
        Holds(unit.TxEeprom, Eeprom.Select(Function(p) p.data), Eeprom.Select(Function(p) p.PageStartAddress))
        Assert.True(Read_Resource_CPU(tgt, UPDATE_TYPE_DWT_B01N.B01N_CPU))
        Holds(unit.MainCpuFlash, FlashRom.Select(Function(p) p.data), FlashRom.Select(Function(p) p.PageStartAddress))
        Assert.True(Read_Resource_CPU(tgt, UPDATE_TYPE_DWT_B01N.B01_RM))
        Holds(unit.RmFlash, FlashRom.Select(Function(p) p.data), FlashRom.Select(Function(p) p.PageStartAddress))
        Assert.True(Read_Resource_FPGA(tgt))
        Holds(unit.FpgaFlash, FlashRom.Select(Function(p) p.data), FlashRom.Select(Function(p) p.PageStartAddress), True)
    End Sub

    <Fact>
    Sub AFirstVersionUnitIsUpdatedToItsImages()
        ' One code lays 0, then address &H220 low byte first, at EEP_CH_PLAN_ADR, and CH_PLAN_CE21
        ' in byte 1 of the page at &H220.
        Using line As New StandInLine(1, {CH_PLAN_CE21})
            Assert.Equal(COMPLETE & "1.14." & vbCrLf & "Please confirm a version from a VERSION menu of DWT-B01N.", Write())
            Assert.True(Ui.ButtonsShown())
            HoldsImages(line.Unit, UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27)
        End Using
    End Sub

    <Fact>
    Sub ASecondVersionUnitIsUpdatedToItsImages()
        Using line As New StandInLine(2, {CH_PLAN_JB})
            Assert.StartsWith(COMPLETE & "2.04.", Write())
            HoldsImages(line.Unit, UPDATE_TARGET.B01N_MNT, UPDATE_TYPE_DWT_B01N_Channel_Plan.JB)
        End Using
    End Sub

    <Fact>
    Sub ABrokenMainCpuIsRewrittenBeforeTheDestinationIsReadAgain()
        ' Both codes fall in GetBandcode's STR_U3040 group; Broken NAKs every group-3 command
        ' until the CPU is written and &H50B follows, so Broken False shows the CPU was rewritten.
        Using line As New StandInLine(1, {CH_PLAN_U3032, CH_PLAN_U3840}, True)
            Assert.StartsWith(COMPLETE & "1.14.", Write())
            Assert.False(line.Unit.Broken)
            HoldsImages(line.Unit, UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.U30_41)
        End Using
    End Sub

    <Fact>
    Sub NoUnitInTheRegistryEndsInBox100()
        ' No line is opened, so GetUseComNo is expected to find no registered port.
        Assert.Equal("DWT-B01N Updater: Please identify connection between DWT-B01N and PC." & vbCrLf & "Or please install USB driver.", Write())
        Assert.True(Ui.ButtonsShown())
    End Sub

    <Theory>
    <InlineData(New Byte() {200})>
    <InlineData(New Byte() {CH_PLAN_CE21, CH_PLAN_CE33})>
    Sub AnUnknownOrMixedDestinationEndsInBox101(ByVal codes() As Byte)
        ' 200 is expected to match no group, and CE21 and CE33 fall in different groups, so
        ' CheckDestination fails either way.
        Using line As New StandInLine(1, codes)
            Assert.Equal("DWT-B01N Updater: Unknown destination was detected.", Write())
            Assert.Equal("Nothing", strSelectDestination)
            Assert.True(Ui.ButtonsShown())
        End Using
    End Sub

    <Theory>
    <InlineData(1, CH_PLAN_CE51)>
    <InlineData(1, CH_PLAN_JB)>
    <InlineData(2, CH_PLAN_CE67)>
    Sub ADestinationWithNoImageForTheModelEndsInBox102(ByVal model As Integer, ByVal code As Byte)
        Using line As New StandInLine(model, {code})
            Assert.StartsWith("DWT-B01N Updater: An error occurred during update.", Write())
            Assert.True(Ui.ButtonsShown())
            ' Byte 1 of the first code's page at &H220 still holds the code, so the table was
            ' never rewritten.
            Assert.Equal(code, line.Unit.TxEeprom(EEP_CH_PLAN_ADR + 33))
        End Using
    End Sub

    <Fact>
    Sub TheEepromCallsReadAndWriteTheUnit()
        Dim table(31) As Byte
        Dim written() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim back(7) As Byte
        Dim answers As New List(Of Boolean)

        Using line As New StandInLine(2, {CH_PLAN_J1_2G})
            Ui.Run(Sub()
                       answers.Add(GetUseComNo(TargetType, strSelectComPort))
                       answers.Add(PortOpen(ParityNONE, 1))
                       answers.Add(SubPageReadTXEepRom(TargetType, EEP_CH_PLAN_ADR, table))
                       ' The Transmitter takes main EEPROM addresses low byte first, unlike TX
                       ' EEPROM addresses, and answers 8 bytes a page.
                       answers.Add(SubPageWriteMainEepRom(&H1234, written))
                       answers.Add(SubPageReadMainEepRom(&H1234, back))
                       ' A read for a target other than the registered model is expected to fail.
                       answers.Add(Not SubPageReadTXEepRom(TARGET_DWR_S02D, EEP_CH_PLAN_ADR, table))
                       PortClose()
                   End Sub)
            Assert.Equal({True, True, True, True, True, True}, answers)
            Assert.Equal(TARGET_DWT_B01N_ISO, TargetType)
            Assert.Equal(line.Unit.TxEeprom.Skip(EEP_CH_PLAN_ADR).Take(32), table)
            Assert.Equal(written, back)
            Assert.Equal(written, line.Unit.MainEeprom.Skip(&H1234).Take(8))
        End Using
    End Sub

    <Fact>
    Sub ACallThatGetsNoAnswerTimesOutAndClosesThePort()
        Dim answers As New List(Of Boolean)

        ' With nothing answering, only TimTimeout can end the wait, and the port is then expected
        ' closed.
        Using line As New StandInLine(1, {CH_PLAN_CE21}, serving:=False)
            Ui.Run(Sub()
                       answers.Add(GetUseComNo(TargetType, strSelectComPort))
                       answers.Add(PortOpen(ParityNONE, 1))
                       answers.Add(SubPageReadMainEepRom(0, New Byte(7) {}))
                       answers.Add(DWT_B01N_Updater_for_User.My.MyProject.Forms.FrmMain.SerialPort1.IsOpen)
                   End Sub)
        End Using
        Assert.Equal({True, True, False, False}, answers)
    End Sub

    <Theory>
    <InlineData(MSG_COMPLETE_DWT_B01N_ISO, "Firmware of DWT-B01N was updated to 2.04.")>
    <InlineData(MSG_ERR_DESTINATION, "Unknown destination was detected.")>
    <InlineData(MSG_VERSION_DETAIL, "Destination: CE2127" & vbCrLf & vbCrLf & "COM Port: Nothing")>
    <InlineData(MSG_VERSION, "Version 2.04 Updater for DWT-B01N Version 2.XX unit.")>
    Sub SubMsgBuildsTheBoxOfACode(ByVal code As Short, ByVal text As String)
        ' These shared fields outlive the test; the assembly attribute keeps tests serial, and an
        ' empty port is expected to show as "Nothing".
        strSelectDestination = STR_CE2127
        strSelectComPort = ""
        Assert.Contains(text, Ui.Run(Sub() SubMsg(code, "")))
    End Sub
End Class
