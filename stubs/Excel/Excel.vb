' Stands in for the Excel program, which CreateObject("Excel.Application") starts (there is no COM here:
' CreateObject makes the class whose ProgId fits), with only the members DBStructure calls: a new
' workbook saved as .xls (file format 56) and a workbook opened from an .xls or .xlsx file, their sheets
' and their cells. The NuGet package NPOI reads and writes the files. The display settings (Visible,
' DisplayAlerts, ...) are kept and change nothing: no window is shown.
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The Excel version whose members the stand-in has (2016 and later).</summary>
        Public ReadOnly Property Version As String
            Get
                Return "16.0"
            End Get
        End Property

        ''' <summary>The active sheet of the workbook last added or opened and not closed; Nothing when none is open.</summary>
        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return Workbooks.OpenBooks.LastOrDefault()?.ActiveSheet
            End Get
        End Property

        Public Sub Quit()
            For Each wkbOpen In Workbooks.OpenBooks.ToList()
                wkbOpen.Close()
            Next
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly OpenBooks As New List(Of Workbook)

        ''' <summary>A new workbook of one sheet, Sheet1.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim hwbBook As New HSSFWorkbook
            hwbBook.CreateSheet("Sheet1")
            Return Opened(New Workbook(Me, hwbBook))
        End Function

        ''' <summary>The workbook of an .xls or .xlsx file, read whole into memory (the file is not kept open).</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            Using mstFile As New MemoryStream(File.ReadAllBytes(Filename))
                Return Opened(New Workbook(Me, WorkbookFactory.Create(mstFile)))
            End Using
        End Function

        Private Function Opened(ByVal wkbBook As Workbook) As Workbook
            OpenBooks.Add(wkbBook)
            Return wkbBook
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _wbsOwner As Workbooks
        Friend ReadOnly Book As IWorkbook
        Private _cstBold As ICellStyle

        Friend Sub New(ByVal wbsOwner As Workbooks, ByVal iwbBook As IWorkbook)
            _wbsOwner = wbsOwner
            Book = iwbBook
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return New Worksheet(Me, Book.GetSheetAt(Book.ActiveSheetIndex))
            End Get
        End Property

        ''' <summary>The one bold cell style of the workbook.</summary>
        Friend Function BoldStyle() As ICellStyle
            If _cstBold Is Nothing Then
                Dim fntBold As IFont = Book.CreateFont()
                fntBold.IsBold = True
                _cstBold = Book.CreateCellStyle()
                _cstBold.SetFont(fntBold)
            End If
            Return _cstBold
        End Function

        ''' <summary>Writes the workbook to the file; 56 (Excel 97-2003, .xls) is the one format written.</summary>
        Public Sub SaveAs(ByVal Filename As String, ByVal FileFormat As Integer)
            If FileFormat <> 56 OrElse Not TypeOf Book Is HSSFWorkbook Then Throw New NotSupportedException("The Excel stand-in saves a new workbook as file format 56 (.xls) only.")
            Using fstOut As New FileStream(Filename, FileMode.Create, FileAccess.Write)
                Book.Write(fstOut)
            End Using
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            _wbsOwner.OpenBooks.Remove(Me)
            Book.Close()
        End Sub
    End Class

    ''' <summary>A workbook's sheets, in order: by number from 1 or by name.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _wkbBook As Workbook

        Friend Sub New(ByVal wkbBook As Workbook)
            _wkbBook = wkbBook
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                Dim shtFound As ISheet = If(TypeOf Index Is String, _wkbBook.Book.GetSheet(CStr(Index)), _wkbBook.Book.GetSheetAt(CInt(Index) - 1))
                If shtFound Is Nothing Then Throw New ArgumentException("No sheet " & CStr(Index) & " in the workbook.")
                Return New Worksheet(_wkbBook, shtFound)
            End Get
        End Property

        ''' <summary>
        ''' Adds Count new sheets (SheetN, the next numbers unused) before the sheet Before, after the sheet After, or
        ''' before the active sheet when neither is given; the first one added becomes the active sheet.
        ''' </summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing) As Worksheet
            Dim iwbBook As IWorkbook = _wkbBook.Book
            Dim iAt As Integer = iwbBook.ActiveSheetIndex
            If TypeOf Before Is Worksheet Then iAt = CType(Before, Worksheet).Index - 1
            If TypeOf After Is Worksheet Then iAt = CType(After, Worksheet).Index
            Dim iCount As Integer = If(Count Is Nothing OrElse TypeOf Count Is Reflection.Missing, 1, CInt(Count))
            Dim iNumber As Integer = iwbBook.NumberOfSheets
            For i As Integer = 0 To iCount - 1
                Do
                    iNumber += 1
                Loop While iwbBook.GetSheet("Sheet" & iNumber) IsNot Nothing
                iwbBook.CreateSheet("Sheet" & iNumber)
                iwbBook.SetSheetOrder("Sheet" & iNumber, iAt + i)
            Next
            iwbBook.SetActiveSheet(iAt)
            iwbBook.SetSelectedTab(iAt)
            Return New Worksheet(_wkbBook, iwbBook.GetSheetAt(iAt))
        End Function

        ''' <summary>The sheets as they stand when the loop starts, so that a loop may delete them.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim lstSheets As New List(Of Worksheet)
            For i As Integer = 0 To _wkbBook.Book.NumberOfSheets - 1
                lstSheets.Add(New Worksheet(_wkbBook, _wkbBook.Book.GetSheetAt(i)))
            Next
            Return lstSheets.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Workbook As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(ByVal wkbBook As Workbook, ByVal shtSheet As ISheet)
            Workbook = wkbBook
            Sheet = shtSheet
        End Sub

        ''' <summary>The sheet's number, from 1.</summary>
        Friend ReadOnly Property Index As Integer
            Get
                Return Workbook.Book.GetSheetIndex(Sheet) + 1
            End Get
        End Property

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(ByVal value As String)
                Workbook.Book.SetSheetName(Index - 1, value)
            End Set
        End Property

        Public Sub Delete()
            Workbook.Book.RemoveSheetAt(Index - 1)
        End Sub

        Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
            Get
                Return New Range(Me, Row, Column, 1, 1)
            End Get
        End Property

        ''' <summary>From the first row and column that hold a cell to the last ones; A1 alone on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim lstRows = Enumerable.Range(Sheet.FirstRowNum, Sheet.LastRowNum - Sheet.FirstRowNum + 1).Select(Function(i) Sheet.GetRow(i)).Where(Function(r) r IsNot Nothing AndAlso r.FirstCellNum >= 0).ToList()
                If lstRows.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
                Dim iFirstColumn As Integer = lstRows.Min(Function(r) r.FirstCellNum)
                Return New Range(Me, lstRows.First().RowNum + 1, iFirstColumn + 1, lstRows.Last().RowNum - lstRows.First().RowNum + 1, lstRows.Max(Function(r) r.LastCellNum) - iFirstColumn)
            End Get
        End Property
    End Class

    ''' <summary>A block of cells: Row and Column are its first (from 1); its Rows and Columns count its rows and columns.</summary>
    Public Class Range
        Friend ReadOnly _wksSheet As Worksheet
        Private ReadOnly _iRows As Integer, _iColumns As Integer, _iCount As Integer
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        Friend Sub New(ByVal wksSheet As Worksheet, ByVal iRow As Integer, ByVal iColumn As Integer, ByVal iRows As Integer, ByVal iColumns As Integer, Optional ByVal iCount As Integer = -1)
            _wksSheet = wksSheet
            Row = iRow : Column = iColumn : _iRows = iRows : _iColumns = iColumns
            _iCount = If(iCount < 0, iRows * iColumns, iCount)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _iCount
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_wksSheet, Row, Column, _iRows, _iColumns, _iRows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_wksSheet, Row, Column, _iRows, _iColumns, _iColumns)
            End Get
        End Property

        ''' <summary>The whole of each column of the range.</summary>
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(_wksSheet, 1, Column, _wksSheet.Workbook.Book.SpreadsheetVersion.MaxRows, _iColumns)
            End Get
        End Property

        ''' <summary>The width of the range's columns, in characters.</summary>
        Public Property ColumnWidth As Double
            Get
                Return _wksSheet.Sheet.GetColumnWidth(Column - 1) / 256
            End Get
            Set(ByVal value As Double)
                For iColumn As Integer = Column - 1 To Column + _iColumns - 2
                    _wksSheet.Sheet.SetColumnWidth(iColumn, CInt(value * 256))
                Next
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>The first cell's NPOI cell; with bCreate, made where the sheet has none.</summary>
        Friend Function Cell(Optional ByVal bCreate As Boolean = False) As ICell
            Dim rowCell As IRow = _wksSheet.Sheet.GetRow(Row - 1)
            If rowCell Is Nothing AndAlso bCreate Then rowCell = _wksSheet.Sheet.CreateRow(Row - 1)
            If rowCell Is Nothing Then Return Nothing
            Dim celFound As ICell = rowCell.GetCell(Column - 1)
            If celFound Is Nothing AndAlso bCreate Then celFound = rowCell.CreateCell(Column - 1)
            Return celFound
        End Function

        ''' <summary>
        ''' The first cell's value: Nothing when empty, a String, a Double, a Boolean, or a Date where a number is
        ''' formatted as a date (a formula gives its last result). Set: text, or a number as a number.
        ''' </summary>
        Public Property Value As Object
            Get
                Dim celValue As ICell = Cell()
                If celValue Is Nothing Then Return Nothing
                Dim eType As CellType = If(celValue.CellType = CellType.Formula, celValue.CachedFormulaResultType, celValue.CellType)
                Select Case eType
                    Case CellType.Numeric
                        If DateUtil.IsCellDateFormatted(celValue) Then Return CDate(celValue.DateCellValue)
                        Return celValue.NumericCellValue
                    Case CellType.String : Return celValue.StringCellValue
                    Case CellType.Boolean : Return celValue.BooleanCellValue
                    Case CellType.Error : Return CInt(celValue.ErrorCellValue)
                End Select
                Return Nothing
            End Get
            Set(ByVal value As Object)
                Dim celValue As ICell = Cell(True)
                If value Is Nothing Then
                    celValue.SetBlank()
                ElseIf TypeOf value Is String Then
                    celValue.SetCellValue(CStr(value))
                Else
                    celValue.SetCellValue(CDbl(value))
                End If
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly _rngCells As Range

        Friend Sub New(ByVal rngCells As Range)
            _rngCells = rngCells
        End Sub

        ''' <summary>Set: the first cell takes the workbook's bold style, or its default style.</summary>
        Public Property Bold As Boolean
            Get
                Dim celBold As ICell = _rngCells.Cell()
                Return celBold IsNot Nothing AndAlso celBold.CellStyle.GetFont(celBold.Sheet.Workbook).IsBold
            End Get
            Set(ByVal value As Boolean)
                Dim wkbBook As Workbook = _rngCells._wksSheet.Workbook
                _rngCells.Cell(True).CellStyle = If(value, wkbBook.BoldStyle(), wkbBook.Book.GetCellStyleAt(0))
            End Set
        End Property
    End Class

End Namespace
