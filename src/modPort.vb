''' <summary>
''' Finds the unit's port in the registry, opens and closes it, and reads the destination that the
''' unit holds.
''' </summary>
Module modPort

    Public Sub InitDefaultTarget()
        TmpTarget = DEF_TARGET
    End Sub

    ''' <summary>
    ''' Looks under each model's USB path for an instance whose Device Parameters hold a port name.
    ''' The first found gives the port in sComNo and the model in tgt.
    ''' </summary>
    Public Function GetUseComNo(ByRef tgt As Short, ByRef sComNo As String) As Boolean
        Dim paths() As String = {PATH_DWT_B01N, PATH_DWT_B01N_ISO}
        Dim targets() As Short = {TARGET_DWT_B01N, TARGET_DWT_B01N_ISO}
        Dim usbKey As RegistryKey
        Dim paramKey As RegistryKey
        Dim i As Integer

        For i = 0 To UBound(paths)
            usbKey = Registry.LocalMachine.OpenSubKey(PATH_REG & paths(i))
            If usbKey IsNot Nothing Then
                For Each instance As String In usbKey.GetSubKeyNames()
                    paramKey = Registry.LocalMachine.OpenSubKey(PATH_REG & paths(i) & instance & PATH_DEVICE_PARAM)
                    If paramKey IsNot Nothing AndAlso paramKey.GetValue(STR_PORTNAME) IsNot Nothing Then
                        sComNo = paramKey.GetValue(STR_PORTNAME)
                        tgt = targets(i)
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Opens SerialPort1 on strSelectComPort with settings "baud,parity,data bits,stop bits", as
    ''' ParityNONE and ParityODD give them, trying up to n times.
    ''' </summary>
    Public Function PortOpen(ByVal settings As String, ByVal n As Short) As Boolean
        Dim fields() As String = Split(settings, ",")
        Dim i As Integer

        FrmMain.SerialPort1.PortName = strSelectComPort
        FrmMain.SerialPort1.BaudRate = fields(0)
        Select Case fields(1)
            Case "O"
                FrmMain.SerialPort1.Parity = Parity.Odd
            Case "E"
                FrmMain.SerialPort1.Parity = Parity.Even
            Case Else
                FrmMain.SerialPort1.Parity = Parity.None
        End Select
        FrmMain.SerialPort1.DataBits = fields(2)
        FrmMain.SerialPort1.StopBits = fields(3)

        For i = 1 To n
            Try
                FrmMain.SerialPort1.Open()
                Return True
            Catch ex As Exception
            End Try
        Next

        Return False
    End Function

    Public Sub PortClose()
        If FrmMain.SerialPort1.IsOpen Then
            FrmMain.SerialPort1.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens the port and reads the destination table at EEP_CH_PLAN_ADR into destinationAdr. The
    ''' port stays open for CheckDestination; a failed read has closed it.
    ''' </summary>
    Public Function GetDestination(ByVal sComNo As String, ByRef destinationAdr() As Integer) As Boolean
        If Not PortOpen(ParityNONE, 1) Then
            Return False
        End If

        Return SubSendReadEepromPage_Address(TargetType, EEP_CH_PLAN_ADR, destinationAdr)
    End Function

    ''' <summary>
    ''' Reads the destination code at each address of destinationAdr and gives the bandcode of their
    ''' group. False when a code belongs to no group or the codes name more than one.
    ''' </summary>
    Public Function CheckDestination(ByVal sComNo As String, ByVal destinationAdr() As Integer, ByRef strBandcode As String) As Boolean
        Dim code As Byte
        Dim band As String = ""
        Dim found As String
        Dim i As Integer

        For i = 0 To UBound(destinationAdr)
            If Not SubSendReadEepromPage_Destination(TargetType, destinationAdr(i), code) Then
                Return False
            End If
            found = GetBandcode(code)
            If found = "" Or (i > 0 And found <> band) Then
                Return False
            End If
            band = found
        Next

        strBandcode = band
        Return True
    End Function

    Private Function GetBandcode(ByVal code As Byte) As String
        Select Case code
            Case CH_PLAN_CE21, CH_PLAN_CE24, CH_PLAN_CE27
                Return STR_CE2127
            Case CH_PLAN_CE33, CH_PLAN_CE36, CH_PLAN_CE38
                Return STR_CE3338
            Case CH_PLAN_CE42, CH_PLAN_CE45, CH_PLAN_CE48
                Return STR_CE4248
            Case CH_PLAN_CE51, CH_PLAN_CE54, CH_PLAN_CE57
                Return STR_CE5157
            Case CH_PLAN_CE62, CH_PLAN_CE67
                Return STR_CE6267
            Case CH_PLAN_U1416, CH_PLAN_U1820, CH_PLAN_U2224
                Return STR_U1424
            Case CH_PLAN_U3032, CH_PLAN_U3436, CH_PLAN_U3840
                Return STR_U3040
            Case CH_PLAN_U4244, CH_PLAN_U4648, CH_PLAN_U5052
                Return STR_U4250
            Case CH_PLAN_J1, CH_PLAN_J2, CH_PLAN_J3, CH_PLAN_J4
                Return STR_J1234B
            Case CH_PLAN_JB
                Return STR_JB
            Case CH_PLAN_CN29, CH_PLAN_CN32, CH_PLAN_CN35
                Return STR_CN2935
            Case CH_PLAN_J1316, CH_PLAN_J1720, CH_PLAN_J2124, CH_PLAN_J1324
                Return STR_J_WL
            Case CH_PLAN_J2932, CH_PLAN_J3336, CH_PLAN_J3740, CH_PLAN_J2940
                Return STR_J_WM
            Case CH_PLAN_J4144, CH_PLAN_J4548, CH_PLAN_J4952, CH_PLAN_J53, CH_PLAN_J4153
                Return STR_J_WH
            Case CH_PLAN_J1_2L, CH_PLAN_J1_2M, CH_PLAN_J1_2H, CH_PLAN_J1_2G
                Return STR_J_1_2G
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Rewrites the main CPU when the destination could not be read from the unit.
    ''' </summary>
    Public Function ReWrite_MainCPU(ByVal tgt As Short) As Boolean
        Dim iRet As Short

        Return SubWriteMainCPU(tgt, iRet)
    End Function

    ''' <summary>
    ''' Reads the destination back from the unit after the new channel plan is written and checks
    ''' that its bandcode is strSelectDestination.
    ''' </summary>
    Public Function Check_BandcodeAndDestination(ByVal tgt As Short) As Boolean
        Dim destinationAdr(0) As Integer
        Dim strBandcode As String = ""
        Dim ret As Boolean

        ret = GetDestination(strSelectComPort, destinationAdr) AndAlso CheckDestination(strSelectComPort, destinationAdr, strBandcode) AndAlso strBandcode = strSelectDestination
        PortClose()

        Return ret
    End Function
End Module
