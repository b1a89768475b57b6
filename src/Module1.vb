Imports System.IO
Imports System.Text
Imports System.Math
''' <summary>
''' Gates program start on a license file: main calls CheckLicense and opens Form1 on result 0, the
''' LicMngr form on 1, and ends on any other code, while the debug path asks through message boxes
''' instead. CheckLicense reads license.lic, decodes it with the key stored at its tail, shows the
''' decoded fields in LicMngr.TextBox1, and checks dates, remaining uses, MAC addresses and the
''' application folder. On success it lowers the use count by one and rewrites the file under a new
''' random key. getPCinfos separately builds a text report of the machine, its network adapters and
''' its drives.
''' </summary>
Module Module1
    ''' <summary>
    ''' When True, main takes the message-box path and CheckLicense also appends the failure reason
    ''' to LicMngr.TextBox1.
    ''' </summary>
    Public isDebug As Boolean = False
    Public AccessCode As String = "YOUR_ACCESS_CODE"
    Public sLicenseType As String = "FreeLicense"
    Public Const MeCopyright As String = " (C)Sample Acoustics Co.,Ltd."

    ''' <summary>
    ''' Touching LicMngr here creates its default instance before Application.Run, so CheckLicense
    ''' can read CheckBox2 and fill TextBox1 before the form is shown.
    ''' </summary>
    Sub main(ByVal cmdArgs() As String)
        Dim iCheck As Integer

        If isDebug = False Then
            iCheck = CheckLicense()
            If iCheck = 0 Then
                ' Result 0 means every check passed and license.lic has already been rewritten.
                Application.Run(Form1)
            ElseIf iCheck = 1 Then  'This PC does not have a License file"
                Application.Run(LicMngr)
                LicMngr.Focus()
            Else
                End
            End If
        Else
            ' With CheckBox2 unchecked, CheckLicense reads license.lic from the desktop instead of
            ' the current directory.
            LicMngr.CheckBox2.Checked = False
            iCheck = CheckLicense()
            If iCheck = 0 Then  'PC info is OK
                MsgBox("許可されたフォームform1.Show()")
                Application.Run(Form1)
            ElseIf iCheck = 1 Then
                If MsgBox("if not debug==>Me.Show()", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Application.Run(Form1)
                End If
            Else
                If MsgBox("if not debug==>END", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Application.Run(Form1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one "label,value" line per item, then one "MAC,name" line per adapter and one line
    ''' per drive, ending with "File End".
    ''' </summary>
    Function getPCinfos() As String
        Dim MyInfo As String

        MyInfo = "OS," & Environment.OSVersion.ToString
        MyInfo += vbCrLf + "Version," & Environment.Version.ToString
        MyInfo += vbCrLf + "User Name," & Environment.UserName
        MyInfo += vbCrLf + "User Interactive," & Environment.UserInteractive.ToString
        MyInfo += vbCrLf + "Processor Number," & Environment.ProcessorCount.ToString
        MyInfo += vbCrLf + "Computer Name," & Environment.MachineName
        MyInfo += vbCrLf + "System Root," & Environment.SystemDirectory
        ' TickCount is milliseconds since boot divided by 3,600,000, and only the first five
        ' characters of the text are kept, so 5,400,000 ms gives "1.5" hours.
        MyInfo += vbCrLf + "Run Time," & Mid(Environment.TickCount / (60 * 60 * 1000), 1, 5) & ",Hours"
        MyInfo += vbCrLf + "NetBIOS name," & Environment.MachineName
        MyInfo += vbCrLf + "Current Directory," & Environment.CurrentDirectory
        MyInfo += vbCrLf + "User Domain Name," & Environment.UserDomainName
        ' The pattern pads to at least seven digits, so 123456 bytes shows as "0,123,456".
        MyInfo += vbCrLf + "Working Set(byte)," & Format(Environment.WorkingSet, "0,000,000")

        Dim selectString As String = "SELECT * FROM Win32_NetworkAdapter WHERE MACAddress IS NOT NULL"

        ' Late-bound WMI query; only adapters that report a MAC address are listed.
        Dim objWMIService = GetObject("winmgmts:")
        Dim colAdapters = objWMIService.ExecQuery(selectString)

        Dim strAdapters As String = ""
        For Each objAdapter In colAdapters
            strAdapters &= objAdapter.MACAddress & "," & objAdapter.Name & vbCr & vbLf
        Next

        Dim myDrive As DriveInfo
        Dim strDrives As String = ""
        For Each myDrive In System.IO.DriveInfo.GetDrives()
            strDrives += vbCrLf + myDrive.Name & "," & myDrive.DriveType.ToString
        Next myDrive
        Dim i As Integer
        For i = 0 To Environment.GetLogicalDrives.Length - 1
            ' The index is written directly before the drive name, giving lines such as "Get
            ' Logical Drives,0C:\".
            strDrives += vbCrLf + "Get Logical Drives," & Format(i, "0") & Environment.GetLogicalDrives()(i)
        Next
        getPCinfos = MyInfo & vbCrLf & strAdapters & "Drive Infomation;" & strDrives & vbCrLf & "File End"
    End Function

    ''' <summary>
    ''' Returns 0 on success, 1 when no file exists, or the code of the first failed check; each
    ''' failure code except 1 shows a message at the end.
    ''' </summary>
    Private Function CheckLicense() As Integer
        Dim myLicenseInfo As String
        Dim myErrCode As Integer
        Dim strNourlA(100) As String
        Dim ikokomade, NoOfContent, iNoOfPC, iPCinfo As Integer
        Dim idx As Integer
        Dim mycode, strCode, strPwd As String
        Dim mydir As String = Environment.CurrentDirectory.ToString
        ' A checked CheckBox2 keeps the current directory; otherwise the file is read and written
        ' on the desktop.
        If LicMngr.CheckBox2.Checked = False Then
            mydir = My.Computer.FileSystem.SpecialDirectories.Desktop
        End If
        If Not File.Exists(mydir & "\license.lic") Then
            MsgBox(Form1.Text & ":No License File in Current Directory", , "Caution")
            myErrCode = 1
        Else
            Dim objWriter As StreamReader
            objWriter = New StreamReader(mydir & "\license.lic", System.Text.Encoding.UTF8)
            myLicenseInfo = objWriter.ReadToEnd()
            objWriter.Close()
            ' The file ends with a two-digit key length, so a tail of "12" means the 12 characters
            ' before it are the key.
            ikokomade = Val(Mid(myLicenseInfo, Len(myLicenseInfo) - 1))
            strPwd = ""
            strCode = Mid(myLicenseInfo, Len(myLicenseInfo) - ikokomade - 1, ikokomade)
            For idx = 1 To Len(strCode)
                ' Key characters are stored shifted up by 12, so a stored "M" (77) gives key digit
                ' "A" (65).
                strPwd += Chr(Asc(Mid(strCode, idx, 1)) - 12)
            Next
            ' Everything before the key and the length digits is the encoded body.
            strCode = Mid(myLicenseInfo, 1, Len(myLicenseInfo) - ikokomade - 2)
            NoOfContent = 1
            myLicenseInfo = ""
            For idx = 1 To Len(strCode)
                iPCinfo = Asc(Mid(strCode, idx, 1)) 'enkrpty code 
                ' Each key character is one hex digit, used in turn and cycling; with digit "A"
                ' (10), a body character of code 62 decodes to 72.
                iNoOfPC = Val("&H" & Mid(strPwd, NoOfContent, 1))
                ' Only codes 0 to 240 are shifted; higher codes are copied unchanged.
                If 0 <= iPCinfo And iPCinfo <= 240 Then
                    iPCinfo += iNoOfPC
                    If iPCinfo > 255 Then
                        MsgBox("Coincidence charactor is too large!!", , "Error")
                        Exit Function
                    End If
                End If
                myLicenseInfo += Chr(iPCinfo)
                NoOfContent += 1
                If NoOfContent > Len(strPwd) Then
                    NoOfContent = 1
                End If
            Next
            NoOfContent = 1
            Dim strNowURL As String
            Dim strNowDirs(100) As String
            For idx = 0 To 99
                strNourlA(idx) = ""
            Next
            ' Splits the decoded text on "|" into 1-based slots: 1 user, 2 computer, 3 start date,
            ' 4 application folder, 5 absolute limit date, 6 remaining uses, 7 allowed days, 8 on
            ' MAC addresses.
            For idx = 1 To Len(myLicenseInfo)
                strCode = Mid(myLicenseInfo, idx, 1)
                If strCode <> "|" Then
                    strNourlA(NoOfContent) += strCode
                Else
                    NoOfContent += 1
                End If
            Next
            ' iNoOfPC is the index of the last field, one more than the number of separators.
            iNoOfPC = NoOfContent
            LicMngr.TextBox1.Text = "User Name=" & strNourlA(1) & vbCrLf
            LicMngr.TextBox1.Text += "Computer Name=" & strNourlA(2) & vbCrLf
            LicMngr.TextBox1.Text += "Required Date=" & strNourlA(3) & vbCrLf
            LicMngr.TextBox1.Text += "Application Dir.=" & strNourlA(4) & vbCrLf
            LicMngr.TextBox1.Text += "AbsoluteLimit Date=" & strNourlA(5) & vbCrLf
            LicMngr.TextBox1.Text += "TimeOfUse=" & strNourlA(6) & vbCrLf
            LicMngr.TextBox1.Text += "Date to Limit=" & strNourlA(7) & vbCrLf
            For idx = 8 To iNoOfPC
                ' Labels count from 2, so field 8 shows as "MAC02=".
                LicMngr.TextBox1.Text += "MAC" & Format(idx - 6, "00=") & strNourlA(idx) & vbCrLf
            Next
            LicMngr.TextBox1.Text += vbCrLf + vbCrLf
            Dim dtToday As DateTime = Today
            Dim dtInput As DateTime
            Dim DaysInStreamThan_Today As Integer
            If DateTime.TryParse(strNourlA(3), dtInput) = False Then
                myErrCode = 30
            Else
                DaysInStreamThan_Today = DateDiff("d", dtInput, dtToday)
                ' Fails when more days have passed since field 3 than field 7 allows, or when
                ' today is before field 3; 5 days passed with field 7 of "30" passes.
                If Val(strNourlA(7)) < DaysInStreamThan_Today Or DaysInStreamThan_Today < 0 Then  'この日付以前は日付変更禁止
                    myErrCode = 31
                Else
                    If DateTime.TryParse(strNourlA(5), dtInput) = False Then
                        myErrCode = 50
                    Else
                        DaysInStreamThan_Today = DateDiff("d", dtInput, dtToday)
                        ' Any day after field 5 fails, whatever the other limits.
                        If DaysInStreamThan_Today > 0 Then
                            myErrCode = 51
                        Else
                            If Val(strNourlA(6)) < 1.0# Then
                                myErrCode = 60
                            Else
                                ' The count is lowered before the remaining checks and written
                                ' back four digits wide, so "12" becomes "0011".
                                strNourlA(6) = Format(Val(strNourlA(6)) - 1.0#, "0000")
                                Dim selectString As String _
                                       = "SELECT * FROM Win32_NetworkAdapter WHERE MACAddress IS NOT NULL"
                                strCode = ""
                                Dim objWMIService = GetObject("winmgmts:")
                                Dim colAdapters = objWMIService.ExecQuery(selectString)
                                Dim objAdapter As Object
                                Dim iNoOfMAC As Integer = 1
                                ' Stores each adapter MAC from slot 1 on, leaving iNoOfMAC one
                                ' past the last adapter.
                                For Each objAdapter In colAdapters
                                    strNowDirs(iNoOfMAC) = objAdapter.MACAddress
                                    iNoOfMAC += 1
                                Next
                                Dim bIsMacEquall As Boolean = False
                                ' Stops at the first adapter MAC that equals any stored MAC,
                                ' ignoring surrounding spaces.
                                For idx = 1 To iNoOfMAC
                                    For jdx = 8 To iNoOfPC
                                        If Trim(strNourlA(jdx)) = Trim(strNowDirs(idx)) Then
                                            bIsMacEquall = True
                                            Exit For
                                        End If
                                    Next
                                    If bIsMacEquall = True Then
                                        Exit For    'ループを抜ける
                                    End If
                                Next
                                If bIsMacEquall = False Then
                                    ' The code carries the adapter count: two adapters give
                                    ' iNoOfMAC 3 and code 83.
                                    myErrCode = 80 + iNoOfMAC
                                Else
                                    ' The folder must match the current directory exactly as text.
                                    If strNourlA(4) <> Environment.CurrentDirectory.ToString Then
                                        myErrCode = 40
                                    Else
                                        Dim MyRan As System.Random = New Random()
                                        ' Next's upper bound is exclusive, so the new key has 9 to
                                        ' 18 hex digits.
                                        NoOfContent = Fix(MyRan.Next(9, 19))
                                        mycode = ""
                                        For idx = 1 To NoOfContent
                                            mycode += Trim(Hex(Fix(MyRan.Next(16))))
                                        Next
                                        strPwd = mycode
                                        strNowURL = ""
                                        ' Rejoins the fields with "|" in their original order, now
                                        ' carrying the lowered use count.
                                        For idx = 1 To iNoOfPC - 1
                                            strNowURL += strNourlA(idx) & "|"
                                        Next
                                        strNowURL += strNourlA(iNoOfPC)
                                        NoOfContent = 1
                                        strCode = ""
                                        For idx = 1 To Len(strNowURL)
                                            iPCinfo = Asc(Mid(strNowURL, idx, 1))
                                            iNoOfPC = Val("&H" & Mid(strPwd, NoOfContent, 1)) 'Valは16進数文字列を整数型に変換する
                                            ' Encoding subtracts the key digit from codes 15 to
                                            ' 255, the reverse of the addition used when reading.
                                            If 15 <= iPCinfo And iPCinfo <= 255 Then
                                                iPCinfo -= iNoOfPC
                                                If iPCinfo > 255 Then
                                                    MsgBox("Coincidence charactor is too large!!", , "Error")
                                                    Exit Function
                                                End If
                                            End If
                                            strCode += Chr(iPCinfo)
                                            NoOfContent += 1
                                            If NoOfContent > Len(strPwd) Then
                                                NoOfContent = 1
                                            End If
                                        Next
                                        mycode = ""
                                        For idx = 1 To Len(strPwd)
                                            ' The key is stored shifted up by 12, which the
                                            ' reading step undoes.
                                            mycode += Chr(Asc(Mid(strPwd, idx, 1)) + 12)
                                        Next
                                        Dim objFileWriter As New System.IO.StreamWriter(mydir + "\license.lic")
                                        ' Writes body, shifted key and a two-digit key length, so
                                        ' a 9-digit key ends the file with "09".
                                        objFileWriter.Write(strCode + mycode + Format(Len(strPwd), "00"))
                                        objFileWriter.Close()
                                        ' Shows the file path and the remaining use count.
                                        idx = MsgBox("License File was updated :" & vbCr _
                                            & mydir + "\license.lic" & vbCr _
                                            & "#" & strNourlA(6), MsgBoxStyle.OkCancel, "Confirm!")
                                        CheckLicense = 0
                                        Exit Function
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Dim strMSG As String
        ' Maps each code to the short reason shown in the message.
        Select Case myErrCode
            Case 1
                strMSG = "No License File!"
            Case 10
                strMSG = "Your name"
            Case 20
                strMSG = "PC name"
            Case 30
                strMSG = "Term"
            Case 31
                strMSG = "Term format"
            Case 40
                strMSG = "App.Dir."
            Case 50, 51
                strMSG = "Abs.Date"
            Case 60
                strMSG = "used times"
        End Select
        ' Every code from 80 up is a MAC mismatch, whatever the adapter count it carries.
        If myErrCode >= 80 Then strMSG = "MAC mismatch"
        If isDebug = True Then
            LicMngr.TextBox1.Text += "License expired" & vbCr & strMSG
        Else
            If myErrCode >= 80 Then strMSG = "MAC mismatch"
        End If
        ' Code 1 already showed its own message when the file was not found.
        If myErrCode <> 1 Then
            MsgBox("License expired" & vbCr & strMSG, , "Caution")
        End If
        CheckLicense = myErrCode
    End Function
End Module
