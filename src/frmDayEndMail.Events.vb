' Runs a tray-resident form that periodically checks connectivity and hands off to UploadReports.
' Load runs the whole startup sequence: it builds the tray menu, stores the process name in
' gAppName and closes if another copy is running. It then waits for ServerDetail.txt, reads sender
' credentials and the trade name once Connect succeeds, and reads the interval settings before
' starting the timer. Each tick, and the Upload button, lead to UploadReports. The other handlers
' read gAppName, so Load must run first.
Imports System
Imports System.IO
Imports System.Data
Imports System.Net
Imports System.Threading
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports System.Diagnostics.Process

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub frmDayEndMail_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Minimizing here and calling the resize handler sends the form to the tray, with its
        ' balloon, when it is first activated; the handler is then removed, so a restore stays.
        RemoveHandler Me.Activated, AddressOf frmDayEndMail_Activated
        Me.WindowState = FormWindowState.Minimized
        frmDayEndMail_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' Closes the shared db connection only when it is open, so the connection is not left held
    ''' after the form is gone.
    ''' </summary>
    Private Sub frmDayEndMail_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
        Me.Close()
    End Sub

    Private Sub frmDayEndMail_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim objProcess() As System.Diagnostics.Process
        ' Matches processes by the name Load stored in gAppName.
        objProcess = System.Diagnostics.Process.GetProcessesByName(gAppName)
        ' Runs only when more than one process with this name is running; this instance ends, and
        ' the other runs on.
        If objProcess.Length > 1 Then
            System.Diagnostics.Process.GetCurrentProcess().Kill()
        End If
    End Sub


    ''' <summary>
    ''' Makes the tray icon visible and shows a balloon for 25000 ms, using the process name as the
    ''' title and hover text.
    ''' </summary>
    Sub ShowNotify(ByVal Msg As String)
        NotifyIcon.Visible = True
        NotifyIcon.BalloonTipTitle = gAppName
        NotifyIcon.BalloonTipText = Msg
        NotifyIcon.Text = gAppName
        NotifyIcon.ShowBalloonTip(25000)
    End Sub

    ''' <summary>
    ''' Calls through late binding, so mSheet can be any object with a range(...).Borders(...)
    ''' member; each of the six border indices gets line style 1.
    ''' </summary>
    Sub DrawBoxes(ByRef mSheet As Object, ByVal mRange As String)
        With mSheet
            .range(mRange).Borders(10).LineStyle = 1
            .range(mRange).Borders(9).LineStyle = 1
            .range(mRange).Borders(8).LineStyle = 1
            .range(mRange).Borders(7).LineStyle = 1
            .range(mRange).Borders(11).LineStyle = 1
            .range(mRange).Borders(12).LineStyle = 1
        End With
    End Sub

    ''' <summary>
    ''' The margin values go to PageSetup unchanged, and orientation comes from the caller.
    ''' </summary>
    Private Sub Setting(ByRef mSheet As Object, ByRef mBook As Object, ByRef mexApp As Object, ByVal mOrientation As Integer)
        With mSheet
            .PageSetup.LeftMargin = 0.25
            .PageSetup.RightMargin = 0
            .PageSetup.TopMargin = 0.25
            .PageSetup.BottomMargin = 0.25
            .PageSetup.CenterHorizontally = True
            .PageSetup.PaperSize = 9 'Excel.XlPaperSize.xlPaperA4
            .PageSetup.Orientation = mOrientation
        End With
    End Sub

    Private Sub NotifyIcon_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Show alone leaves a minimized form minimized, so this handler also resets the window state
    ''' to Normal.
    ''' </summary>
    Private Sub NotifyIcon_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub

    Private Sub frmDayEndMail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cnt As Integer = 1
        ' The tray menu's only item, Cancel, runs the same handler as the Cancel button.
        Dim ctxtMenu As New ContextMenu
        Dim mnuItem As MenuItem
        mnuItem = New MenuItem("Cancel")
        AddHandler mnuItem.Click, AddressOf btnCancel_Click
        ctxtMenu.MenuItems.Add(mnuItem)
        NotifyIcon.ContextMenu = ctxtMenu

        Try
            ' A failure here is swallowed, so startup goes on even without the duplicate-instance
            ' check.
            gAppName = Process.GetCurrentProcess().ProcessName
            Me.Text = gAppName
            Dim objProcess() As System.Diagnostics.Process
            objProcess = System.Diagnostics.Process.GetProcessesByName(gAppName)
            If objProcess.Length > 1 Then
                Me.Close()
            End If
        Catch Ex As Exception

        End Try

        ' Shows the ServerDetails dialog again and again, so startup cannot pass this point until
        ' ServerDetail.txt exists.
        Do While Not System.IO.File.Exists(Application.StartupPath & "\ServerDetail.txt")
            ServerDetails.ShowDialog()
        Loop

        mFileDir = My.Application.Info.DirectoryPath & "\ErrLog"
        ' Creates the ErrLog folder before the CreateTextFile call below can run.
        If Not (System.IO.Directory.Exists(mFileDir)) Then System.IO.Directory.CreateDirectory(mFileDir)
        Try
            ' With no connectivity, the message is logged and End stops the application at once.
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog.txt", "No Internet Connectivity !!!")
                End
            End If
        Catch ex As Exception
        End Try

        Try
            If Connect() Then
                ' Sender.txt holds three lines: sender address, password and mail host. ReadLine
                ' returns Nothing past the end, so a two-line file falls back to the default host.
                ' A missing address or password compares equal to "" and ends the app.
                Dim mFileReader As System.IO.StreamReader = My. _
                                Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\Sender.txt")
                mSendFrom = mFileReader.ReadLine
                mSendPwd = mFileReader.ReadLine
                mMailType = mFileReader.ReadLine
                mFileReader.Close()
                If mMailType = Nothing Then mMailType = "smtp.gmail.com"
                If mSendFrom = "" Then
                    MsgBox("Sender id not specified", MsgBoxStyle.Critical)
                    End
                End If
                If mSendPwd = "" Then
                    MsgBox("Sender Password not specified", MsgBoxStyle.Critical)
                    End
                End If

                ' Only the first matching row's mValue is used; with no row, the trade name is
                ' empty.
                mReader = gda.GetRecords("select * from ModuleName where mCaption='TRADENAME'")
                If mReader.HasRows Then
                    mReader.Read()
                    mTradeName = mReader.Item("mValue").ToString
                Else
                    mTradeName = ""
                End If
                mReader.Close()
            End If
        Catch filenotfoundException As System.IO.FileNotFoundException
            ' If Sender.txt is missing, the message is shown and Load goes on without credentials.
            MsgBox(filenotfoundException.Message)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Try
            cnt = 0
            Using mReader As System.IO.StreamReader = My. _
                            Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\Interval.txt")
                ' Interval.txt gives the interval on line one and the mail time on line two. A
                ' value below 1 is raised to 1, so 0 becomes 1. A non-numeric line makes CInt
                ' throw, which leads to the message box below.
                cnt = CInt(mReader.ReadLine)
                mMailTime = CInt(mReader.ReadLine)

                If cnt < 1 Then cnt = 1
                mInterval = cnt
            End Using
        Catch filenotfoundException As System.IO.FileNotFoundException
            ' Defaults used only when Interval.txt is missing.
            mInterval = 900000
            mMailTime = 18
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' 10 × 60000 = 600000 ms, so the timer ticks every ten minutes.
        Timer.Interval = 10 * 60000
        Timer.Start()

    End Sub

    Private Sub frmDayEndMail_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Only a minimize raises the balloon; other resizes do nothing.
        If Me.WindowState = FormWindowState.Minimized Then
            ShowNotify("DorreTra " & gAppName & " is running !!!")
        End If
    End Sub

    ''' <summary>
    ''' Returns True once a stream to the fixed address opens; the body is never read. Any
    ''' exception, such as a timeout or DNS failure, gives False.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Function ValidateEmailAddress(ByVal emailaddress As String) As Boolean
        Try
            Dim strPattern As String = "\w+@[a-zA-Z_]+?\.[a-zA-Z]{2,3}"
            Dim regexpression As New System.Text.RegularExpressions.Regex(strPattern)
            If regexpression.IsMatch(emailaddress) Then : Return True : Else : Return False : End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A tick with no connectivity is logged and skipped.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Dim mCreateFlag As Boolean = False
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        ' On first run, the marker file is created with the current timestamp, and mCreateFlag
        ' tells UploadReports this is a new file.
        If Not System.IO.File.Exists(Application.StartupPath + "\DayEndSaleManual.txt") Then
            System.IO.File.WriteAllText(Application.StartupPath + "\DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))
            mCreateFlag = True
        End If

        Dim mContent As String() = System.IO.File.ReadAllLines(Application.StartupPath + "\DayEndSaleManual.txt")
        If mContent.Count > 0 Then
            ' CDate parses the first line, in the dd-MMM-yyyy HH:mm:ss form written above. An
            ' empty file is rewritten with the current time.
            mDayEndManualSale = CDate(mContent(0))
        Else
            System.IO.File.WriteAllText(Application.StartupPath + "\DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))
            mDayEndManualSale = Now.ToString("dd-MMM-yyyy HH:mm:ss")
        End If
        UploadReports(mCreateFlag)
    End Sub

    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        ' UploadReports runs on the UI thread, and the wait cursor shows on the button until it
        ' returns. A manual upload always passes True.
        btnUpload.Cursor = Cursors.WaitCursor
        UploadReports(True)
        btnUpload.Cursor = Cursors.Default
    End Sub

End Class
