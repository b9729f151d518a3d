''' <summary>
''' Tests the Csv2gstxlsx converter in two ways. End-to-end tests build a temp folder with
''' MakeInput, holding a titled template workbook and section CSVs. Run then launches the built
''' executable under mono, and the saved workbook is read back with ClosedXML and flattened by Cells
''' into one comparable string. Other tests call GetProtectedRange, ConvertToDt and
''' GetExcelRangeFromCells directly. Every sheet keeps its A1 title in the expected strings, which
''' shows the output is built on the template and CSV data starts at row 5.
''' </summary>
Public Class JobTests
    ' Makes a folder with a template holding the given sheets, each titled in A1, and one
    ' <SECTION>_x.csv for each "SECTION=text" given.
    Private Shared Function MakeInput(sheets As String(), ParamArray csvs As String()) As String
        ' A fresh GUID-named folder keeps tests from seeing each other's files.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Using wb As New XLWorkbook()
            For Each name In sheets
                wb.AddWorksheet(name).Cell("A1").Value = "title " & name
            Next
            wb.SaveAs(Path.Combine(folder, "template.xlsx"))
        End Using
        For Each csv In csvs
            ' The limit of 2 keeps later "=" signs in the CSV text, so "B2B=a=b" writes "a=b" to
            ' B2B_x.csv.
            Dim parts = csv.Split({"="c}, 2)
            File.WriteAllText(Path.Combine(folder, parts(0) & "_x.csv"), parts(1))
        Next
        Return folder
    End Function

    ' Runs the built program as a user does, with one argument, and returns what it printed.
    Private Shared Function Run(folder As String, period As String, type As String) As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Csv2gstxlsx.exe")
        Dim arg = String.Join("|", folder, period, type, Path.Combine(folder, "template.xlsx"))
        ' The exe path and the joined argument are each wrapped in quotes, so spaces in the temp
        ' path do not split them.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ """ & arg & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' Reading stdout asynchronously before waiting stops a full pipe from stalling the
            ' child. After 60000 ms the process is killed, so a hung run fails the assert below
            ' instead of blocking the suite.
            Dim out = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(60000) Then p.Kill()
            Assert.True(p.HasExited AndAlso p.ExitCode = 0, "the program did not end by itself")
            Return out.Result
        End Using
    End Function

    ' The sheet's used cells as "A1=value;B5=value", row by row.
    Private Shared Function Cells(ws As IXLWorksheet) As String
        ' CellsUsed walks row by row, so expected strings list A5 and B5 before A6;
        ' ToStringRelative gives "A5" rather than "$A$5".
        Return String.Join(";", ws.CellsUsed().Select(Function(c) c.Address.ToStringRelative() & "=" & c.Value.ToString()))
    End Function

    <Fact>
    Sub Gstr1WritesEachCsvFromRow5OnItsSheet()
        ' Sheet names with commas and parentheses check that names are matched exactly as written.
        Dim sheets = {"b2b,sez,de", "b2ba", "b2cl", "b2cla", "b2cs", "b2csa", "cdnr", "cdnra", "cdnur", "cdnura", "exp", "expa", "at", "ata", "atadj", "atadja", "exemp", "hsn(b2b)", "hsn(b2c)", "docs"}
        ' The quoted fields must arrive without quotes. B2CL has only a header line, so its sheet
        ' must stay title-only.
        Dim folder = MakeInput(sheets, "B2B=""GSTIN"",Invoice" & vbLf & """27AAA"",INV1" & vbLf & "29BBB,INV2",
                               "EXP=Type,No,Port" & vbLf & "WPAY,E1" & vbLf & "WOPAY,E2,INMAA1", "B2CL=GSTIN,Invoice")
        Dim template = File.ReadAllBytes(Path.Combine(folder, "template.xlsx"))
        ' An existing GSTR1.xlsx holding plain text must be replaced by the run, not make it fail.
        File.WriteAllText(Path.Combine(folder, "GSTR1.xlsx"), "an earlier output")

        Dim out = Run(folder, "042026", "GSTR1")

        ' No B2BA CSV was created, yet the printed output must name its path.
        Assert.Contains(Path.Combine(folder, "B2BA_x.csv"), out)
        Assert.Contains("M General", out)
        ' The template bytes must be unchanged, so the run writes only to the separate output
        ' file.
        Assert.Equal(template, File.ReadAllBytes(Path.Combine(folder, "template.xlsx")))
        Using wb As New XLWorkbook(Path.Combine(folder, "GSTR1.xlsx"))
            ' The CSV header line is not written: rows 5 and 6 hold the two data lines.
            Assert.Equal("A1=title b2b,sez,de;A5=27AAA;B5=INV1;A6=29BBB;B6=INV2", Cells(wb.Worksheet("b2b,sez,de")))
            Assert.Equal("A1=title exp;A5=WPAY;B5=E1;A6=WOPAY;B6=E2;C6=INMAA1", Cells(wb.Worksheet("exp")))
            Assert.Equal("A1=title b2ba", Cells(wb.Worksheet("b2ba")))
            Assert.Equal("A1=title b2cl", Cells(wb.Worksheet("b2cl")))
        End Using
    End Sub

    ' sections: "SECTION>sheet" pairs; the other sheets get no CSV.
    <Theory>
    <InlineData("GSTR9", " 2025-26 ", "GSTR9_2025-26.xlsx", "ReadMe|Home|4 Outward|5 Outward|6 ITC Availed|7  ITC Rev|8 Other ITC|9 Tax Paid|10 PY trans |14 Differential Tax|15. Demand and Refunds|16  Comp DS  Goods|17 HSN Outward|18 HSN Inward", "OUT04>4 Outward|HSN18>18 HSN Inward")>
    <InlineData("NORML", "042026", "NORML_042026.xlsx", "ReadMe|B2C|B2B|EXP|SEZ|DE|REV|IMPS|IMPG|IMPGSEZ|ECOM", "B2C>B2C|IMSEZ>IMPGSEZ|ECOM>ECOM")>
    <InlineData("SAHAJ", "042026", "SAHAJ_042026.xlsx", "ReadMe|B2C|REV", "B2C>B2C|REV>REV")>
    <InlineData("SUGAM", "042026", "SUGAM_042026.xlsx", "ReadMe|B2C|B2B|REV", "B2B>B2B|REV>REV")>
    Sub EachTypeWritesItsSectionsOnTheirSheets(type As String, period As String, output As String, sheets As String, sections As String)
        ' "OUT04>4 Outward" becomes {"OUT04", "4 Outward"}: the CSV section and its target sheet.
        Dim pairs = sections.Split("|"c).Select(Function(s) s.Split(">"c)).ToArray()
        ' Each CSV's data rows start with the section name, so the expected A5 and A6 show which
        ' CSV landed on which sheet.
        Dim folder = MakeInput(sheets.Split("|"c), pairs.Select(Function(s) s(0) & "=Name,Amount" & vbLf & s(0) & ",1" & vbLf & s(0) & ",2").ToArray())

        Run(folder, period, type)

        ' The GSTR9 case passes " 2025-26 " with spaces and expects GSTR9_2025-26.xlsx, so the
        ' period must be trimmed.
        Using wb As New XLWorkbook(Path.Combine(folder, output))
            For Each s In pairs
                Assert.Equal($"A1=title {s(1)};A5={s(0)};B5=1;A6={s(0)};B6=2", Cells(wb.Worksheet(s(1))))
            Next
            ' Except leaves the sheets that got no CSV; they must hold only their title.
            For Each name In sheets.Split("|"c).Except(pairs.Select(Function(s) s(1)))
                Assert.Equal("A1=title " & name, Cells(wb.Worksheet(name)))
            Next
        End Using
    End Sub

    <Fact>
    Sub GetProtectedRangeFindsTheFirstUnlockedRowOfTheUsedRange()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using wb As New XLWorkbook()
            For Each name In {"Open", "Locked"}
                ' Filling B2:D6 on both sheets makes that block the used range. Only "Open" then
                ' gets rows 4–5 of column B unlocked.
                wb.AddWorksheet(name).Range("B2:D6").Value = "x"
            Next
            wb.Worksheet("Open").Range("B4:B5").Style.Protection.Locked = False
            wb.SaveAs(file)
        End Using
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        Dim book = app.Workbooks.Open(file)

        Assert.Equal({2, 2, 4, 4}, GetProtectedRange(book.Sheets("Open")))
        ' Only the third element differs: row 4 where an unlocked row exists, 0 when every row is
        ' locked.
        Assert.Equal({2, 2, 0, 4}, GetProtectedRange(book.Sheets("Locked")))
        ' Quit closes each opened workbook without saving, releasing the file.
        app.Quit()
    End Sub

    <Fact>
    Sub ConvertToDtTakesNamesFromTheFirstLineKeepsLongerLinesAndStripsQuotes()
        Dim file = Path.GetTempFileName()
        ' The second line's ""1""00 must come back as 100. The short third line is padded with
        ' Nothing. The long fourth line adds col2 and col3 and keeps the quoted "Rao, Sons" as one
        ' field.
        IO.File.WriteAllText(file, """GSTIN"",Value" & vbLf & """27AAA"",""1""00" & vbLf & "29BBB" & vbLf & """Rao, Sons"",1,2,3")

        Dim dt = ConvertToDt(file, ",", True)

        Assert.Equal({"GSTIN", "Value", "col2", "col3"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"27AAA", "100", Nothing, Nothing}, dt.Rows(0).ItemArray.Select(Function(v) TryCast(v, String)))
        Assert.Equal({"29BBB", Nothing, Nothing, Nothing}, dt.Rows(1).ItemArray.Select(Function(v) TryCast(v, String)))
        Assert.Equal({"Rao, Sons", "1", "2", "3"}, dt.Rows(2).ItemArray.Select(Function(v) TryCast(v, String)))
        Assert.Equal(3, dt.Rows.Count)
        ' A missing file gives an empty table rather than an exception.
        Assert.Equal(0, ConvertToDt(file & ".missing", ",", True).Rows.Count)
    End Sub

    ''' <summary>
    ''' In the third case, prevRow 10 minus -2 gives row 12 and prevCol 3 minus -1 gives column D.
    ''' Rows of 0 with no previous row give a whole-column address. Fewer than four fields give an
    ''' empty string.
    ''' </summary>
    <Theory>
    <InlineData("1~5~4~7", 0, 0, "A5:D7")>
    <InlineData("27~5~28~6", 0, 0, "AA5:AB6")>
    <InlineData("0~-2~-1~0", 10, 3, "C12:D10")>
    <InlineData("3~0~3~0", 0, 0, "C:C")>
    <InlineData("1~5", 0, 0, "")>
    Sub GetExcelRangeFromCellsGivesA1Addresses(cells As String, prevRow As Short, prevCol As Short, expected As String)
        Assert.Equal(expected, GetExcelRangeFromCells(cells, prevRow, prevCol))
    End Sub
End Class
