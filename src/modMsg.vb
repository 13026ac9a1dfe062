''' <summary>
''' Builds the text and style for one of a fixed set of numbered messages and shows it in a modal
''' MsgBox titled with the main form's caption. SubMsg is the single entry point: the caller passes
''' a message code, an outer Select Case picks the wording, and for several codes a nested Select on
''' DEF_TARGET inserts the device name or version banner for the build target. The version detail
''' message also reads the shared strSelectDestination and strSelectComPort values, so those should
''' hold current values before that code is requested. A runtime error skips the box and makes the
''' function return 0.
''' </summary>
Module modMsg
    Public Function SubMsg(ByRef intMsg As Short, ByRef strMsg As String) As Short
        ' Starts empty so that an unmatched code, or an unmatched DEF_TARGET under the version
        ' code, still reaches MsgBox with blank text rather than an unassigned string.
        Dim strDisp As String = ""
        ' Left unassigned it is 0, which is MsgBoxStyle.OkOnly, so a code that sets no style of
        ' its own gets an OK button and no icon.
        Dim intStyle As MsgBoxStyle
        Dim strTitle As String
        ' Any error from here on jumps to the label at the end, which has no Return, so the
        ' function yields the Short default 0; MsgBox results start at 1, so 0 marks a failure for
        ' the caller.
        On Error GoTo ERROR_SubMsg

        ' Reusing the main form's caption gives every dialog the same title as the application
        ' window.
        strTitle = FrmMain.Text

        Select Case intMsg
            ' Each completion code pairs a fixed "updated to" line with a prompt to check the
            ' version on the unit, and uses the Information icon.
            Case MSG_COMPLETE_DWT_B01
                strDisp = "Firmware of DWT-B01 was updated to 1.31." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-B01."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWR_S01D
                strDisp = "Firmware of DWR-S01D was updated to 1.10." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWR-S01D."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_P01
                strDisp = "Firmware of DWT-P01 was updated to 1.21." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-P01."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWM_01
                strDisp = "Firmware of DWM-01 was updated to 1.11." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWM-01."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_B01_E
                strDisp = "Firmware of DWT-B01 was updated to 2.22." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-B01."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_P01_E
                strDisp = "Firmware of DWT-P01 was updated to 2.11." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-P01."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_B01N
                strDisp = "Firmware of DWT-B01N was updated to 1.14." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-B01N."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWM_02N
                strDisp = "Firmware of DWM-02N was updated to 1.02." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWM-02N."
                intStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_B01N_ISO
                strDisp = "Firmware of DWT-B01N was updated to 2.04." + vbCrLf
                strDisp += "Please confirm a version from a VERSION menu of DWT-B01N."
                intStyle = MsgBoxStyle.Information
            Case MSG_VERSION
                ' The selector is DEF_TARGET (9), so only the Case 9 text is ever built. The same
                ' holds for the inner selects in codes 100, 102 and 103, and all of them name
                ' DWT-B01N.
                Select Case DEF_TARGET
                    Case 1
                        strDisp = "Version 1.31 Updater"
                        strDisp += " for DWT-B01 Version 1.XX unit." + vbCrLf + vbCrLf
                        strDisp += "                               and" + vbCrLf + vbCrLf
                        strDisp += "Version 2.22 Updater"
                        strDisp += " for DWT-B01 Version 2.XX unit."
                    Case 2
                        strDisp = "DWR-S01D 1.10 Updater"
                    Case 3
                        strDisp = "Version 1.21 Updater for DWT-P01 Version 1.XX unit." + vbCrLf + vbCrLf
                        strDisp += "                               and" + vbCrLf + vbCrLf
                        strDisp += "Version 2.11 Updater for DWT-P01 Version 2.XX unit."
                    Case 4
                        strDisp = "DWM-01 1.11 Updater"
                    Case 9
                        strDisp = "Version 1.14 Updater"
                        strDisp += " for DWT-B01N Version 1.XX unit." + vbCrLf + vbCrLf
                        strDisp += "                               and" + vbCrLf + vbCrLf
                        strDisp += "Version 2.04 Updater"
                        strDisp += " for DWT-B01N Version 2.XX unit."
                    Case 10
                        strDisp = "DWM-02N 1.02 Updater"
                End Select
                ' Version text is informational only, so it gets the plain OK style with no icon.
                intStyle = MsgBoxStyle.OkOnly
            Case MSG_ERR_CONNECT
                strDisp = "Please identify connection between "
                ' The device name is spliced between the fixed lead-in and tail; if DEF_TARGET
                ' matches no case, the sentence is still built but with the name left out.
                Select Case DEF_TARGET
                    Case 1
                        strDisp += "DWT-B01"
                    Case 2
                        strDisp += "DWR-S01D"
                    Case 3
                        strDisp += "DWT-P01"
                    Case 4
                        strDisp += "DWM-01"
                    Case 9
                        strDisp += "DWT-B01N"
                    Case 10
                        strDisp += "DWM-02N"
                End Select
                strDisp += " and PC." + vbCrLf
                strDisp += "Or please install USB driver."
                intStyle = MsgBoxStyle.Critical
            Case MSG_ERR_DESTINATION
                strDisp = "Unknown destination was detected."
                intStyle = MsgBoxStyle.Critical
            Case MSG_ERR_UPDATE
                strDisp = "An error occurred during update. After rebooting "
                ' As with the connect message, the name comes from DEF_TARGET, so the reboot
                ' advice names the build target rather than anything read from the connected unit.
                Select Case DEF_TARGET
                    Case 1
                        strDisp += "DWT-B01"
                    Case 2
                        strDisp += "DWR-S01D"
                    Case 3
                        strDisp += "DWT-P01"
                    Case 4
                        strDisp += "DWM-01"
                    Case 9
                        strDisp += "DWT-B01N"
                    Case 10
                        strDisp += "DWM-02N"
                End Select
                strDisp += ", please update it again."
                intStyle = MsgBoxStyle.Critical
            ' Builds a multi-line summary: the target banner, then fixed GUI version and build
            ' stamp lines, then the runtime destination and port, each item followed by a blank
            ' line except the last.
            Case MSG_VERSION_DETAIL
                Select Case DEF_TARGET
                    Case 1
                        strDisp = "DWT-B01 Version 1.31/2.22 Updater"
                        strDisp += vbCrLf + vbCrLf
                    Case 2
                        strDisp = "DWR-S01D Version 1.10 Updater" + vbCrLf + vbCrLf
                    Case 3
                        strDisp = "DWT-P01 Version 1.21/2.11 Updater" + vbCrLf + vbCrLf
                    Case 4
                        strDisp = "DWM-01 Version 1.11 Updater" + vbCrLf + vbCrLf
                    Case 9
                        strDisp = "DWT-B01N Version 1.14/2.04 Updater"
                        strDisp += vbCrLf + vbCrLf
                    Case 10
                        strDisp = "DWM-02N Version 1.02 Updater" + vbCrLf + vbCrLf
                End Select
                strDisp += "GUI Version: 1.04" + vbCrLf + vbCrLf
                strDisp += "Date: 180517A" + vbCrLf + vbCrLf
                ' The destination is concatenated as it stands, so an empty value leaves the label
                ' with nothing after it, unlike the port below.
                strDisp += "Destination: " + strSelectDestination + vbCrLf + vbCrLf
                strDisp += "COM Port: "
                ' An empty port string is replaced by the word Nothing, so the final line never
                ' ends blank.
                If strSelectComPort <> "" Then
                    strDisp += strSelectComPort
                Else
                    strDisp += "Nothing"
                End If
                intStyle = MsgBoxStyle.OkOnly
            ' These rejection codes use the Critical icon like the other errors and need no
            ' DEF_TARGET lookup because their text is fixed.
            Case MSG_ERR_OLD_DWT_B01
                strDisp = "Connected DWT-B01 does not support this software."
                intStyle = MsgBoxStyle.Critical
            Case MSG_ERR_OLD_DWT_P01
                strDisp = "Connected DWT-P01 does not support this software."
                intStyle = MsgBoxStyle.Critical
        End Select
        ' Every style chosen above has only an OK button, so a normal close gives MsgBoxResult.Ok,
        ' which is 1, narrowed to Short for the caller.
        Return CShort(MsgBox(strDisp, intStyle, strTitle))
' Reached only through On Error, since the normal path returns above; falling off End Function
' returns 0.
ERROR_SubMsg:
    End Function
End Module
