' Runs the main form's Write and Exit buttons and the update sequence behind Write. Btn_Write_Job
' hides the buttons and shows a progress bar. It finds the COM port for the target and reads the
' destination, rewriting the main CPU and reading again if the first read fails. It then writes
' the channel plan, main CPU, FPGA (only for some targets) and RM CPU data, then resets. Any
' failed step jumps to a shared cleanup that closes the port, restores the buttons and shows the
' message held in iRet.
Option Strict Off
Option Explicit On

Module modButton
    Public Sub InitButton()
        '-----------------------------------------------------------------
        '               DWT-B01N Updaterの初期状態で表示されるボタンの設定
        '-----------------------------------------------------------------


        frmMain.BtnWrite.Visible = True
        ' Only visibility is set here; Enabled is left as it was.
        frmMain.BtnExit.Visible = True
    End Sub

    Public Sub ControlEnabledButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        '-----------------------------------------------------------------
        '               ボタンの操作許可・不許可を設定する
        '-----------------------------------------------------------------

        frmMain.BtnWrite.Enabled = bWrite
        frmMain.BtnExit.Enabled = bExit
    End Sub

    Public Sub ControlVisibleButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        '-----------------------------------------------------------------
        '               ボタンの表示・非表示を設定する
        '-----------------------------------------------------------------

        frmMain.BtnWrite.Visible = bWrite
        frmMain.BtnExit.Visible = bExit
    End Sub

    Public Sub Btn_Write_Job()

        '-----------------------------------------------------------------
        '               Writeボタンがクリックされたときの処理
        '-----------------------------------------------------------------


        '----------------------------------------------
        'ダイアログ表示
        '----------------------------------------------
        Dim sComNo As String = ""
        'ComPort番号

        Dim iRet As Short
        'パラメータ書き込みチェックの戻り値

        Dim destinationAdr(0) As Integer
        'ダウンロード機種の判定に使用

        Dim strBandcode As String = ""

        ' Stays False unless GetUseComNo returns True, and False aborts with the connect error.
        Dim flag As Boolean
        'レジストリ読込みフラグ

        flag = False

        'エラーが発生した場合
        On Error GoTo Err_

        '----------------------------------------------
        '   初期設定
        '----------------------------------------------
        InitDefaultTarget()

        '----------------------------------------------
        '   ボタン非表示
        '----------------------------------------------
        ControlVisibleButton(False, False)

        '----------------------------------------------
        '   プログレスバー準備
        '----------------------------------------------
        ControlVisibleProgressBar(True)

        '----------------------------------------------
        '   プログレスバースタイル切り替え(Mystyle:マーキー) [Mysutule:ブロック]
        '----------------------------------------------
        ControlBarStyleProgressBar(STYLE_MARQUEE)

        '----------------------------------------------
        '   プログレスバー表示値セット
        '----------------------------------------------
        PutProgressBarMsg("Now connecting...")

        '----------------------------------------------
        '   機種別ComPortの取得
        '----------------------------------------------
        If GetUseComNo(TmpTarget, sComNo) Then
            ' Stored in a shared variable so code outside this routine can use the chosen port.
            strSelectComPort = sComNo
            flag = True
        End If

        '----------------------------------------------
        'レジストリの読込
        '----------------------------------------------
        If flag = True Then
            ' TargetType takes the target only once a port is found; every later step reads
            ' TargetType, not TmpTarget.
            TargetType = TmpTarget
        Else
            iRet = MSG_ERR_CONNECT
            GoTo JOBERR
        End If

        ' Marquee style covers the open-ended connect phase; block style is used from here on.
        ControlBarStyleProgressBar(STYLE_BLOCKS)
        '----------------------------------------------
        '   宛先情報
        '----------------------------------------------
        If GetDestination(sComNo, destinationAdr) Then
            If CheckDestination(sComNo, destinationAdr, strBandcode) Then
                strSelectDestination = strBandcode
                GoTo JobJump
            Else
                ' The text "Nothing" is stored, not the Nothing value.
                strSelectDestination = "Nothing"
                iRet = MSG_ERR_DESTINATION
                GoTo JOBERR
            End If
        Else
            PortClose()
            If ReWrite_MainCPU(TargetType) Then
                If GetDestination(sComNo, destinationAdr) Then
                    If CheckDestination(sComNo, destinationAdr, strBandcode) Then
                        strSelectDestination = strBandcode
                        GoTo JobJump
                    Else
                        strSelectDestination = "Nothing"
                        iRet = MSG_ERR_DESTINATION
                        GoTo JOBERR
                    End If
                Else
                    iRet = MSG_ERR_UPDATE
                    GoTo JOBERR
                End If
            Else
                iRet = MSG_ERR_UPDATE
                GoTo JOBERR
            End If
        End If

        '----------------------------------------------
        '   Command> 書込み
        '----------------------------------------------
