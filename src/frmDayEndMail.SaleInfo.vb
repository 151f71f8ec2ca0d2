' Collects the current day's sales figures into form-level fields by running a series of SQL
' queries through gda.GetRecords, each filtered on today's date formatted as dd-MMM-yy. mTotSale
' is assigned by the first query and increased by the next two, and mTotOutOfStock is assigned by
' one query and increased by the two after it, so the order of these blocks matters. Each reader
' is closed before mReader takes the next query's results.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Web.Mail

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

#Region "Variables"

    Dim mEvmeriaSale As String

#End Region

    'Get Record for Store/Evmeria Sale of day
    Private Sub SaleInfo()

        'Get Evmeria Sale
        mStrsql = "select isnull(sum(s.Amt01+s.disamtit),0) as Saleamt" & _
                " from salepurchase1 s" & _
                " where s.vdt = '" & Format(Date.Now, "dd-MMM-yy") & "'" & _
                " and s.trntype = 'SB' and s.status = 'A'"
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                ' Because of isnull(sum(...),0), the query returns a row even when nothing
                ' matches, so both fields are set, to 0 if there are no rows, before the later
                ' additions.
                mApolloSale = mReader("Saleamt")
                mTotSale = mReader("Saleamt")
            Loop
        End If
        mReader.Close()

        'Get Trade Sale
        mStrsql = "select isnull(sum(s.Amt01+s.disamtit),0) as Saleamt" & _
                " from salepurchase1 s" & _
                " where s.vdt = '" & Format(Date.Now, "dd-MMM-yy") & "'" & _
                " and s.trntype = 'SB' and (s.status <> 'A' or s.status is null)"
        ' The null check is needed because SQL's <> is not true for a null status. This way, every
        ' 'SB' row for the day falls into either this query or the first one.
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                mTradeSale = mReader("Saleamt")
                ' This adds to the total that the first query set. For example, 500 from the first
                ' query plus 300 here gives 800.
                mTotSale += mReader("Saleamt")
            Loop
        End If
        mReader.Close()

        'Get Branch Transfer
        mStrsql = "select isnull(sum(amt),0) as Saleamt" & _
                " from salepurchase1 s" & _
                " where s.vdt = '" & Format(Date.Now, "dd-MMM-yy") & "'" & _
                " and s.vtyp = 'BT'"
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                ' This filters on vtyp and sums amt, not Amt01+disamtit. Continuing the example,
                ' adding 200 here makes mTotSale 1000.
                mBT = mReader("Saleamt")
                mTotSale += mReader("Saleamt")
            Loop
        End If
        mReader.Close()

        'Get total no. of Items
        mStrsql = "select Count(itemc) as TotItems from salepurchase2 with (nolock) where trntype = 'SB' " & _
            "and vdt ='" & Format(Date.Now, "dd-MMM-yy") & "'"
        ' Count(itemc) counts line rows with a non-null itemc, so an item that appears on several
        ' lines is counted once per line.
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                mTotItems = mReader("TotItems")
            Loop
        End If
        mReader.Close()

        'Get Total Out Of Stock
        mStrsql = "select Count(distinct itemc) as items from porder p with (nolock) where tag = 'D' " & _
                "and odt='" & Format(Now, "dd-MMM-yy") & "'"
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                mTotOutOfStock = mReader("items")
            Loop
        End If
        mReader.Close()

        'Get Total Reported Out Of Stock
        mStrsql = "select Count(distinct itemc) as items from FtpDataUPD f with (nolock) where vdt='" & Format(Now, "dd-MMM-yy") & "'"
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                ' The distinct counts apply within each table only. An item that appears in two of
                ' these three tables adds to mTotOutOfStock twice.
                mTotOutOfStock += mReader("items")
            Loop
        End If
        mReader.Close()

        'Get Total Sale Loss Of Item
        mStrsql = "select count(distinct itemc) as items from SALELOSSOFITEM  with (nolock) where vdt='" & Format(Now, "dd-MMM-yy") & "'"
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                mTotOutOfStock += mReader("items")
            Loop
        End If
        mReader.Close()

        'Get Total Invoices
        mStrsql = "select count(*) as TotInv from salepurchase1  with (nolock) where trntype = 'SB' and vdt='" & Format(Now, "dd-MMM-yy") & "'"
        ' Unlike the first query, this counts 'SB' rows of every status.
        mReader = gda.GetRecords(mStrsql)
        If mReader.HasRows Then
            Do While mReader.Read
                mTotInvoices = mReader("TotInv")
            Loop
        End If
        mReader.Close()

    End Sub

End Class
