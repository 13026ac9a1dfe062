''' <summary>
''' Thin wrappers that set the main form's update progress bar and its status label, each by writing
''' one property. ControlBarStyleProgressBar maps the STYLE_ constants onto ProgressBarStyle values.
''' </summary>
Module modProgressBar

    '*************************************************************************
    '     FUNCTION   : InitProgressBar
    '     ARGUMENT   : なし
    '*************************************************************************
    Public Sub InitProgressBar()
        ' Zeroes and hides the bar; it stays hidden until ControlVisibleProgressBar(True) is
        ' called.
        FrmMain.PrgBarUpdate.Value = 0
        FrmMain.PrgBarUpdate.Visible = False
    End Sub

    Public Sub ControlBarStyleProgressBar(ByVal style As Integer)
        ' Any other value leaves the style unchanged.
        Select Case style
            Case STYLE_BLOCKS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Blocks
            Case STYLE_CONTINUOUS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Continuous
            Case STYLE_MARQUEE
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Marquee
        End Select
    End Sub

    Public Sub ControlVisibleProgressBar(ByVal bVisible As Boolean)
        FrmMain.PrgBarUpdate.Visible = bVisible
    End Sub

    Public Sub SetProgressBarValue(ByVal val As Integer)
        ' The value is passed through unchecked, and ProgressBar throws
        ' ArgumentOutOfRangeException if it lies outside Minimum and Maximum.
        FrmMain.PrgBarUpdate.Value = val
    End Sub

    Public Sub InitProgressBarMsg()
        FrmMain.LblProgress.Text = ""
    End Sub

    Public Sub PutProgressBarMsg(ByVal strMsg As String)
        FrmMain.LblProgress.Text = strMsg
    End Sub

End Module