JobJump:

        ' Reached from both the first read and the retry path, so the port is closed before any
        ' write step on either path.
        PortClose()

        'チャンネルプラン書き込み
        If Not SubWriteChannelPlan(TargetType, iRet, strSelectDestination) Then
            ' Any code SubWriteChannelPlan put in iRet is replaced with the general update error.
            iRet = MSG_ERR_UPDATE
            GoTo JOBERR
        End If

        'bandcode,destinationの一致を確認
        Select Case TargetType
            ' eFMJPN skips this bandcode/destination check but is still written below.
            Case eFM, eAM, eTV, eTVMono, eAMFM, eDT, eAMTV, eAMSG
                If Not Check_BandcodeAndDestination(TargetType) Then
                    iRet = MSG_ERR_UPDATE
                    GoTo JOBERR
                End If
        End Select

        'オーディオタイプ書き込み
        If Not SubWriteMainCPU(TargetType, iRet) Then
            iRet = MSG_ERR_UPDATE
            GoTo JOBERR
        End If

        ' eTV, eTVMono and eAMFM skip the FPGA write; all other listed targets write it between
        ' the main CPU and RM CPU steps.
        Select Case TargetType
            'FM,FMJPN,AM,DT,AMTV,AMSGの場合にFPGAを書込む
            Case eFM, eFMJPN, eAM, eDT, eAMTV, eAMSG
                If Not SubWriteFPGA(TargetType, iRet) Then
                    iRet = MSG_ERR_UPDATE
                    GoTo JOBERR
                End If
        End Select

        'オーディオタイプ書き込み(RMCPU)
        If Not SubWriteRmCPU(TargetType, iRet) Then
            iRet = MSG_ERR_UPDATE
            GoTo JOBERR
        End If

        'リセットコマンド
        If Not SubResetMainCPU(iRet) Then
            iRet = MSG_ERR_UPDATE
            GoTo JOBERR
        End If

        '----------------------------------------------
        '   書込み終了
        '----------------------------------------------
        ControlVisibleProgressBar(False)
        ' Resets the bar so the next run starts from zero.
        SetProgressBarValue(0)

        ControlVisibleButton(True, True)

        PutProgressBarMsg("")

        ' Every case leaves with Exit Sub. Without it, execution would fall through into the Err_
        ' cleanup and show an error after a successful write. Targets not listed end silently.
        Select Case TargetType
            Case eFM
                'FM用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_B01, "")
                Exit Sub
            Case eFMJPN
                'FMJPN用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWR_S01D, "")
                Exit Sub
            Case eAM
                'AM用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_P01, "")
                Exit Sub
            Case eTV
                'TV用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWM_01, "")
                Exit Sub
            Case eTVMono
                'TVMono用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_B01_E, "")
                Exit Sub
            Case eAMFM
                'AMFM用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_P01_E, "")
                Exit Sub
            Case eDT
                'DT用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_B01N, "")
                Exit Sub
            Case eAMSG
                'AMSG用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWT_B01N_ISO, "")
                Exit Sub
            Case eAMTV
                'AMTV用書き込み完了メッセージ
                SubMsg(MSG_COMPLETE_DWM_02N, "")
                Exit Sub
            Case Else
                Exit Sub
        End Select
' Unexpected runtime errors and checked failures share this cleanup. A runtime error reports
' 102, as a failed step does.
Err_:
        ' Only the On Error path passes through here. GoTo JOBERR enters below this line and so
        ' keeps a specific code such as MSG_ERR_CONNECT or MSG_ERR_DESTINATION.
        iRet = MSG_ERR_UPDATE
JOBERR:
        ' Called on every failure path, including the connect failure where the port was never
        ' opened.
        PortClose()
        'ポートを閉じる
        'プログレスバー非表示
        ControlVisibleProgressBar(False)
        ' Buttons come back enabled-state unchanged, only made visible again.
        ControlVisibleButton(True, True)
        PutProgressBarMsg("")

        ' The shown message is whatever iRet holds at this point.
        SubMsg(iRet, "")

    End Sub

    Public Sub Btn_Exit_Job()
        '-----------------------------------------------------------------
        '               Exitボタンがクリックされたときの処理
        '-----------------------------------------------------------------

        frmMain.Close()
        End
    End Sub
End Module
