' Reads one pipe-separated argument holding a folder, a period, a return type and a template path.
' It copies the template to an output workbook, then writes each return section's CSV rows into
' its sheet; leading sheets such as ReadMe get none. Main drives the whole run. ConvertToDt, with
' removeDoubleQuotes, turns each CSV into a DataTable. GetExcelRangeFromCells, with
' SplitStringToInteger, turns a column~row~column~row string into an A1 address for one block
' write per sheet. Data starts on the row held in FirstDataRow, and the workbook and Excel are
' released through releaseObject after saving.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal


Module Module1

	Sub Main()
		Try

            Dim Params As String() = System.Environment.GetCommandLineArgs()
            ' Params(0) is the executable path, so all settings come in Params(1), split on '|'
            ' into folder, period, return type and template in that order; a missing part throws
            ' and ends in the outer message box.
            Dim pns As String() = Params(1).Split("|")

            Dim BaseFolder As String = pns(0)
            Dim CsvFiles As New List(Of String)
            Dim csvOutXL As String = ""
            Dim SheetsName As String() = New String() {}
            Dim RangeFieldName As String() = New String() {}
            Dim FirstDataRow As Int16 = 0
            Dim period As String = ""
            Dim FormType As String = ""
            Dim XlTemplate As String = ""
            period = pns(1)
            FormType = pns(2)
            XlTemplate = pns(3)


            ' Each return type sets the sheet names, the CSV base names, the output file and the
            ' first data row. The CSV built from RangeFieldName(j) goes to the sheet as far from the
            ' end of SheetsName, so leading sheets such as ReadMe get none. An unknown type leaves csvOutXL empty, so
            ' File.Copy below fails and the run stops.
            If FormType = "GSTR1" Then
                SheetsName = New String() {"b2b,sez,de", "b2ba", "b2cl", "b2cla", "b2cs", "b2csa", "cdnr", "cdnra", "cdnur", "cdnura", "exp", "expa", "at", "ata", "atadj", "atadja", "exemp", "hsn(b2b)", "hsn(b2c)", "docs"}
                RangeFieldName = New String() {"B2B", "B2BA", "B2CL", "B2CLA", "B2CS", "B2CSA", "CDNR", "CDNRA", "CDNUR", "CDURA", "EXP", "EXPA", "AT", "ATA", "ATADJ", "AADJA", "EXEMP", "HSN(B2B)", "HSN(B2C)", "DOCS"}
                ' The GSTR1 output name carries no period, so each GSTR1 run overwrites the same
                ' file.
                csvOutXL = Path.Combine(BaseFolder, "GSTR1.xlsx")
                FirstDataRow = 5
            End If

            If FormType = "GSTR9" Then
                SheetsName = New String() {"ReadMe", "Home", "4 Outward", "5 Outward", "6 ITC Availed", "7  ITC Rev", "8 Other ITC", "9 Tax Paid", "10 PY trans ", "14 Differential Tax", "15. Demand and Refunds", "16  Comp DS  Goods", "17 HSN Outward", "18 HSN Inward"}
                RangeFieldName = New String() {"OUT04", "OUT05", "ITC06", "ITC07", "ITC08", "TPD09", "PYT10", "DIF14", "DEM15", "CMP16", "HSN17", "HSN18"}
                csvOutXL = Path.Combine(BaseFolder, "GSTR9_" & period.Trim() & ".xlsx")
                FirstDataRow = 5
            End If

            If FormType = "NORML" Then
                SheetsName = New String() {"ReadMe", "B2C", "B2B", "EXP", "SEZ", "DE", "REV", "IMPS", "IMPG", "IMPGSEZ", "ECOM"}
                RangeFieldName = New String() {"B2C", "B2B", "EXP", "SEZ", "DE", "REV", "IMPS", "IMPG", "IMSEZ", "ECOM"}
                csvOutXL = Path.Combine(BaseFolder, "NORML_" & period.Trim() & ".xlsx")
                FirstDataRow = 5
            End If

            If FormType = "SAHAJ" Then
                SheetsName = New String() {"ReadMe", "B2C", "REV"}
                RangeFieldName = New String() {"B2C", "REV"}
                csvOutXL = Path.Combine(BaseFolder, "SAHAJ_" & period.Trim() & ".xlsx")
                FirstDataRow = 5
            End If

            If FormType = "SUGAM" Then
                SheetsName = New String() {"ReadMe", "B2C", "B2B", "REV"}
                RangeFieldName = New String() {"B2C", "B2B", "REV"}
                csvOutXL = Path.Combine(BaseFolder, "SUGAM_" & period.Trim() & ".xlsx")
                FirstDataRow = 5
            End If
            '-- create full path of csv file from range_name 
            For i = 0 To RangeFieldName.Count - 1
                ' Each section name maps to a file in the base folder, e.g. B2B gives B2B_x.csv.
                Dim filePTH As String = Path.Combine(BaseFolder, Trim(RangeFieldName(i)) & "_x.csv")
                CsvFiles.Add(filePTH)
            Next

            Dim mxl As Excel.Application = Nothing
            Dim mwb As Excel.Workbook = Nothing
            Try
                mxl = CreateObject("Excel.Application")
                ' The template is copied over any existing output (overwrite True), so all writes
                ' go to the copy and the template itself is not opened.
                File.Copy(XlTemplate, csvOutXL, True)
            Catch ex As Exception
                MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & csvOutXL & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
                Exit Sub
            End Try
            Try
                ' Any failure to open the copied workbook is reported as a missing Excel
                ' installation, quits Excel and ends the run.
                mwb = mxl.Workbooks.Open(csvOutXL)
            Catch ex As Exception
                MsgBox("Microsoft Excel version-7 or above must be installed " & vbCrLf & " ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & csvOutXL & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
                mxl.Quit()
                releaseObject(mxl)
                Exit Sub
            End Try

            Dim mws As Excel.Worksheet

            Dim cellValues = New Object(1, 1) {}
            For j = 0 To CsvFiles.Count - 1

                Dim shnm = SheetsName(j + SheetsName.Count - CsvFiles.Count)
                Console.WriteLine(CsvFiles(j))
                ' A missing CSV yields an empty DataTable, so its sheet is skipped by the row
                ' check below.
                Dim dt As DataTable = ConvertToDt(CsvFiles(j), ",", True)

                ' The sheet is looked up by name; a name absent from the template throws, and the
                ' outer catch then ends the run before anything is saved.
                mws = mwb.Sheets(shnm)

                If dt.Rows.Count > 0 Then

                    Dim RowsCount As Integer = dt.Rows.Count
                    Dim ColsCount As Integer = dt.Columns.Count

                    Dim usedRange As String
                    Dim address As String
                    ' This loop only prints number formats to the console; e.g. with FirstDataRow 5
                    ' and 3 rows it reads A5:A7 through M5:M7.
                    If shnm = "b2b,sez,de" Then
                        Dim tCol As String = "A,B,C,D,E,F,G,H,I,J,K,L,M"
                        Dim cols As String() = tCol.Split(",")
                        For jk As Integer = 0 To cols.Count - 1
                            Dim tsk As String = cols(jk) & FirstDataRow.ToString & ":" & cols(jk) & (FirstDataRow + RowsCount - 1).ToString
                            Dim sty As String = mws.Range(tsk).NumberFormat
                            Console.WriteLine(cols(jk) & " " & sty)
                        Next
                    End If

                    ' ReDim gives upper bounds RowsCount and ColsCount, indexed from zero; DBNull
                    ' fields, such as columns missing from a short CSV line, stay Nothing and land
                    ' as blank cells.
                    ReDim cellValues(RowsCount, ColsCount)
                    For r As Integer = 0 To RowsCount - 1
                        For c As Integer = 0 To ColsCount - 1
                            If IsDBNull(dt.Rows(r)(c)) = False Then
                                cellValues(r, c) = dt.Rows(r)(c)
                            End If
                        Next
                    Next


                    ' Column~row~column~row for GetExcelRangeFromCells: with FirstDataRow 5, 3 rows
                    ' and 4 columns this is 1~5~4~7, giving A5:D7.
                    usedRange = "1~" & FirstDataRow.ToString() & "~" & ColsCount.ToString() & "~" & (FirstDataRow + RowsCount - 1).ToString
                    address = GetExcelRangeFromCells(usedRange)

                    mxl.DisplayAlerts = False

                    ' Assigning the whole 2-D array to Range.Value fills the block in a single COM
                    ' call.
                    mws.Range(address).Value = cellValues

                End If
            Next

            '-----end-----


            mxl.DisplayAlerts = False
            ' SaveAs targets the same path in the default format; DisplayAlerts False keeps Excel
            ' from asking about overwriting. The workbook is released before Excel quits.
            mwb.SaveAs(csvOutXL, Excel.XlFileFormat.xlWorkbookDefault)
            mwb.Close(True)
            releaseObject(mwb)
            mxl.Quit()
            releaseObject(mxl)
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
    End Sub

    ''' <summary>
    ''' Returns start row, start column, end row and end column of the used range. The end row is
    ''' the first row whose cell in the first used column is unlocked, or 0 if none is.
    ''' </summary>
    Function GetProtectedRange(ByRef Ws As Excel.Worksheet) As List(Of Integer)
        Dim ProtectedRange As List(Of Integer) = New List(Of Integer)
        Dim uRng As Excel.Range = Ws.UsedRange
        Dim st_row As Integer = uRng.Row, st_col As Integer = uRng.Column, end_row As Integer = 0, end_col As Integer = 0
        Dim isFrm As Boolean = False

        For r = st_row To st_row + uRng.Rows.Count - 1
            If Ws.Cells(r, st_col).Locked = False Then
                end_row = r
                isFrm = True
                Exit For
            End If
        Next
        ProtectedRange.Add(st_row)
        ProtectedRange.Add(st_col)
        ProtectedRange.Add(end_row)
        ProtectedRange.Add(st_col + uRng.Columns.Count - 1)

        Return ProtectedRange
    End Function
    Function GetExcelRangeFromCells(ByVal CellsString As String, Optional ByVal PrevRow As Int16 = 0, Optional ByVal PrevCol As Int16 = 0) As String
        Dim mRange As String = ""
        Try
            Dim tint As Integer() = SplitStringToInteger(CellsString, PrevRow, PrevCol)
            ' SplitStringToInteger returns either four values or none, so a string without exactly
            ' four '~' parts gives an empty address.
            If tint.Count <> 4 And tint.Count <> 2 Then
                Return mRange
            End If
            Dim str_row As Integer = tint(1), str_col As Integer = tint(0)
            Dim toRow As Integer = str_row, toCol As Integer = str_col

            If tint.Count > 2 Then
                toRow = tint(3)
                toCol = tint(2)
            End If

            Dim sR As Integer, a As String = ""
            sR = str_col
            While sR > 0
                ' Bijective base-26 conversion: column 28 gives remainder 1 ('B'), then
                ' Int(27/26)=1 gives remainder 0 ('A'), so "AB"; column 26 gives 'Z' alone.
                Dim remainder As Integer = (sR - 1) Mod 26
                a = Chr(65 + remainder) & a
                sR = Int((sR - remainder) / 26)
            End While
            ' A row of 0 leaves only the column letters.
            mRange = a & IIf(str_row = 0, "", str_row.ToString)

            If str_col <> toCol Or str_row <> toRow Then
                sR = toCol : a = ""
                While sR > 0
                    Dim remainder As Integer = (sR - 1) Mod 26
                    a = Chr(65 + remainder) & a
                    sR = Int((sR - remainder) / 26)
                End While
                mRange = mRange & ":" & a & IIf(toRow = 0, "", toRow.ToString)
            End If
            ' With an end row of 0 the text is doubled into a whole-column reference, e.g. 3~0~3~0
            ' gives "C", then "C:C".
            If toRow = 0 Then
                mRange = mRange & ":" & mRange
            End If
        Catch ex As Exception
            ' On error the message is shown and whatever address was built so far is returned.
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try

        Return mRange
    End Function
    ''' <summary>
    ''' Parts are column, row, end column, end row. A value of zero or below is an offset from
    ''' PrevRow or PrevCol by its absolute value, e.g. row -2 with PrevRow 10 becomes 12. A
    ''' non-numeric part makes CInt throw to the caller.
    ''' </summary>
    Function SplitStringToInteger(ByVal CellsString As String, ByVal PrevRow As Short, ByVal PrevCol As Short) As Integer()
        Dim ArrStr As String() = CellsString.Split("~")
        Dim IntArr As Integer() = New Integer() {}
        If ArrStr.Count = 4 Then
            Dim str_row As Integer = CInt(ArrStr(1)), str_col As Integer = CInt(ArrStr(0)), end_row As Integer = CInt(ArrStr(3)), end_col As Integer = CInt(ArrStr(2))
            If str_row <= 0 Then str_row = PrevRow + Math.Abs(str_row)
            If str_col <= 0 Then str_col = PrevCol + Math.Abs(str_col)
            If end_row <= 0 Then end_row = PrevRow + Math.Abs(end_row)
            If end_col <= 0 Then end_col = PrevCol + Math.Abs(end_col)
            IntArr = New Integer() {str_col, str_row, end_col, end_row}
        End If
        Return IntArr
    End Function
    ''' <summary>
    ''' ReleaseComObject lowers the COM wrapper's reference count. Setting obj to Nothing clears
    ''' only this ByVal parameter. GC.Collect runs whether or not the release throws.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' The first line, and any later line with more fields than there are columns, adds columns;
    ''' with WithHeading the first line's fields become column names and it is not stored as a row,
    ''' while a later line's extra columns are named from their index, e.g. col3, and it is stored.
    ''' Fields are split on each separator outside double quotes, and quote characters are only
    ''' stripped afterwards.
    ''' </summary>
    Public Function ConvertToDt(filename As String, separator As String, Optional WithHeading As Boolean = True) As DataTable
        Dim dt As New DataTable
        Try
            Dim istitle As Boolean = True
            If File.Exists(filename) = True Then
                Dim repl As Boolean = False
                Using sr As StreamReader = New StreamReader(filename)
                    While sr.EndOfStream = False
                        Dim line As String = sr.ReadLine()
                        Try
                            Dim hdata() As String = Regex.Split(line, Regex.Escape(separator) & "(?=(?:[^""]*""[^""]*"")*[^""]*$)")
                            hdata = removeDoubleQuotes(hdata)

                            If hdata.Count > dt.Columns.Count Or dt.Columns.Count = 0 Then
                                istitle = (dt.Columns.Count = 0)

                                For k = dt.Columns.Count To hdata.Count - 1
                                    If WithHeading = True And istitle Then
                                        dt.Columns.Add(hdata(k))
                                    Else
                                        dt.Columns.Add("col" & k.ToString)
                                    End If
                                Next
                                If WithHeading = True And istitle Then Continue While
                            End If

                            dt.Rows.Add(hdata.ToArray)

                        Catch ex As Exception
                            ' A failing line, e.g. a duplicate column name, shows the error along
                            ' with that line.
                            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )" & vbCrLf & line)

                        End Try
                    End While
                End Using
            End If
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Strips every double-quote character from each field in place and returns the same array.
    ''' </summary>
    Function removeDoubleQuotes(ByVal hdata() As String) As String()
        For k = 0 To hdata.Count - 1
            hdata(k) = Replace(hdata(k), Chr(34), "")
        Next
        Return hdata
    End Function
End Module
