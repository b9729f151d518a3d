' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): there is no
' Excel or COM here. It holds only the members that Csv2gstxlsx calls and does the workbook work
' on real .xlsx files through ClosedXML.

<System.Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks()
    Public Property DisplayAlerts As Boolean = True

    ''' <summary>Closes every workbook still open, without saving.</summary>
    Public Sub Quit()
        For Each wb In Workbooks.Opened
            wb.Close(False)
        Next
        Workbooks.Opened.Clear()
    End Sub
End Class

Public Class Workbooks
    Friend ReadOnly Opened As New List(Of Workbook)

    Public Function Open(Filename As String) As Workbook
        Dim wb As New Workbook(New XLWorkbook(Filename))
        Opened.Add(wb)
        Return wb
    End Function
End Class

Public Class Workbook
    Private ReadOnly Book As XLWorkbook

    Friend Sub New(book As XLWorkbook)
        Me.Book = book
    End Sub

    ''' <summary>The sheet of that name; a name the workbook lacks throws.</summary>
    Public ReadOnly Property Sheets(Index As Object) As Worksheet
        Get
            Return New Worksheet(Book.Worksheet(CStr(Index)))
        End Get
    End Property

    Public Sub SaveAs(Filename As String, FileFormat As XlFileFormat)
        Book.SaveAs(Filename)
    End Sub

    Public Sub Close(Optional SaveChanges As Boolean = False)
        If SaveChanges Then Book.Save()
        Book.Dispose()
    End Sub
End Class

Public Class Worksheet
    Private ReadOnly Sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Range(Cell1 As String) As Range
        Get
            Return New Range(Sheet.Range(Cell1))
        End Get
    End Property

    Public ReadOnly Property Cells(RowIndex As Integer, ColumnIndex As Integer) As Range
        Get
            Return New Range(Sheet.Cell(RowIndex, ColumnIndex).AsRange())
        End Get
    End Property

    ''' <summary>The block of cells that hold values or formatting; A1 on an empty sheet.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Return New Range(If(Sheet.RangeUsed(XLCellsUsedOptions.All), Sheet.Range("A1")))
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly Block As IXLRange

    Friend Sub New(block As IXLRange)
        Me.Block = block
    End Sub

    ''' <summary>
    ''' A 2-D array fills the block from the array's first element; array cells beyond the block
    ''' are left out and Nothing leaves a blank cell. As in Excel, a number given as text lands as
    ''' a number unless the cell is formatted as text (@).
    ''' </summary>
    Public WriteOnly Property Value As Object
        Set(data As Object)
            Dim arr As Array = data, d As Double
            Dim rows = Math.Min(Block.RowCount(), arr.GetLength(0))
            Dim cols = Math.Min(Block.ColumnCount(), arr.GetLength(1))
            For r = 0 To rows - 1
                For c = 0 To cols - 1
                    Dim cell = Block.Cell(r + 1, c + 1)
                    Dim v = arr.GetValue(r + arr.GetLowerBound(0), c + arr.GetLowerBound(1))
                    If TypeOf v Is String AndAlso cell.Style.NumberFormat.Format <> "@" AndAlso Double.TryParse(v, d) Then v = d
                    cell.Value = XLCellValue.FromObject(v)
                Next
            Next
        End Set
    End Property

    ''' <summary>The cells' shared number format ("General" when none is set), or Nothing when they differ.</summary>
    Public ReadOnly Property NumberFormat As Object
        Get
            Dim formats = Block.Cells(False).Select(Function(c) c.Style.NumberFormat.Format).Distinct().ToList()
            If formats.Count <> 1 Then Return Nothing
            Return If(formats(0) = "", "General", formats(0))
        End Get
    End Property

    Public ReadOnly Property Row As Integer
        Get
            Return Block.RangeAddress.FirstAddress.RowNumber
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return Block.RangeAddress.FirstAddress.ColumnNumber
        End Get
    End Property

    Public ReadOnly Property Rows As List(Of Range)
        Get
            Return Block.Rows().Select(Function(r) New Range(r.AsRange())).ToList()
        End Get
    End Property

    Public ReadOnly Property Columns As List(Of Range)
        Get
            Return Block.Columns().Select(Function(c) New Range(c.AsRange())).ToList()
        End Get
    End Property

    Public ReadOnly Property Locked As Boolean
        Get
            Return Block.FirstCell().Style.Protection.Locked
        End Get
    End Property
End Class

Public Enum XlFileFormat
    xlWorkbookDefault = 51
End Enum
