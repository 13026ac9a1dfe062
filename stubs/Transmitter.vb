''' <summary>
''' Stand-in for the transmitter, which can't be had here. It answers the updater's frames on a
''' serial line with the work done on memory it keeps: the TX and main EEPROMs, the FPGA flash, the
''' remote CPU flash and the main CPU flash.
''' A frame from the updater is 02h, a two-byte count, a group, a command and its arguments; the
''' arguments' length comes from the command, since some frames count their bytes otherwise. The
''' answer is 02h, a two-byte count of the bytes after it, 41h (ACK) or 4Eh (NAK), then the payload.
''' </summary>
Public Class Transmitter
    Private Const ACK As Byte = &H41
    Private Const NAK As Byte = &H4E
    Private Const FLASH_TYPE As Byte = &H1
    ''' <summary>EEP_CH_PLAN_ADR: the destination table.</summary>
    Private Const CH_PLAN_ADR As Integer = &H200
    Private Const USB_ROOT As String = "SYSTEM\CurrentControlSet\Enum\USB"

    Public ReadOnly TxEeprom() As Byte
    Public ReadOnly MainEeprom(&HFFFF) As Byte
    Public ReadOnly FpgaFlash(8 * &H10000 - 1) As Byte
    Public ReadOnly RmFlash(&HFFFF) As Byte
    Public ReadOnly MainCpuFlash(480 * &H100 - 1) As Byte
    ''' <summary>PATH_DWT_B01N or PATH_DWT_B01N_ISO, after the model.</summary>
    Public ReadOnly UsbPath As String
    ''' <summary>While True, EEPROM commands are answered NAK: the main CPU must be written and started.</summary>
    Public Broken As Boolean
    Private cpuWritten As Boolean

    ''' <summary>
    ''' model is 1 for a first-version unit, 2 for a second-version one. codes are the destination
    ''' codes, laid at CH_PLAN_ADR as the updater reads them: the count less one, then an address
    ''' a code, low byte first; each address points at a page whose byte 1 holds its code.
    ''' </summary>
    Public Sub New(ByVal model As Integer, ByVal codes() As Byte, ByVal brokenCpu As Boolean)
        Dim i As Integer

        UsbPath = If(model = 2, "\Vid_054c&Pid_0b92\", "\Vid_054c&Pid_097f\")
        ReDim TxEeprom(If(model = 2, 8191, 4095))
        For Each memory As Byte() In {TxEeprom, MainEeprom, FpgaFlash, RmFlash, MainCpuFlash}
            For i = 0 To UBound(memory)
                memory(i) = &HFF
            Next
        Next

        TxEeprom(CH_PLAN_ADR) = UBound(codes)
        For i = 0 To UBound(codes)
            TxEeprom(CH_PLAN_ADR + 1 + 2 * i) = (CH_PLAN_ADR + 32 * (i + 1)) Mod 256
            TxEeprom(CH_PLAN_ADR + 2 + 2 * i) = (CH_PLAN_ADR + 32 * (i + 1)) \ 256
            TxEeprom(CH_PLAN_ADR + 32 * (i + 1)) = i
            TxEeprom(CH_PLAN_ADR + 32 * (i + 1) + 1) = codes(i)
        Next
        Broken = brokenCpu
    End Sub

    ''' <summary>
    ''' Registers port as Windows' driver does: the PortName value under the model's USB path, an
    ''' instance key and Device Parameters, in HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Sub Register(ByVal port As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(USB_ROOT & UsbPath & "1\Device Parameters")
            key.SetValue("PortName", port)
            key.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Takes the port away, as when the unit is unplugged.
    ''' </summary>
    Public Sub Unregister()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(USB_ROOT & UsbPath & "1\Device Parameters", True)
            key.DeleteValue("PortName")
        End Using
    End Sub

    ''' <summary>
    ''' Answers the frames that arrive on port until the line ends.
    ''' </summary>
    Public Sub Serve(ByVal port As SerialPort)
        Dim header(3) As Byte
        Dim args() As Byte
        Dim payload() As Byte
        Dim reply() As Byte
        Dim first As Integer

        Try
            Do
                first = port.ReadByte()
                If first = -1 Then
                    Return
                ElseIf first = &H2 Then
                    header = ReadBytes(port, 4)
                    args = ReadBytes(port, ArgLength(header(2), header(3), header(0) * 256 + header(1)))
                    payload = Answer(header(2), header(3), args)
                    reply = New Byte(3 + If(payload Is Nothing, 0, payload.Length)) {}
                    reply(0) = &H2
                    reply(3) = If(payload Is Nothing, NAK, ACK)
                    reply(1) = (reply.Length - 3) \ 256
                    reply(2) = (reply.Length - 3) Mod 256
                    If payload IsNot Nothing Then payload.CopyTo(reply, 4)
                    Console.WriteLine("{0:X2} {1:X2} {2}: {3}", header(2), header(3), BitConverter.ToString(args, 0, Math.Min(args.Length, 3)), If(payload Is Nothing, "NAK", "ACK"))
                    port.Write(reply, 0, reply.Length)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is OverflowException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is IO.IOException
            ' The line ended: a byte of -1 within a frame, or a hangup, which Mono's poll reports as a timeout.
        End Try
    End Sub

    Private Shared Function ReadBytes(ByVal port As SerialPort, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim i As Integer

        For i = 0 To count - 1
            data(i) = port.ReadByte()
        Next
        Return data
    End Function

    ''' <summary>
    ''' The bytes that follow group and command; count - 2 for a command not listed here.
    ''' </summary>
    Private Shared Function ArgLength(ByVal group As Byte, ByVal command As Byte, ByVal count As Integer) As Integer
        Select Case group * 256 + command
            Case &H309, &H307
                Return 2
            Case &H30A
                Return 2 + 32 + 1
            Case &H308
                Return 2 + 8
            Case &H101, &H504
                Return 3
            Case &H103, &H203, &H503
                Return 3 + 256
            Case &H100, &H200, &H202, &H50C, &H50B
                Return 0
            Case Else
                Return count - 2
        End Select
    End Function

    ''' <summary>
    ''' Does the command's work and gives its payload, or Nothing for a NAK.
    ''' </summary>
    Public Function Answer(ByVal group As Byte, ByVal command As Byte, ByVal args() As Byte) As Byte()
        Dim address As Integer

        If group = &H3 And Broken Then
            Return Nothing
        End If
        Try
            Select Case group * 256 + command
                Case &H309
                    Return Copy(TxEeprom, args(0) * 256 + args(1), 32)
                Case &H30A
                    Array.Copy(args, 2, TxEeprom, args(0) * 256 + args(1), 32)
                Case &H307
                    Return Copy(MainEeprom, args(1) * 256 + args(0), 8)
                Case &H308
                    Array.Copy(args, 2, MainEeprom, args(1) * 256 + args(0), 8)
                Case &H100, &H200
                    Return {FLASH_TYPE}
                Case &H101
                    Fill(FpgaFlash, args(0) * &H10000, &H10000)
                Case &H202
                    Fill(RmFlash, 0, RmFlash.Length)
                Case &H103, &H203, &H501, &H503, &H504
                    address = args(0) * &H10000 + args(1) * &H100 + args(2)
                    Select Case group * 256 + command
                        Case &H103
                            Array.Copy(args, 3, FpgaFlash, address, 256)
                        Case &H203
                            Array.Copy(args, 3, RmFlash, address, 256)
                        Case &H501
                            Fill(MainCpuFlash, address, 256)
                        Case &H503
                            Array.Copy(args, 3, MainCpuFlash, address, 256)
                            cpuWritten = True
                        Case &H504
                            Return Copy(MainCpuFlash, address, 256)
                    End Select
                Case &H50C
                Case &H50B
                    Broken = Broken And Not cpuWritten
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
        Return New Byte() {}
    End Function

    Private Shared Function Copy(ByVal memory() As Byte, ByVal address As Integer, ByVal length As Integer) As Byte()
        Dim data(length - 1) As Byte

        Array.Copy(memory, address, data, 0, length)
        Return data
    End Function

    Private Shared Sub Fill(ByVal memory() As Byte, ByVal address As Integer, ByVal length As Integer)
        Dim i As Integer

        For i = address To address + length - 1
            memory(i) = &HFF
        Next
    End Sub
End Class

Module Program
    ''' <summary>
    ''' Arguments: the model (1 or 2), this end of the line, the updater's end (the port that is
    ''' registered), the destination codes joined by commas, and "broken" to start with a broken
    ''' main CPU.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim unit As New Transmitter(CInt(args(0)), Array.ConvertAll(args(3).Split(","c), Function(c) CByte(c)), args.Length > 4 AndAlso args(4) = "broken")
        Dim port As New SerialPort(args(1), 38400, Parity.None, 8, StopBits.One)

        port.Open()
        unit.Register(args(2))
        Console.WriteLine("Serving on {0}", args(1))
        unit.Serve(port)
    End Sub
End Module
