Public Class FrmMain

    Private Sub FrmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        InitButton()
        InitProgressBar()
        InitProgressBarMsg()
    End Sub

    Private Sub BtnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnWrite.Click
        Btn_Write_Job()
    End Sub

    Private Sub BtnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnExit.Click
        Btn_Exit_Job()
    End Sub

    Private Sub MnuVersionInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MnuVersionInfo.Click
        SubMsg(MSG_VERSION, "")
    End Sub

    Private Sub MnuVersionDetail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MnuVersionDetail.Click
        SubMsg(MSG_VERSION_DETAIL, "")
    End Sub

    ''' <summary>
    ''' fncSendBinary waits for ComStatus to leave Sts_Wait; a timeout ends that wait.
    ''' </summary>
    Private Sub TimTimeout_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimTimeout.Tick
        TimTimeout.Stop()
        ComStatus = Sts_TimeOut
    End Sub

    ''' <summary>
    ''' waitComPort waits until this timer is no longer Enabled.
    ''' </summary>
    Private Sub TimComportWait_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimComportWait.Tick
        TimComportWait.Stop()
    End Sub

    ''' <summary>
    ''' The one receive path: Mono never raises SerialPort.DataReceived, so the bytes that have
    ''' arrived are moved into RxBuffer here, where fncSendBinary reads them.
    ''' </summary>
    Private Sub TimReceive_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimReceive.Tick
        Do While SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0
            RxBuffer(RxReceivedIndex) = SerialPort1.ReadByte()
            RxReceivedIndex = RxReceivedIndex + 1
        Loop
    End Sub
End Class
