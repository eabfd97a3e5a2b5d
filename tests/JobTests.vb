' One test a worksheet function, and one for the plug-in's shut-down, each run as the host runs it.

Public Class JobTests

    <Fact>
    Public Sub ExcelIN_WritesNumberTextAndFormulaAndSaves()
        ' The first argument "yes" is what puts this write on disk, because SavedData reads the
        ' file rather than the open workbook.
        Using s As New Session()
            ' mat(4,"note",B2*2,1,3) is one row of three values followed by its row and column
            ' counts, so from the anchor B2 it fills B2, C2 and D2, and the unquoted B2*2 lands as
            ' a formula.
            Assert.Equal("1", s.Evaluate("excel_IN(""yes"",""book.xlsx"",""Data"",""B2"",mat(4,""note"",B2*2,1,3))"))
            Dim saved = s.SavedData()
            Assert.Equal(4.0, saved.Cell("B2").Value.GetNumber())
            Assert.Equal("note", saved.Cell("C2").Value.GetText())
            Assert.Equal("B2*2", saved.Cell("D2").FormulaA1)
            ' The worksheet's notation keeps a point as the decimal symbol on a comma-decimal system.
            Assert.Equal("1", s.EvaluateIn("de-DE", "excel_IN(""yes"",""book.xlsx"",""Data"",""B3"",mat(1.5,0.25,1,2))"))
            Assert.Equal(1.5, s.SavedData().Cell("B3").Value.GetNumber())
        End Using
    End Sub

    <Fact>
    Public Sub ExcelOUT_ReadsRangeAsMatrix()
        Using s As New Session(Sub(data)
                                   data.Cell("A1").Value = 1.5
                                   data.Cell("B1").Value = "two"
                                   data.Cell("A2").Value = 3
                                   data.Cell("B2").FormulaA1 = "A2*2"
                               End Sub)
            ' The matrix lists the cells row by row (A1, B1, A2, B2) and then gives 2 rows and 2
            ' columns. B2 shows 6, the result of A2*2, not the formula text.
            Assert.Equal("mat(1.5,""two"",3,6,2,2)", s.Evaluate("excel_OUT(""book.xlsx"",1,""A1:B2"")"))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelIO_ReadsFormulaOfWrittenInput()
        Using s As New Session(Sub(data)
                                   data.Cell("A1").Value = 1
                                   data.Cell("B1").FormulaA1 = "A1*2"
                               End Sub)
            ' Writing 7 into A1 before reading A1:B1 makes the formula A1*2 in B1 give 14, so the
            ' read sees the recalculated sheet.
            Assert.Equal("mat(7,14,1,2)", s.Evaluate("excel_IO(""book.xlsx"",1,""A1"",7,""A1:B1"")"))
            ' Under de-DE the input 0.5 is taken as one half, so B1 gives 1 and the answer still
            ' uses a point.
            Assert.Equal("mat(0.5,1,1,2)", s.EvaluateIn("de-DE", "excel_IO(""book.xlsx"",1,""A1"",0.5,""A1:B1"")"))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelPNGv0_WritesRangeSizedPng()
        Using s As New Session(Sub(data) data.Cell("A1").Value = "shown")
            Dim shown = s.Evaluate("excel_PNGv0(""book.xlsx"",1,""A1:B2"",""range.png"")")
            Assert.Equal("""" & s.Folder & "\range.png""", shown)
            ' Loading from a copy of the bytes holds no handle on the file, so Session can still
            ' delete its folder afterwards.
            Using image = Drawing.Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(s.InFolder("range.png"))))
                ' Two default columns of 48 points and two rows of 15, at 96 dots an inch.
                Assert.Equal(New Drawing.Size(128, 40), image.Size)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExcelPNG_RedrawsOnlyWhenRangeChanges()
        Using s As New Session(Sub(data) data.Cell("A1").Value = 1)
            Dim line = "excel_PNG(""book.xlsx"",1,""A1:B2"",""range.png"")"
            ' The record beside the PNG is a text file, and its content is compared below to tell
            ' whether the range changed.
            Dim png = s.InFolder("range.png"), record = png & ".txt"
            Assert.Equal("""" & s.Folder & "\range.png""", s.Evaluate(line))
            Dim hash = IO.File.ReadAllText(record)
            ' Moving both write times to a fixed past moment makes any later rewrite show up as a
            ' changed time.
            Dim past = New Date(2000, 1, 1)
            IO.File.SetLastWriteTimeUtc(png, past)
            IO.File.SetLastWriteTimeUtc(record, past)

            s.Evaluate(line)
            Assert.Equal(past, IO.File.GetLastWriteTimeUtc(png))
            Assert.Equal(past, IO.File.GetLastWriteTimeUtc(record))

            ' Writing 5 into B2, inside A1:B2, is enough to trigger a redraw even without saving.
            ' So the check follows the open workbook, not the file on disk.
            s.Evaluate("excel_IN(""no"",""book.xlsx"",1,""B2"",5)")
            s.Evaluate(line)
            Assert.NotEqual(past, IO.File.GetLastWriteTimeUtc(png))
            Assert.NotEqual(hash, IO.File.ReadAllText(record))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelPNGv2_WritesPngAndRemovesItsSheet()
        Using s As New Session(Sub(data) data.Cell("C5").Value = 2)
            Dim shown = s.Evaluate("excel_PNGv2(""book.xlsx"",""Data"",""C5:D6"",""framed.png"")")
            Assert.Equal("""" & s.Folder & "\framed.png""", shown)
            Assert.True(IO.File.Exists(s.InFolder("framed.png")))
            ' The first open workbook still has only Data and Other, so any sheet used while
            ' drawing is gone again.
            Assert.Equal(2, XLSXupdate.GlobalVariables.excelMain.Workbooks(1).Worksheets.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelVISIBLE_NeedsConnectionThenShowsExcel()
        Using s As New Session()
            Assert.Equal("""EXCEL process was not started or connected to yet""", s.Evaluate("excel_VISIBLE(""no"")"))
            s.Evaluate("excel_OUT(""book.xlsx"",1,""A1"")")
            Assert.False(XLSXupdate.GlobalVariables.excelMain.Visible)
            Assert.Equal("1", s.Evaluate("excel_VISIBLE(""yes"")"))
            Assert.True(XLSXupdate.GlobalVariables.excelMain.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelQUIT_ClosesWorkbookWithoutSaving()
        Using s As New Session()
            s.Evaluate("excel_IN(""no"",""book.xlsx"",1,""A1"",9)")
            ' The 9 written to A1 was never saved, so after this call closes the workbook the file
            ' on disk must still have an empty A1.
            Assert.Equal("1", s.Evaluate("excel_QUIT(""yes"",""no"",""book.xlsx"")"))
            Assert.Equal(0, XLSXupdate.GlobalVariables.excelMain.Workbooks.Count)
            Assert.True(s.SavedData().Cell("A1").IsEmpty())
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_SavesAndClosesOpenedWorkbook()
        Using s As New Session()
            s.Evaluate("excel_IN(""no"",""book.xlsx"",1,""A1"",9)")
            Assert.True(s.SavedData().Cell("A1").IsEmpty())
            Dim excel = XLSXupdate.GlobalVariables.excelMain
            ' Plugin.Dispose saves the 9 that excel_IN left unsaved and clears excelMain, which is
            ' why the reference was kept above. Session's own Dispose calls it a second time when
            ' the Using block ends.
            s.Plugin.Dispose()
            Assert.Equal(9.0, s.SavedData().Cell("A1").Value.GetNumber())
            Assert.Equal(0, excel.Workbooks.Count)
            Assert.Null(XLSXupdate.GlobalVariables.excelMain)
        End Using
    End Sub

End Class
