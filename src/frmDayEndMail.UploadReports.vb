' Builds and sends the day-end sales mails for the form. UploadReports reads company details from
' the control table, gathers sale totals, and formats them as a plain-text or HTML body depending
' on mMailType. Then, keyed on mTradeName, it runs a fixed sequence of report generators; each is
' expected to leave a file path in mFilename. That file is mailed to recipients read from a
' per-report text file in the application folder, then deleted once needToMail comes back True. A
' dated marker file limits the scheduled run to once per day, and for ELNOREL a second group of
' reports repeats after mInterval hours, with DayEndSaleManual.txt recording each run. Form-level
' fields (mFilename, gSendSaleTo, lAttachments, mBody) are shared with the generator and mail
' methods, so each report resets them before running.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

#Region "Upload the reports"
    ''' <summary>
    ''' Passing lManualMail as True forces every report group to run regardless of the hour, today's
    ''' marker or the interval wait. It also skips writing and rotating the marker files, so a
    ''' manual send does not suppress the scheduled run of the same day.
    ''' </summary>
    Private Sub UploadReports(ByVal lManualMail As Boolean)
        Dim fil As String = "", mBody As String = "", mSubject As String = "", mBranchCoe As String = ""
        Dim lstr As New StringBuilder
        Dim lcnt As Integer = 0
        Dim needToMail As Boolean = False
        Dim gSendSaleToFile() As String = Nothing
        btnUpload.Cursor = Cursors.AppStarting
        'Get Company Peramters
        mReader = gda.GetRecords("select isnull(branch,'') as branch,compname1,Tel,branchcode from control")
        ' Only the first control row is read; if the table returns no rows, the company fields
        ' keep whatever values they already held.
        If mReader.HasRows Then
            mReader.Read()
            mCompname = mReader("compname1")
            mCompPhn = mReader("Tel")
            ' A branch of North becomes (North) for use as the subject prefix; a blank branch
            ' gives a blank prefix because the query maps NULL to empty text before this
            ' comparison.
            mBranch = IIf(mReader("branch") = "", "", "(" & mReader("branch") & ")")
            mBranchCoe = mReader("branchcode")
        End If
        mReader.Close()
        ' Runs before either body is built, since the body reads mApolloSale, mBT, mTradeSale,
        ' mTotSale and the item and invoice counts.
        SaleInfo()
        If mMailType = "outlook" Then
            ' Outlook gets a plain-text body aligned with spaces. Each amount passes through Val
            ' and the 0.00 format, so 1234.5 prints as 1234.50 and non-numeric text prints as
            ' 0.00.
            mBody = "BRIDAVIO                                " & Format(Val(mApolloSale), "0.00") & vbCrLf & "INTER BRANCH                         " & Format(Val(mBT), "0.00") & vbCrLf & "TRADE                              " & Format(Val(mTradeSale), "0.00") & vbCrLf & "TOTAL SALE                      " & Format(Val(mTotSale), "0.00") & vbCrLf & "TOTAL ITEMS                             " & Convert.ToString(mTotItems) & vbCrLf & "TOTAL LOST OF ITEMS                    " & Convert.ToString(mTotOutOfStock) & vbCrLf & "TOTAL NO. OF INVOICES            " & Convert.ToString(mTotInvoices) & vbCrLf & vbCrLf & "OUT OF STOCK LIST                                  As Per Attachment" & vbCrLf & "NEW ITEMS CREATED FOR THE DAY        As Per Attachment"
        Else
            ' Every other mail type gets the same figures as an HTML table, one row per label,
            ' with an empty row separating the totals from the attachment notes.
            lstr.Append("<table>")
            lstr.Append("<tr><td>BRIDAVIO</td><td> " & Format(Val(mApolloSale), "0.00") & "</td></tr>")
            lstr.Append("<tr><td>INTER BRANCH</td><td> " & Format(Val(mBT), "0.00") & "</td></tr>")
            lstr.Append("<tr><td>TRADE</td><td> " & Format(Val(mTradeSale), "0.00") & "</td></tr>")
            lstr.Append("<tr><td>TOTAL SALE</td><td> " & Format(Val(mTotSale), "0.00") & "</td></tr>")
            lstr.Append("<tr><td>TOTAL ITEMS</td><td> " & Convert.ToString(mTotItems) & "</td></tr>")
            lstr.Append("<tr><td>TOTAL LOST OF ITEMS</td><td> " & Convert.ToString(mTotOutOfStock) & "</td></tr>")
            lstr.Append("<tr><td>TOTAL NO. OF INVOICES</td><td> " & Convert.ToString(mTotInvoices) & "</td></tr>")
            lstr.Append("<tr><td></td><td> </td></tr>")
            lstr.Append("<tr><td>OUT OF STOCK LIST</td><td> As Per Attachment</td></tr>")
            lstr.Append("<tr><td>NEW ITEMS CREATED FOR THE DAY </td><td> As Per Attachment</td></tr>")
            lstr.Append("</table>")
            mBody = lstr.ToString
        End If

        ' The comparison ignores case because of ToUpper. A trade name matching neither branch
        ' sends nothing, but the connection and cursor are still reset at the end.
        If mTradeName.ToUpper = "ELNOREL" Then
            ' And binds tighter than OrElse, so this reads as (hour reached And no marker for
            ' today) OrElse manual. With mMailTime 20, the test passes from 20:00 on the 24-hour
            ' clock until today's marker file is written.
            If Convert.ToInt32(Format(System.DateTime.Now, "HH")) >= mMailTime And Not File.Exists("DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt") OrElse lManualMail Then
                'Summary Mail
                mFilename = ""
                ' Each report starts from a fresh 21-slot recipient array and an empty attachment
                ' list. Clearing mFilename first keeps the previous report's file from being
                ' mailed again if this generator produces none.
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ToExcelCustCat()
                If File.Exists(mFilename) Then
                    ' The recipient list sits in the application folder, one address per line;
                    ' creating it empty when absent lets ReadAllLines succeed.
                    fil = My.Application.Info.DirectoryPath & "\Email_CustCat.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    ' Addresses are copied into gSendSaleTo from index 0 in file order; lcnt is
                    ' reset afterwards so the next report fills from the start again.
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0

                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        ' The mail type picks the sender. outlook and smtp.gmail.com take the
                        ' attachment list and the SendSaleTo key; any other value is handed to
                        ' SMTPMail along with the single file name.
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    ' The generated file is deleted only when needToMail is True, so a send that
                    ' returns False leaves the file on disk.
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                SaleWithDiscount()
                If File.Exists(mFilename) Then
                    ' The discount report follows the same reset, generate, load, send and delete
                    ' steps as the summary report, with its own recipient list.
                    fil = My.Application.Info.DirectoryPath & "\Email_SaleWithDiscount.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                SchemeExpiry()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_ScmExpiry.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        ' This subject is dated two days ahead of today, unlike the sale-dated
                        ' subjects used by the other reports.
                        mSubject = mBranch & " Scheme Expiry As On " & Format(Now.AddDays(2), "dd-MMM-yy")
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                ' Only yesterday's marker is removed; markers from earlier days are left in place.
                ' The markers use a relative path, so they resolve against the current working
                ' directory rather than the application folder used for the recipient lists.
                If Not lManualMail And File.Exists("DayEndSale_" & Now.AddDays(-1).ToString("dd_MMM_yy") & ".txt") Then
                    File.Delete("DayEndSale_" & Now.AddDays(-1).ToString("dd_MMM_yy") & ".txt")
                End If
                ' Writing today's marker makes the once-a-day test above fail for the rest of the
                ' day on scheduled runs.
                If Not lManualMail Then File.WriteAllText("DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt", "")
            End If
            ' This group repeats every mInterval hours after mDayEndManualSale. With mInterval 4
            ' and mDayEndManualSale at 10:00, it runs at or after 14:00. A manual call skips the
            ' wait.
            If Now >= mDayEndManualSale.AddHours(mInterval) OrElse lManualMail Then
                ' Replaces the summary body, so the reports in this group carry only a short note;
                ' the three reports above were sent with the sales summary.
                mBody = "Please find the Attachment..."
                'Send excel file new items
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ToExcelNewItems()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_NewItems.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If

                'Send Out of Stock items Before Purchase
                mFilename = ""
                ' The out-of-stock, zero-stock, lost-items and order-history reports below repeat
                ' the same reset, generate, load, send and delete steps, each reading its own
                ' recipient list file.
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                OutOfStockBeforePur()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_OutStockItems.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                'Get the Zero Stock Items
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ToExcelZeroStockItem()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_ZeroStockItems.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                'Get the Lost of Items
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ToExcelLostOfItem()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_LostOfItem.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " SALE AS ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                'Order History of The Day
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                TodayOrdHistory()
                If File.Exists(mFilename) Then
                    fil = My.Application.Info.DirectoryPath & "\Email_OrdHistory.txt"
                    If Not File.Exists(fil) Then
                        File.WriteAllText(fil, "")
                    End If
                    gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                    For Each i As String In gSendSaleToFile
                        gSendSaleTo(lcnt) = i
                        lcnt = lcnt + 1
                    Next
                    lcnt = 0
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        ' Only this report's subject names the order history; the others in this
                        ' group reuse the sale subject.
                        mSubject = mBranch & " Order History of The Day " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                ' Records when this group last ran, in dd-MMM-yyyy HH:mm:ss form, under
                ' Application.StartupPath rather than the current directory.
                If File.Exists(Application.StartupPath & "\DayEndSaleManual.txt") Then
                    File.Delete(Application.StartupPath & "\DayEndSaleManual.txt")
                End If
                File.WriteAllText(Application.StartupPath & "\DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))

            End If

        ElseIf mTradeName.ToUpper = "VELDENIA" Then
            ' VELDENIA uses the same hour-and-marker test as ELNOREL but has no interval-based
            ' second group.
            If Convert.ToInt32(Format(System.DateTime.Now, "HH")) >= mMailTime And Not File.Exists("DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt") OrElse lManualMail Then
                'Lost of Items
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ' In this branch the recipient list is loaded before the report is generated, so
                ' lcnt is reset here first.
                lcnt = 0
                fil = My.Application.Info.DirectoryPath & "\Email_LostOfItem.txt"
                If Not File.Exists(fil) Then
                    File.WriteAllText(fil, "")
                End If
                gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                For Each i As String In gSendSaleToFile
                    gSendSaleTo(lcnt) = i
                    lcnt = lcnt + 1
                Next
                lcnt = 0
                If gSendSaleTo.Count > 0 Then
                    ' The generator runs only after the recipients are loaded. If it is skipped or
                    ' writes nothing, mFilename stays cleared and the mail below is not sent.
                    ToExcelLostOfItem_VELDENIA()
                End If
                If File.Exists(mFilename) Then
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " Lost of Items ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        ' mBody here is still the sales summary built at the top of the method.
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                '*********New Items
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                fil = My.Application.Info.DirectoryPath & "\Email_NewItems.txt"
                If Not File.Exists(fil) Then
                    File.WriteAllText(fil, "")
                End If
                gSendSaleToFile = System.IO.File.ReadAllLines(fil)
                For Each i As String In gSendSaleToFile
                    gSendSaleTo(lcnt) = i
                    lcnt = lcnt + 1
                Next
                lcnt = 0
                If gSendSaleTo.Count > 0 Then
                    ToExcelNewItems()
                End If
                If File.Exists(mFilename) Then
                    If gSendSaleTo.Count > 0 Then
                        lAttachments.Add(mFilename)
                        mSubject = mBranch & " New Items ON " & Format(Now, "dd-MMM-yy") & " = " & mTotSale
                        If mMailType = "outlook" Then
                            needToMail = MailOutLook(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        ElseIf mMailType = "smtp.gmail.com" Then
                            needToMail = Mail(lAttachments, mSubject, mBody, True, "SendSaleTo")
                        Else
                            needToMail = SMTPMail(mFilename, mSubject, mBody, mMailType)
                        End If
                    End If
                    If needToMail Then
                        File.Delete(mFilename)
                    End If
                End If
                ' Clears the shared report state so nothing after this block sees the last
                ' report's file, recipients or attachments.
                mFilename = ""
                ReDim gSendSaleTo(20)
                lAttachments.Clear()
                ' As in the other branch, only an automatic run of this block rotates the marker.
                If Not lManualMail And File.Exists("DayEndSale_" & Now.AddDays(-1).ToString("dd_MMM_yy") & ".txt") Then
                    File.Delete("DayEndSale_" & Now.AddDays(-1).ToString("dd_MMM_yy") & ".txt")
                End If
                If Not lManualMail Then File.WriteAllText("DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt", "")
            End If
        End If

        ' The shared db connection is closed here, if still open, whichever trade-name branch ran.
        If db.State = ConnectionState.Open Then db.Close()
        lManualMail = False
        ' Restores the button cursor that was switched to AppStarting at the start of the method.
        btnUpload.Cursor = Cursors.Default
    End Sub
#End Region

End Class
