' The rules that the worksheet functions rest on: how sheets are picked, how cell values come back,
' and the errors and refusals of ExpressionEvaluation.

Public Class RuleTests

    <Fact>
    Public Sub SheetIsPickedByQuotedNameOrIndex_MissingSheetIsAnError()
        Using s As New Session()
            ' Session adds Data first and Other second, so the name "Other" and the index 2 both
            ' pick the sheet whose A1 holds "other".
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""book.xlsx"",""Other"",""A1"")"))
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""book.xlsx"",2,""A1"")"))
            ' A sheet name or index that doesn't exist comes back as a shown message rather than a
            ' thrown error, unlike the missing workbook below.
            Assert.Contains("File doesn't exist", s.Evaluate("excel_OUT(""book.xlsx"",""Nope"",""A1"")"))
            Assert.Contains("File doesn't exist", s.Evaluate("excel_OUT(""book.xlsx"",3,""A1"")"))
        End Using
    End Sub

    <Fact>
    Public Sub ValuesComeBackInWorksheetNotation()
        Using s As New Session(Sub(data)
                                   data.Cell("A1").Value = 0.000015
                                   data.Cell("B1").Value = "2.5*'m"
                                   data.Cell("C1").Value = "*'m"
                                   data.Cell("D1").FormulaA1 = "1/0"
                                   data.Cell("E1").FormulaA1 = "NA()"
                               End Sub)
            ' 0.000015 comes back as 1.5*10^-05. The text 2.5*'m comes back unquoted while *'m
            ' stays quoted, error values come back as quoted text, and the empty F1 comes back as
            ' 0.
            Assert.Equal("mat(1.5*10^-05,2.5*'m,""*'m"",""#DIV/0!"",""#N/A"",0,1,6)", s.Evaluate("excel_OUT(""book.xlsx"",1,""A1:F1"")"))
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookNotOpenInTheSharedExcelIsOpenedThroughTheMoniker()
        Using s As New Session()
            IO.File.Copy(s.InFolder("book.xlsx"), s.InFolder("second.xlsx"))
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""book.xlsx"",2,""A1"")"))
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""second.xlsx"",2,""A1"")"))
            ' After each excel_QUIT closes book.xlsx, the next excel_OUT has to open it again.
            Assert.Equal("1", s.Evaluate("excel_QUIT(""yes"",""no"",""book.xlsx"")"))
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""book.xlsx"",2,""A1"")"))
            Assert.Equal("1", s.Evaluate("excel_QUIT(""no"",""yes"",""book.xlsx"")"))
            Assert.Equal("""other""", s.Evaluate("excel_OUT(""book.xlsx"",2,""A1"")"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingWorkbookAndUnsavedWorksheetThrow()
        Using s As New Session()
            ' A missing workbook throws, and the message carries its full path in the worksheet's
            ' folder.
            Dim missing = Assert.Throws(Of Exception)(Sub() s.Evaluate("excel_OUT(""nope.xlsx"",1,""A1"")"))
            Assert.Equal("File doesn't exist - " & s.Folder & "\nope.xlsx", missing.Message)
            ' Session writes sheet.sm but never this file, so the message asks to save and gives
            ' only the bare workbook name.
            s.Store.FileName = s.InFolder("never saved.sm")
            Dim unsaved = Assert.Throws(Of Exception)(Sub() s.Evaluate("excel_OUT(""book.xlsx"",1,""A1"")"))
            Assert.Equal("File doesn't exist - save SMath workbook? book.xlsx", unsaved.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelVISIBLE_RejectsOtherThanYesOrNo()
        Using s As New Session()
            Assert.Equal("""use yes/no as an input""", s.Evaluate("excel_VISIBLE(""maybe"")"))
        End Using
    End Sub

    <Fact>
    Public Sub KnownNameWithWrongArgumentCountIsNotHandled()
        Using s As New Session()
            ' With two arguments the host line stays as it was, which Session.Evaluate turns into
            ' Nothing.
            Assert.Null(s.Evaluate("excel_OUT(""book.xlsx"",1)"))
        End Using
    End Sub

End Class
