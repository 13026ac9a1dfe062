''' <summary>
''' Runs the updater's form on a thread of its own, as the program does, and the jobs on that
''' thread. A box that a job shows is modal: its text is taken and the box closed.
''' </summary>
Module Ui
    Private form As FrmMain

    Private Sub Start()
        Dim shown As New ManualResetEvent(False)
        Dim thread As New Thread(Sub()
                                     form = DWT_B01N_Updater_for_User.My.MyProject.Forms.FrmMain
                                     AddHandler form.Shown, Sub() shown.Set()
                                     Application.Run(form)
                                 End Sub)
        thread.IsBackground = True
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        shown.WaitOne()
    End Sub

    ''' <summary>
    ''' Runs job on the form's thread and gives the caption and text of the box it showed, or
    ''' Nothing.
    ''' </summary>
    Function Run(ByVal job As Action) As String
        Dim box As String = Nothing

        If form Is Nothing Then Start()
        form.Invoke(Sub()
                        Dim closer As New System.Windows.Forms.Timer With {.Interval = 50}
                        AddHandler closer.Tick, Sub()
                                                    For Each shown As Form In Application.OpenForms
                                                        If shown IsNot form Then
                                                            box = shown.Text & ": " & shown.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(shown)
                                                            shown.Close()
                                                            Exit For
                                                        End If
                                                    Next
                                                End Sub
                        closer.Start()
                        Try
                            job()
                        Finally
                            closer.Dispose()
                        End Try
                    End Sub)
        Return box
    End Function

    Function ButtonsShown() As Boolean
        Return form.Invoke(Function() form.BtnWrite.Visible And form.BtnExit.Visible)
    End Function
End Module

''' <summary>
''' A socat line whose far end the transmitter stand-in serves, registered as the unit's port.
''' </summary>
Class StandInLine
    Implements IDisposable

    Public ReadOnly Unit As Transmitter
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly socat As Process
    Private ReadOnly port As SerialPort
    Private ReadOnly server As Thread

    ''' <summary>
    ''' With serving False, nothing answers on the far end.
    ''' </summary>
    Sub New(ByVal model As Integer, ByVal codes() As Byte, Optional ByVal broken As Boolean = False, Optional ByVal serving As Boolean = True)
        Directory.CreateDirectory(folder)
        socat = Process.Start("socat", String.Format("pty,raw,echo=0,link={0}/transmitter pty,raw,echo=0,link={0}/updater", folder))
        Do Until File.Exists(folder & "/updater")
            Thread.Sleep(50)
        Loop
        Unit = New Transmitter(model, codes, broken)
        port = New SerialPort(folder & "/transmitter", 38400)
        port.Open()
        Unit.Register(folder & "/updater")
        server = New Thread(Sub()
                                If serving Then Unit.Serve(port)
                            End Sub)
        server.IsBackground = True
        server.Start()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Unit.Unregister()
        socat.Kill()
        socat.WaitForExit()
        server.Join()
        port.Close()
        Directory.Delete(folder, True)
    End Sub
End Class
