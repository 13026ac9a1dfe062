<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test reads images into the shared Eeprom and FlashRom arrays and checks the pages they
''' form.
''' </summary>
Public Class ResourceReaderTests

    ''' <summary>
    ''' Gives text for every resource image while it lives, in place of the files.
    ''' </summary>
    Private Class Image
        Inherits Resources.ResourceManager
        Implements IDisposable

        ''' <summary>
        ''' The generated Resource1 class keeps its ResourceManager in the shared resourceMan field
        ''' and builds one only while it is Nothing, so setting it routes every image lookup here;
        ''' Dispose clears it so the next lookup builds a real one.
        ''' </summary>
        Private Shared ReadOnly field As FieldInfo = GetType(DWT_B01N_Updater_for_User.My.Resources.Resource1).GetField("resourceMan", BindingFlags.NonPublic Or BindingFlags.Static)
        Private ReadOnly text As String

        Sub New(ByVal text As String)
            Me.text = text
            field.SetValue(Nothing, Me)
        End Sub

        ''' <summary>
        ''' Every name and culture get the same text, so any image read gets this hex.
        ''' </summary>
        Public Overrides Function GetString(ByVal name As String, ByVal culture As CultureInfo) As String
            Return text
        End Function

        Sub Dispose() Implements IDisposable.Dispose
            field.SetValue(Nothing, Nothing)
        End Sub
    End Class

    <Fact>
    Sub ChannelPlanLiesInPagesFromItsDestinationTable()
        Assert.True(Read_Resource_Channel_Plan(UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27))

        Assert.True(UBound(Eeprom) > 0)
        For i = 0 To UBound(Eeprom)
            Assert.Equal(EEP_CH_PLAN_ADR + 32 * i, Eeprom(i).PageStartAddress)
        Next
        ' Byte 0 is the count of codes less one (three codes), and bytes 1 and 2 give the first
        ' page address &H220 low byte first, as &H20, &H02.
        Assert.Equal(2S, Eeprom(0).data(0))
        Assert.Equal({&H20S, &H2S}, Eeprom(0).data.Skip(1).Take(2))
        Assert.Equal(CH_PLAN_CE21, Eeprom(1).data(1))
    End Sub

    <Fact>
    Sub CpuAndFpgaImagesSpanPagesAtTheirAddresses()
        Assert.True(Read_Resource_CPU(UPDATE_TARGET.B01N_MNT, UPDATE_TYPE_DWT_B01N.B01_RM))
        Assert.Equal({0, &H100}, FlashRom.Select(Function(page) page.PageStartAddress))
        Assert.Equal(FlashRom.Length, ReadFlashRom.Length)

        Assert.True(Read_Resource_FPGA(UPDATE_TARGET.B01))
        Assert.Equal({0, &H100}, FlashRom.Select(Function(page) page.PageStartAddress))
        Assert.Equal(255S, FlashRom(0).data(255))
    End Sub

    <Fact>
    Sub AnUnknownTargetOrTypeIsRefused()
        Assert.False(Read_Resource_Channel_Plan(TARGET_DWT_B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27))
        Assert.False(Read_Resource_Channel_Plan(UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.JB))
        Assert.False(Read_Resource_Channel_Plan(UPDATE_TARGET.B01N_MNT, UPDATE_TYPE_DWT_B01N_Channel_Plan.CN29_35))
        Assert.False(Read_Resource_CPU(UPDATE_TARGET.B01, 2))
        Assert.False(Read_Resource_FPGA(TARGET_DWT_B01))
    End Sub

    ''' <summary>
    ''' Each data record puts one &amp;HFF byte, the first at &amp;H01F0, below EEP_CH_PLAN_ADR, the
    ''' second at &amp;H2000; :00000001FF ends the file.
    ''' </summary>
    <Theory>
    <InlineData(":0101F000FF0F" & vbLf & ":00000001FF" & vbLf)>
    <InlineData(":01200000FFE0" & vbLf & ":00000001FF" & vbLf)>
    Sub AChannelPlanRecordOutOfRangeIsRefused(ByVal hex As String)
        Using New Image(hex)
            Assert.False(Read_Resource_Channel_Plan(UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27))
        End Using
    End Sub

    <Fact>
    Sub ARecordInAnotherPageCommitsThePartialPageFirst()
        ' &H205 is byte 5 of the 32-byte page &H200 and &H241 byte 1 of &H240; only touched pages
        ' are kept, none for &H220, and unwritten bytes stay &HFF.
        Using New Image(":01020500AA4E" & vbLf & ":01024100BB01" & vbLf & ":00000001FF" & vbLf)
            Assert.True(Read_Resource_Channel_Plan(UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N_Channel_Plan.CE21_27))
            Assert.Equal({&H200, &H240}, Eeprom.Select(Function(page) page.PageStartAddress))
            Assert.Equal({&HAAS, &HFFS}, {Eeprom(0).data(5), Eeprom(1).data(5)})
        End Using
        ' FPGA pages are 256 bytes, so &H005 and &H101 land in pages 0 and &H100.
        Using New Image(":01000500AA50" & vbLf & ":01010100BB42" & vbLf & ":00000001FF" & vbLf)
            Assert.True(Read_Resource_FPGA(UPDATE_TARGET.B01))
            Assert.Equal({0, &H100}, FlashRom.Select(Function(page) page.PageStartAddress))
            Assert.Equal({&HAAS, &HFFS}, {FlashRom(0).data(5), FlashRom(1).data(5)})
        End Using
    End Sub

    <Fact>
    Sub ExtendedAddressRecordsMoveThePages()
        ' A type 02 record sets a segment base of &H1000 × 16 = &H10000, and the byte is expected
        ' in FlashRom(&H100), the page index address ÷ 256.
        Using New Image(":020000021000EC" & vbLf & ":01000000AB54" & vbLf & ":00000001FF" & vbLf)
            Assert.True(Read_Resource_CPU(UPDATE_TARGET.B01, UPDATE_TYPE_DWT_B01N.B01N_CPU))
            Assert.Equal(&H100, UBound(FlashRom))
            Assert.Equal(&HABS, FlashRom(&H100).data(0))
        End Using
        ' A type 04 record sets the upper 16 address bits to 1, giving &H10000, yet FPGA pages are
        ' listed only as touched, so it is FlashRom(0).
        Using New Image(":020000040001F9" & vbLf & ":01000000AB54" & vbLf & ":00000001FF" & vbLf)
            Assert.True(Read_Resource_FPGA(UPDATE_TARGET.B01))
            Assert.Equal(&H10000, FlashRom(0).PageStartAddress)
            Assert.Equal(&HABS, FlashRom(0).data(0))
        End Using
    End Sub
End Class
