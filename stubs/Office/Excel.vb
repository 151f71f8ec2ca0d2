' Stand-in for Excel automation (ProgId Excel.Application): the members that DayEndMail calls,
' saving real .xlsx files through ClosedXML. Values are taken as Excel takes them: a leading
' apostrophe makes text, a leading = a formula, a numeric string a number.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public ReadOnly Property ActiveWindow As New Window(Me)
        Friend ActiveBook As Workbook
        Friend Selected As IXLCell
        ' Applications started and not yet quit: each would be an Excel process left running.
        Public Shared Running As Integer

        Public Sub New()
            Running += 1
        End Sub

        Public Function Sheets(lIndex As Integer) As Worksheet
            Return ActiveBook.Sheets(lIndex)
        End Function

        Public Sub Quit()
            Running -= 1
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly mApp As Application

        Public Sub New(lApp As Application)
            mApp = lApp
        End Sub

        Public Function Add() As Workbook
            mApp.ActiveBook = New Workbook(mApp)
            Return mApp.ActiveBook
        End Function
    End Class

    Public Class Window
        Private ReadOnly mApp As Application

        Public Sub New(lApp As Application)
            mApp = lApp
        End Sub

        ' Freezes the rows above and the columns left of the selected cell.
        Public WriteOnly Property FreezePanes As Boolean
            Set(lFreeze As Boolean)
                ' Setting False does nothing here, unlike Excel, which unfreezes the panes. Only
                ' the first selected cell is used, and a Select must come first or mApp.Selected
                ' is Nothing.
                If lFreeze Then mApp.Selected.Worksheet.SheetView.Freeze(mApp.Selected.Address.RowNumber - 1, mApp.Selected.Address.ColumnNumber - 1)
            End Set
        End Property
    End Class

    Public Class Workbook
        Private ReadOnly mApp As Application
        Private ReadOnly mBook As New XLWorkbook

        Public Sub New(lApp As Application)
            mApp = lApp
            ' A new workbook here has only Sheet1, so only sheet index 1 exists; Excel gives as
            ' many sheets as its SheetsInNewWorkbook setting.
            mBook.AddWorksheet("Sheet1")
        End Sub

        Public Function Sheets(lIndex As Integer) As Worksheet
            Return New Worksheet(mApp, mBook.Worksheet(lIndex))
        End Function

        Public Sub SaveAs(lFileName As String)
            mBook.SaveAs(lFileName)
        End Sub

        ' As in Excel, the first argument is SaveChanges, so a file name is a type mismatch; the
        ' stand-in closes without saving.
        Public Sub Close(Optional lSaveChanges As Boolean = False)
            mBook.Dispose()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly mApp As Application
        Private ReadOnly mSheet As IXLWorksheet

        Public Sub New(lApp As Application, lSheet As IXLWorksheet)
            mApp = lApp
            mSheet = lSheet
        End Sub

        Public Function Range(lAddress As String) As Range
            Return New Range(mApp, mSheet.Range(lAddress))
        End Function

        Public Function Cells(lRow As Integer, lColumn As Integer) As Range
            Return New Range(mApp, mSheet.Cell(lRow, lColumn).AsRange())
        End Function

        Public Function Rows(lRow As Object) As Range
            ' Only a single row number is handled; a span such as "1:3" becomes "1:3:1:3", where
            ' Excel's Rows("1:3") takes rows 1 to 3.
            Return Range(lRow & ":" & lRow)
        End Function

        Public Function Columns(lColumn As Object) As Range
            Return Range(lColumn & ":" & lColumn)
        End Function

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(mSheet.PageSetup)
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly mApp As Application
        Private ReadOnly mRange As IXLRange

        Public Sub New(lApp As Application, lRange As IXLRange)
            mApp = lApp
            mRange = lRange
        End Sub

        ' One value fills the range (a merged range: its first cell); a 1-D array goes across it;
        ' a 2-D array fills the range's block from its top-left corner.
        Public WriteOnly Property Value As Object
            Set(v As Object)
                Dim lArray = TryCast(v, Array)
                If lArray Is Nothing Then
                    For Each lCell In If(mRange.FirstCell().IsMerged(), {mRange.FirstCell()}, mRange.Cells())
                        SetCell(lCell, v)
                    Next
                ElseIf lArray.Rank = 1 Then
                    ' A 1-D array fills only the range's first row and leaves any extra cells
                    ' untouched; Excel repeats the array down every row and puts #N/A in cells
                    ' past its end.
                    For c = 0 To Math.Min(lArray.Length, mRange.ColumnCount()) - 1
                        SetCell(mRange.Cell(1, c + 1), lArray.GetValue(c))
                    Next
                Else
                    For r = 0 To Math.Min(lArray.GetLength(0), mRange.RowCount()) - 1
                        For c = 0 To Math.Min(lArray.GetLength(1), mRange.ColumnCount()) - 1
                            SetCell(mRange.Cell(r + 1, c + 1), lArray.GetValue(r, c))
                        Next
                    Next
                End If
            End Set
        End Property

        Public WriteOnly Property Formula As String
            Set(lFormula As String)
                For Each lCell In mRange.Cells()
                    SetCell(lCell, lFormula)
                Next
            End Set
        End Property

        Private Shared Sub SetCell(lCell As IXLCell, v As Object)
            Dim lNumber As Double
            If v Is Nothing OrElse IsDBNull(v) Then
                lCell.Value = Blank.Value
            ElseIf TypeOf v Is DateTime Then
                lCell.Value = CDate(v)
            ElseIf TypeOf v IsNot String Then
                lCell.Value = Convert.ToDouble(v, CultureInfo.InvariantCulture)
            ElseIf CStr(v).StartsWith("'") Then
                lCell.Value = CStr(v).Substring(1)
            ElseIf CStr(v).StartsWith("=") Then
                lCell.FormulaA1 = CStr(v).Substring(1)
            ElseIf Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then
                lCell.Value = lNumber
            Else
                lCell.Value = CStr(v)
            End If
        End Sub

        Public Function Resize(lRows As Integer, lColumns As Integer) As Range
            Dim lFirst = mRange.FirstCell().Address
            Return New Range(mApp, mRange.Worksheet.Range(lFirst.RowNumber, lFirst.ColumnNumber, lFirst.RowNumber + lRows - 1, lFirst.ColumnNumber + lColumns - 1))
        End Function

        Public Sub Merge()
            mRange.Merge()
        End Sub

        Public Sub [Select]()
            mApp.Selected = mRange.FirstCell()
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(mRange.Style.Font)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(mRange)
            End Get
        End Property

        Public Function Borders(lIndex As Integer) As Border
            Return New Border(mRange, lIndex)
        End Function

        Public WriteOnly Property WrapText As Boolean
            Set(lWrap As Boolean)
                mRange.Style.Alignment.WrapText = lWrap
            End Set
        End Property

        ' -4108 is centre.
        Public WriteOnly Property HorizontalAlignment As Integer
            Set(lAlignment As Integer)
                ' Any other value is ignored, where Excel also sets left (-4131), right (-4152)
                ' and its other alignments.
                If lAlignment = -4108 Then mRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
            End Set
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                ' This returns the range itself, not whole columns, so values and formats set
                ' through it reach only the range's own cells.
                Return Me
            End Get
        End Property

        Public Sub AutoFit()
            mRange.Worksheet.Columns(mRange.FirstColumn().ColumnNumber(), mRange.LastColumn().ColumnNumber()).AdjustToContents()
        End Sub

        Public WriteOnly Property RowHeight As Double
            Set(lHeight As Double)
                ' Only the first row is set here, where Excel sets every row of the range;
                ' ColumnWidth below likewise sets only the first column.
                mRange.Worksheet.Row(mRange.FirstRow().RowNumber()).Height = lHeight
            End Set
        End Property

        Public WriteOnly Property ColumnWidth As Double
            Set(lWidth As Double)
                mRange.Worksheet.Column(mRange.FirstColumn().ColumnNumber()).Width = lWidth
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly mFont As IXLFont

        Public Sub New(lFont As IXLFont)
            mFont = lFont
        End Sub

        Public WriteOnly Property Name As String
            Set(lName As String)
                mFont.FontName = lName
            End Set
        End Property

        Public WriteOnly Property Bold As Boolean
            Set(lBold As Boolean)
                mFont.Bold = lBold
            End Set
        End Property

        Public WriteOnly Property Size As Double
            Set(lSize As Double)
                mFont.FontSize = lSize
            End Set
        End Property

        Public WriteOnly Property Color As Integer
            Set(lColor As Integer)
                mFont.FontColor = Interior.OleColor(lColor)
            End Set
        End Property
    End Class

    ' Colours come as OLE values, 0x00BBGGRR.
    Public Class Interior
        Private ReadOnly mRange As IXLRange

        Public Sub New(lRange As IXLRange)
            mRange = lRange
        End Sub

        Public WriteOnly Property Color As Integer
            Set(lColor As Integer)
                mRange.Style.Fill.BackgroundColor = OleColor(lColor)
            End Set
        End Property

        Friend Shared Function OleColor(lColor As Integer) As XLColor
            Return XLColor.FromArgb(lColor And &HFF, (lColor >> 8) And &HFF, (lColor >> 16) And &HFF)
        End Function
    End Class

    ' Border indexes 7 to 10 are the outside edges, 11 and 12 the inside lines.
    Public Class Border
        Private ReadOnly mRange As IXLRange
        Private ReadOnly mIndex As Integer

        Public Sub New(lRange As IXLRange, lIndex As Integer)
            mRange = lRange
            mIndex = lIndex
        End Sub

        Public WriteOnly Property LineStyle As Integer
            Set(lStyle As Integer)
                Dim lLine = If(lStyle = 1, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
                ' Index 7, 8, 9 or 10 sets all four outside edges at once, and 11 or 12 sets every
                ' inside line, where Excel sets the one edge named. Any style other than 1 removes
                ' the border.
                If mIndex <= 10 Then mRange.Style.Border.OutsideBorder = lLine Else mRange.Style.Border.InsideBorder = lLine
            End Set
        End Property
    End Class

    ' Margins, centring, paper size (9 is A4) and orientation (1 portrait, 2 landscape).
    Public Class PageSetup
        Private ReadOnly mSetup As IXLPageSetup

        Public Sub New(lSetup As IXLPageSetup)
            mSetup = lSetup
        End Sub

        Public WriteOnly Property LeftMargin As Double
            Set(lMargin As Double)
                ' ClosedXML takes margins in inches, while Excel's margin properties take points,
                ' and values pass through here unconverted.
                mSetup.Margins.Left = lMargin
            End Set
        End Property

        Public WriteOnly Property RightMargin As Double
            Set(lMargin As Double)
                mSetup.Margins.Right = lMargin
            End Set
        End Property

        Public WriteOnly Property TopMargin As Double
            Set(lMargin As Double)
                mSetup.Margins.Top = lMargin
            End Set
        End Property

        Public WriteOnly Property BottomMargin As Double
            Set(lMargin As Double)
                mSetup.Margins.Bottom = lMargin
            End Set
        End Property

        Public WriteOnly Property CenterHorizontally As Boolean
            Set(lCentre As Boolean)
                mSetup.CenterHorizontally = lCentre
            End Set
        End Property

        Public WriteOnly Property PaperSize As Integer
            Set(lSize As Integer)
                mSetup.PaperSize = CType(lSize, XLPaperSize)
            End Set
        End Property

        Public WriteOnly Property Orientation As Integer
            Set(lOrientation As Integer)
                mSetup.PageOrientation = CType(lOrientation, XLPageOrientation)
            End Set
        End Property
    End Class

End Namespace
