' Links SMath worksheet functions to Excel over COM interop. ExpressionEvaluation matches each
' registered name and argument count, evaluates the arguments and resolves relative paths against
' the worksheet's folder, then calls one private worker. Each worker attaches to the workbook by
' the same sequence: the stored excelMain application, else a running Excel instance, else a new
' one, with a file moniker as the fallback. It records each workbook in wb_list as connected or
' opened. The workers write a range, read one back as terms, or export one as PNG, and Dispose
' uses wb_list to save or close workbooks.
Imports SMath.Math
Imports SMath.Manager
Imports System.Runtime.InteropServices
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core


''' <summary>
''' Publishes its functions through Initialize and TermsHandled and answers them in
''' ExpressionEvaluation. An instance holds only the two registration arrays; the Excel application,
''' the workbook list and the visibility choice live in GlobalVariables, so they carry over from one
''' call to the next.
''' </summary>
Public Class ExcelPlugin
    Implements IPluginLowLevelEvaluation
    Implements IPluginHandleEvaluation
    Implements IDisposable

    ''' <summary>
    ''' Function descriptions returned by TermsHandled, filled by Initialize and Nothing before it
    ''' runs. Each name here with its argument count must match a branch of ExpressionEvaluation, or
    ''' the call falls through and returns False.
    ''' </summary>
    Private termInfos() As TermInfo
    ''' <summary>
    ''' Dependency list returned by Dependences; like termInfos, it is set only in Initialize.
    ''' </summary>
    Private assemblyInfos() As AssemblyInfo

    ''' <summary>
    ''' Writes one value or a matrix, given as the standard string of an SMath expression, into the
    ''' sheet starting at cellIN. It returns "1" on success or the exception text when a step inside
    ''' the main Try fails. Only save is read: "yes" saves the workbook afterwards, and connect and
    ''' quit are ignored. Parsing and the missing-file check run before the Try, so their failures
    ''' leave as exceptions rather than result text.
    ''' </summary>
    Private Function excel_in(connect As String, save As String, quit As String, fileName As String, sheetName As String, cellIN As String, valueINtemp As String) As String
        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim fNameOld As String
        Dim resultTemp As String

        ' Excel - input / output

        Dim stringIN As Object(,)
        Dim SelRangeIn As Microsoft.Office.Interop.Excel.Range
        Dim IsMatrix As Boolean

        ' Input processing

        If valueINtemp.StartsWith("mat(") And valueINtemp.EndsWith(")") Then
            IsMatrix = True
            ' TrimEnd removes any run of quotes and parentheses from the end only, and Remove then
            ' drops the leading "mat(". Example: mat(1,2,3,4,2,2) becomes 1,2,3,4,2,2, whose last
            ' two fields give the shape.
            valueINtemp = valueINtemp.TrimEnd(({Chr(34), Chr(41), Chr(40)})) 'Chr(34)=", Chr(41)=), Chr(40)=(

            ' Only a trailing run is trimmed, so parentheses inside an entry, such as in a
            ' formula, are kept.
            valueINtemp = valueINtemp.Remove(0, 4)
        Else
            IsMatrix = False
        End If
        '--------------------------------

        'Input array processing
        Dim valueIN As String()
        If IsMatrix Then
            ' Fields split on every comma, so an entry that itself contains a comma becomes two
            ' fields and shifts every later cell by one.
            valueIN = Split(valueINtemp, ",")
        Else
            ' Split returns the whole value as element 0 unless the value contains this exact
            ' separator text, so the scalar branch always reads element 0.
            valueIN = Split(valueINtemp, "#!*random@stuff,.34")
        End If

        If IsMatrix Then
            Dim intVALUEcol As Integer
            Dim intVALUEr As Integer
            Dim cellINhLocal As Integer
            Dim cellINvLocal As Integer

            ' The last field is the column count and the one before it the row count.
            ' Integer.Parse throws on anything else, and since this runs before the Try, that
            ' exception leaves excel_in before Excel is touched.
            intVALUEcol = Integer.Parse(valueIN(valueIN.Length - 1))
            intVALUEr = Integer.Parse(valueIN(valueIN.Length - 2))

            ' Bounds 0 to rows-1 and 0 to cols-1 make the array exactly rows x cols, and GetLength
            ' of each dimension later sizes the target range.
            ReDim stringIN(intVALUEr - 1, intVALUEcol - 1)

            Dim i As Integer
            Dim item As String
            Dim doubleValue As Double
            i = 0
            For Each item In valueIN
                ' The guard skips the two shape fields at the end. i advances only for data
                ' fields, so it stays equal to the position of item in valueIN.
                If i < (valueIN.Length - 2) Then
                    ' Row-major placement: column is i mod cols and row is i \ cols. Example with
                    ' 3 columns: i = 4 gives column 1 and row 1, the second cell of the second
                    ' row.
                    cellINhLocal = i - (Fix(i / intVALUEcol) * intVALUEcol)
                    cellINvLocal = Fix(i / intVALUEcol)
                    ' The worksheet's standard notation writes a point as the decimal symbol,
                    ' whatever the system settings, so the invariant culture reads it. Anything it
                    ' rejects falls through to the text rules below.
                    If Double.TryParse(valueIN(i), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, doubleValue) Then ' Check if value  is a double
                        stringIN(cellINvLocal, cellINhLocal) = doubleValue
                    Else
                        ' Text rules, in order: a field starting with a quote is written as plain
                        ' text with all quotes removed. A field containing *' is kept, but quotes
                        ' become two single quotes and braces are dropped. Anything else becomes a
                        ' formula, with = in front and braces turned into parentheses, so
                        ' {A1+B1}*2 is written as =(A1+B1)*2.
                        If valueIN(i).StartsWith(Chr(34)) Then
                            stringIN(cellINvLocal, cellINhLocal) = valueIN(i).Replace(Chr(34), "")
                        ElseIf valueIN(i).Contains("*'") Then
                            stringIN(cellINvLocal, cellINhLocal) = valueIN(i).Replace((Chr(34)), ("''")).Replace(("{"), ("")).Replace(("}"), (""))
                        Else
                            stringIN(cellINvLocal, cellINhLocal) = "=" + valueIN(i).Replace((Chr(34)), ("''")).Replace(("{"), ("(")).Replace(("}"), (")"))
                        End If
                    End If
                    ' The counter moves only inside the guard, and the guard fails only for the
                    ' two shape fields, so no data field is skipped.
                    i = i + 1
                End If
            Next
        Else
            ' A single value fills a 1 x 1 array, so the Resize below targets only cellIN.
            ReDim stringIN(0, 0)
            Dim value As Double
            ' The invariant culture reads a point as the decimal symbol here too; a value it
            ' rejects follows the same three text rules as the matrix branch.
            If Double.TryParse(valueIN(0), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, value) Then ' Check if value  is a double
                stringIN(0, 0) = value
            Else
                If valueIN(0).StartsWith(Chr(34)) Then
                    stringIN(0, 0) = valueIN(0).Replace(Chr(34), "")
                ElseIf valueIN(0).Contains("*'") Then
                    stringIN(0, 0) = valueIN(0).Replace((Chr(34)), ("''")).Replace(("{"), ("")).Replace(("}"), (""))
                Else
                    stringIN(0, 0) = "=" + valueIN(0).Replace((Chr(34)), ("''")).Replace(("{"), ("(")).Replace(("}"), (")"))
                End If
            End If
        End If
        '--------------------------------------------------------------------------
        'Input

        If System.IO.File.Exists(fileName) = False Then

            Throw New System.Exception("File doesn't exist" + fileName)

        End If

        EXCELmath = Nothing
        WB = Nothing

        ' Only the file name part is kept, because the open workbook is looked up through
        ' Workbooks by name rather than by full path.
        fNameOld = (System.IO.Path.GetFileName(fileName))

        ' The outer Try turns any failure after attaching, including a bad sheet or range, into
        ' the returned exception text.
        Try
            ' The inner Try only picks the application and workbook; any failure in its branches
            ' falls through to the file moniker in its Catch.
            Try
                ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
                If excelMain IsNot Nothing Then
                    ' With a stored application the workbook must already be open there:
                    ' Workbooks(fNameOld) throws otherwise, and the Catch binds the file instead.
                    EXCELmath = excelMain
                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If
                ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                    ' No stored application but an Excel process exists: GetObject with no path
                    ' returns the running instance registered under this class name.
                    EXCELmath = GetObject(, "Excel.Application")
                    Dim WBndx As Long
                    ' Scans the open workbooks from the last index down to 1. WBndx stays at the
                    ' matching index, or ends at 0 when no open workbook has this name.
                    WBndx = EXCELmath.Workbooks.Count
                    Do While WBndx >= 1
                        If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                            Exit Do
                        End If
                        WBndx = WBndx - 1
                    Loop
                    ' Already open in that instance: the workbook is tagged connected, so Dispose
                    ' will save it but leave it open.
                    If WBndx <> 0 Then
                        WB = EXCELmath.Workbooks(fNameOld)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                        End If

                    Else
                        ' Not open in that instance: the file is opened and tagged opened, so
                        ' Dispose will save and close it.
                        WB = EXCELmath.Workbooks.Open(fileName)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                        End If
                    End If
                Else
                    ' No Excel process at all: a new application is started. It is stored as
                    ' excelMain below, so later calls take the first branch instead of starting
                    ' another.
                    EXCELmath = New Microsoft.Office.Interop.Excel.Application
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Catch ex As Exception
                ' Fallback for any failure above: BindToMoniker binds the file path to its
                ' workbook object, and Parent gives the application holding it. A failure here is
                ' caught by the outer Try.
                WB = Marshal.BindToMoniker(fileName)
                EXCELmath = WB.Parent
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End Try
            ' From here on every worker reuses this application through the first branch of the
            ' attach sequence.
            GlobalVariables.excelMain = EXCELmath

            ' isVisible is set only by excel_VISIBLE. Any other value, including none, leaves the
            ' application's visibility as it is.
            If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If

            ' Macros in files that automation opens from now on are disabled, so workbooks opened
            ' through this plugin do not run their code.
            EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
            ' Unhides this workbook's own window. This is separate from the application-level
            ' Visible switch above.
            EXCELmath.Windows(WB.Name).Visible = True


            If WB Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)

            End If

            Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' Sheet name as input
            Dim intSheet As Integer
            ' The sheet argument arrives with its quotes. A quoted value is matched by exact,
            ' case-sensitive name; an unquoted one must parse as a 1-based index no larger than
            ' the sheet count. Example: "Data" picks the sheet named Data, while 2 picks the
            ' second sheet.
            If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
                For Each objSheet In WB.Worksheets
                    If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        SheetToActivate = objSheet
                        GoTo SheetFound
                    End If
                Next
            Else
                If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                    SheetToActivate = WB.Worksheets(intSheet)
                    GoTo SheetFound
                End If
            End If
SheetFound:

            ' No rule matched: an unknown name, an index out of range or a non-number. The same
            ' "File doesn't exist" message is thrown, and the outer Catch returns it as result
            ' text.
            If SheetToActivate Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            ' Input
            ' Resize keeps the top-left cell of cellIN and spans the size of the array. Example:
            ' cellIN "B2" with a 2 x 3 array targets B2:D3.
            SelRangeIn = SheetToActivate.Range(cellIN).Resize(stringIN.GetLength(0), stringIN.GetLength(1))
            ' Assigning a 2-D array to Formula fills each cell from the matching element. Doubles
            ' become numbers, strings starting with = become formulas, and other strings become
            ' cell entries.
            SelRangeIn.Formula = stringIN ' Make the entries

            ' Saving happens only after a successful write, so a failed write leaves the file on
            ' disk unchanged by this call.
            If save = "yes" Then
                WB.Save()
            End If

            ' "1" tells the worksheet that the write succeeded.
            resultTemp = "1"

        Catch ex As Exception
            ' The full exception text, stack trace included, becomes the result instead of an
            ' error.
            resultTemp = ex.ToString
        End Try

        Return resultTemp

    End Function

    ''' <summary>
    ''' Reads rangeOUT from the chosen sheet and converts it to SMath terms. A single cell gives the
    ''' terms of one value; a larger range gives a postfix mat expression. Failures after attaching
    ''' come back as the terms of the exception text. Only save is read, and ExpressionEvaluation
    ''' passes close ("no") in that position, so this path does not save.
    ''' </summary>
    Private Function excel_out(ByVal connect As String, save As String, quit As String, fileName As String, sheetName As String, rangeOUT As String) As List(Of Term)
        ' Checked before the Try, so a missing file raises an exception to the caller instead of a
        ' result.
        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If


        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))


        Dim intRelRowEnd As Integer
        Dim intRelColumnEnd As Integer
        Dim SelRange As Microsoft.Office.Interop.Excel.Range

        Try
            ' Same attach sequence and wb_list tagging as excel_in; the quoted-name or index sheet
            ' lookup below also matches excel_in.
            Try
                ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
                If excelMain IsNot Nothing Then
                    EXCELmath = excelMain
                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If
                ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                    EXCELmath = GetObject(, "Excel.Application")
                    Dim WBndx As Long
                    WBndx = EXCELmath.Workbooks.Count
                    Do While WBndx >= 1
                        If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                            Exit Do
                        End If
                        WBndx = WBndx - 1
                    Loop
                    If WBndx <> 0 Then

                        WB = EXCELmath.Workbooks(fNameOld)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                        End If

                    Else
                        WB = EXCELmath.Workbooks.Open(fileName)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                        End If
                    End If
                Else
                    EXCELmath = New Microsoft.Office.Interop.Excel.Application
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Catch ex As Exception
                WB = Marshal.BindToMoniker(fileName)
                EXCELmath = WB.Parent
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End Try
            GlobalVariables.excelMain = EXCELmath

            If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If

            EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
            EXCELmath.Windows(WB.Name).Visible = True

            If WB Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' Sheet name as input
            Dim intSheet As Integer
            If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
                For Each objSheet In WB.Worksheets
                    If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        SheetToActivate = objSheet
                        GoTo SheetFound
                    End If
                Next
            Else
                If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                    SheetToActivate = WB.Worksheets(intSheet)
                    GoTo SheetFound
                End If
            End If
SheetFound:

            If SheetToActivate Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            ' rangeOUT is passed to Range as address text, such as A1:C4.
            SelRange = SheetToActivate.Range(rangeOUT)

            ' ----------------------------------

            'OUTPUT
            intRelColumnEnd = SelRange.Columns.Count
            ' The row and column counts give the shape, and intVALUEtotal bounds every loop below.
            ' Example: B2:D3 gives 2 rows, 3 columns and 6 cells.
            intRelRowEnd = SelRange.Rows.Count
            Dim intVALUEtotal As Integer = intRelColumnEnd * intRelRowEnd



            ' Pre-sized with bounds 0..rows and 0..cols so that index (1, 1) exists for the
            ' single-cell case; the multi-cell case replaces the whole array.
            Dim valueOUT((intRelRowEnd), (intRelColumnEnd))
            ' Output
            If intVALUEtotal > 1 Then
                ' Value of a multi-cell range is a 2-D array indexed from 1 in both dimensions. A
                ' single cell returns just its value, so the other branch stores it at (1, 1) to
                ' keep the same indexing.
                valueOUT = SelRange.Value
            Else
                valueOUT(1, 1) = SelRange.Value
            End If

            Dim fSTRING As String = ""
            ' One converted string per cell, in row-major order.
            Dim fOut As String() = New String((intVALUEtotal - 1)) {}
            Dim indexX As Integer = 0

            ' For Each only sets the number of passes; cells are read through computed indices. In
            ' the single-cell case the pre-sized array has 2 x 2 elements, so the indexX guard
            ' stops after the one real cell.
            For Each item In valueOUT

                If indexX < intVALUEtotal Then
                    Dim colLocal As Integer
                    Dim rowLocal As Integer
                    ' colLocal = indexX mod cols and rowLocal = indexX \ cols, so
                    ' valueOUT(rowLocal + 1, colLocal + 1) walks the range row by row. Example for
                    ' 2 rows x 3 columns: indexX = 4 gives colLocal 1 and rowLocal 1, which reads
                    ' valueOUT(2, 2).
                    colLocal = indexX - (Fix(indexX / intRelColumnEnd) * intRelColumnEnd)
                    rowLocal = Fix(indexX / intRelColumnEnd)

                    ' itemCell holds the cell value only for the Nothing test; the branches below
                    ' read the array element again.
                    Dim itemCell = (valueOUT(rowLocal + 1, colLocal + 1))  ' valueOUT have index 1

                    ' Empty cells give "0". With late binding this comparison is also true for a
                    ' cell holding zero or an empty string, and both give "0" either way.
                    If itemCell = Nothing Then
                        fOut(indexX) = "0"
                    ElseIf valueOUT(rowLocal + 1, colLocal + 1).GetType = GetType(Int32) Then
                        ' Range.Value returns an error cell as an Int32 code. Each listed code
                        ' becomes its error text in quotes, so SMath shows it as a string.
                        If valueOUT(rowLocal + 1, colLocal + 1) = -2146826288 Then  '"#NULL!"
                            fOut(indexX) = Chr(34) & "#NULL!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826246 Then '"#N/A"
                            fOut(indexX) = Chr(34) & "#N/A" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826281 Then '"#DIV/0!"
                            fOut(indexX) = Chr(34) & "#DIV/0!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826273 Then  '"#VALUE!"
                            fOut(indexX) = Chr(34) & "#VALUE!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826265 Then   '"#REF!"
                            fOut(indexX) = Chr(34) & "#REF!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826259 Then  '"#NAME?"
                            fOut(indexX) = Chr(34) & "#NAME?" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826252 Then    '"#NUM!"
                            fOut(indexX) = Chr(34) & "#NUM!" & Chr(34)
                        Else
                            ' An Int32 that matches none of the listed codes is replaced by the
                            ' cell's displayed text in quotes.
                            fOut(indexX) = Chr(34) & SelRange.Cells(rowLocal + 1, colLocal + 1).Text & Chr(34)
                        End If

                    Else
                        ' Numeric values become SMath notation: E- and E+ turn into *10^- and
                        ' *10^, then CorrectExpressionString swaps the system decimal symbol and
                        ' argument separator for SMath's own. Example: 1.5E-05 becomes 1.5*10^-05.
                        If IsNumeric(valueOUT(rowLocal + 1, colLocal + 1).ToString) = True Then
                            fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                            fSTRING = fSTRING.Replace(Chr(69) & Chr(45), "*10^-")
                            fSTRING = fSTRING.Replace(Chr(69) & Chr(43), "*10^")
                            ' The converted text is parsed into terms only after the loop, so a
                            ' value SMath cannot parse fails there and lands in the Catch.
                            fOut(indexX) = Converter.CorrectExpressionString(fSTRING, GlobalParams.DecimalSymbolSystem, GlobalParams.DecimalSymbol, GlobalParams.ArgumentsSeparatorSystem, GlobalParams.ArgumentsSeparator)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1).ToString.Contains("*'") Then
                            ' Text containing *' is judged by the part before its first *'. InStr
                            ' is 1-based, so subtracting one gives that part's length. Example:
                            ' 5*'x gives InStr 2 and prefix 5, which is numeric, so the whole text
                            ' goes through the number conversion. Otherwise it is returned as a
                            ' quoted string.
                            If IsNumeric(valueOUT(rowLocal + 1, colLocal + 1).ToString.Substring(0, (InStr((valueOUT(rowLocal + 1, colLocal + 1).ToString), "*'") - 1))) = True Then
                                fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                                fSTRING = fSTRING.Replace(Chr(69) & Chr(45), "*10^-")
                                fSTRING = fSTRING.Replace(Chr(69) & Chr(43), "*10^")
                                fOut(indexX) = Converter.CorrectExpressionString(fSTRING, GlobalParams.DecimalSymbolSystem, GlobalParams.DecimalSymbol, GlobalParams.ArgumentsSeparatorSystem, GlobalParams.ArgumentsSeparator)
                            Else
                                fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                                fSTRING = fSTRING.Replace(Chr(34), ("″")) ' Replace speach marks with diferent version  – ″
                                ' An empty text becomes "0" instead of an empty string term.
                                If fSTRING = "" Then
                                    fSTRING = "0"
                                Else
                                    fSTRING = Chr(34) & fSTRING & Chr(34)
                                End If
                                fOut(indexX) = fSTRING
                            End If
                        Else
                            ' Any other value, such as plain text or a Boolean's True or False,
                            ' becomes a quoted string with the same quote replacement and
                            ' empty-to-"0" rule.
                            fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                            fSTRING = fSTRING.Replace(Chr(34), ("″")) ' Replace speach marks with diferent version  – ″
                            If fSTRING = "" Then
                                fSTRING = "0"
                            Else
                                fSTRING = Chr(34) & fSTRING & Chr(34)
                            End If
                            fOut(indexX) = fSTRING
                        End If
                    End If
                    indexX = indexX + 1
                End If
            Next

            Dim rslt As New List(Of Term)
            ' Each cell string is parsed into its own terms and appended, so the list holds the
            ' cells one after another in row-major order.
            For Each item In fOut
                rslt.AddRange(Converter.ToTerms(item))
            Next

            ' With more than one cell, the row count, the column count and a Mat function term
            ' with 2 + rows x cols arguments are appended. Together they form postfix
            ' mat(cells..., rows, cols). Example: for 2 x 3 the list holds six values, 2, 3, then
            ' Mat with 8 arguments. A single cell returns only its value.
            If indexX > 1 Then
                rslt.AddRange(Converter.ToTerms(intRelRowEnd.ToString))
                rslt.AddRange(Converter.ToTerms(intRelColumnEnd.ToString))
                rslt.Add(New Term(Functions.Mat, TermType.Function, 2 + ((intRelColumnEnd * intRelRowEnd))))
            End If

            If save = "yes" Then
                WB.Save()
            End If

            Return rslt

        Catch ex As Exception
            Dim rsltX As New List(Of Term)
            ' The exception text, stack trace included, is parsed into terms and returned as the
            ' result; it is not rethrown.
            rsltX.AddRange(Converter.ToTerms(ex.ToString))
            Return rsltX
        End Try

    End Function


    ''' <summary>
    ''' Combines excel_in and excel_out in one attach. It writes the prepared valueIN array at
    ''' cellIN, then reads rangeOUT, so output cells whose formulas depend on the input show the
    ''' updated results. ExpressionEvaluation parses the matrix string itself and passes quit ("no")
    ''' into save, so this path does not save.
    ''' </summary>
    Private Function excel_IO(connect As String, save As String, quit As String, fileName As String, sheetName As String, cellIN As String, valueIN As Object(,), rangeOUT As String) As List(Of Term)
        ' Checked before the Try, so a missing file raises an exception instead of a result.
        If System.IO.File.Exists(fileName) = False Then

            Throw New System.Exception("File doesn't exist" + fileName)

        End If

        '------------------
        ' EXCEL - input / output

        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))


        'Input
        Dim SelRangeIn As Microsoft.Office.Interop.Excel.Range


        'Output
        Dim intRelRowEnd As Integer
        Dim intRelColumnEnd As Integer
        Dim SelRangeOut As Microsoft.Office.Interop.Excel.Range


        Try
            ' Same attach sequence, wb_list tagging and sheet lookup as excel_in.
            Try
                ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
                If excelMain IsNot Nothing Then
                    EXCELmath = excelMain
                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If
                ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                    EXCELmath = GetObject(, "Excel.Application")
                    Dim WBndx As Long
                    WBndx = EXCELmath.Workbooks.Count
                    Do While WBndx >= 1
                        If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                            Exit Do
                        End If
                        WBndx = WBndx - 1
                    Loop
                    If WBndx <> 0 Then

                        WB = EXCELmath.Workbooks(fNameOld)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                        End If

                    Else
                        WB = EXCELmath.Workbooks.Open(fileName)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                        End If
                    End If
                Else
                    EXCELmath = New Microsoft.Office.Interop.Excel.Application
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Catch ex As Exception
                WB = Marshal.BindToMoniker(fileName)
                EXCELmath = WB.Parent
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End Try
            GlobalVariables.excelMain = EXCELmath

            If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If

            EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
            EXCELmath.Windows(WB.Name).Visible = True

            If WB Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' Sheet name as input
            Dim intSheet As Integer
            If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
                For Each objSheet In WB.Worksheets
                    If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        SheetToActivate = objSheet
                        GoTo SheetFound
                    End If
                Next
            Else
                If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                    SheetToActivate = WB.Worksheets(intSheet)
                    GoTo SheetFound
                End If
            End If
SheetFound:

            If SheetToActivate Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If



            'Define range


            SelRangeIn = SheetToActivate.Range(cellIN).Resize(valueIN.GetLength(0), valueIN.GetLength(1))

            ' The input is written before the output range is read, so the read sees the new
            ' entries.
            SelRangeIn.Formula = valueIN ' Make the entries

            ' Reading and conversion from here follow excel_out step for step: the 1-based Value
            ' array, error codes, number conversion and the postfix mat layout.
            SelRangeOut = SheetToActivate.Range(rangeOUT)

            ' ----------------------------------

            ' Define relative size of the range - output

            intRelColumnEnd = SelRangeOut.Columns.Count
            ' Shape of the output range only; the input range size comes from valueIN and need not
            ' match it.
            intRelRowEnd = SelRangeOut.Rows.Count
            Dim intVALUEtotal As Integer = intRelColumnEnd * intRelRowEnd


            'OUTPUT

            Dim valueOUT(intRelRowEnd, intRelColumnEnd)
            ' Output
            If intVALUEtotal > 1 Then
                valueOUT = SelRangeOut.Value
            Else
                ' A single output cell is placed at (1, 1) so the index arithmetic below matches
                ' the 1-based multi-cell array.
                valueOUT(1, 1) = SelRangeOut.Value
            End If


            Dim fSTRING As String = ""
            Dim fOut As String() = New String((intVALUEtotal - 1)) {}
            Dim indexX As Integer = 0

            For Each item In valueOUT

                If indexX < intVALUEtotal Then
                    Dim colLocal As Integer
                    Dim rowLocal As Integer
                    colLocal = indexX - (Fix(indexX / intRelColumnEnd) * intRelColumnEnd)
                    rowLocal = Fix(indexX / intRelColumnEnd)

                    Dim itemCell = (valueOUT(rowLocal + 1, colLocal + 1))  ' valueOUT have index 1

                    If itemCell = Nothing Then
                        fOut(indexX) = "0"
                    ElseIf valueOUT(rowLocal + 1, colLocal + 1).GetType = GetType(Int32) Then
                        If valueOUT(rowLocal + 1, colLocal + 1) = -2146826288 Then  '"#NULL!"
                            fOut(indexX) = Chr(34) & "#NULL!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826246 Then '"#N/A"
                            fOut(indexX) = Chr(34) & "#N/A" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826281 Then '"#DIV/0!"
                            fOut(indexX) = Chr(34) & "#DIV/0!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826273 Then  '"#VALUE!"
                            fOut(indexX) = Chr(34) & "#VALUE!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826265 Then   '"#REF!"
                            fOut(indexX) = Chr(34) & "#REF!" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826259 Then  '"#NAME?"
                            fOut(indexX) = Chr(34) & "#NAME?" & Chr(34)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1) = -2146826252 Then    '"#NUM!"
                            fOut(indexX) = Chr(34) & "#NUM!" & Chr(34)
                        Else
                            fOut(indexX) = Chr(34) & SelRangeOut.Cells(rowLocal + 1, colLocal + 1).Text & Chr(34)
                        End If

                    Else
                        If IsNumeric(valueOUT(rowLocal + 1, colLocal + 1).ToString) = True Then
                            fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                            fSTRING = fSTRING.Replace(Chr(69) & Chr(45), "*10^-")
                            fSTRING = fSTRING.Replace(Chr(69) & Chr(43), "*10^")
                            fOut(indexX) = Converter.CorrectExpressionString(fSTRING, GlobalParams.DecimalSymbolSystem, GlobalParams.DecimalSymbol, GlobalParams.ArgumentsSeparatorSystem, GlobalParams.ArgumentsSeparator)
                        ElseIf valueOUT(rowLocal + 1, colLocal + 1).ToString.Contains("*'") Then
                            If IsNumeric(valueOUT(rowLocal + 1, colLocal + 1).ToString.Substring(0, (InStr((valueOUT(rowLocal + 1, colLocal + 1).ToString), "*'") - 1))) = True Then
                                fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                                fSTRING = fSTRING.Replace(Chr(69) & Chr(45), "*10^-")
                                fSTRING = fSTRING.Replace(Chr(69) & Chr(43), "*10^")
                                fOut(indexX) = Converter.CorrectExpressionString(fSTRING, GlobalParams.DecimalSymbolSystem, GlobalParams.DecimalSymbol, GlobalParams.ArgumentsSeparatorSystem, GlobalParams.ArgumentsSeparator)
                            Else
                                fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                                fSTRING = fSTRING.Replace(Chr(34), ("″"))
                                If fSTRING = "" Then
                                    fSTRING = "0"
                                Else
                                    fSTRING = Chr(34) & fSTRING & Chr(34)
                                End If
                                fOut(indexX) = fSTRING
                            End If
                        Else
                            fSTRING = valueOUT(rowLocal + 1, colLocal + 1).ToString
                            fSTRING = fSTRING.Replace(Chr(34), ("″"))
                            If fSTRING = "" Then
                                fSTRING = "0"
                            Else
                                fSTRING = Chr(34) & fSTRING & Chr(34)
                            End If
                            fOut(indexX) = fSTRING
                        End If
                    End If
                    indexX = indexX + 1
                End If
            Next

            ' Cells are appended in row-major order, as in excel_out.
            Dim rslt As New List(Of Term)
            For Each item In fOut
                rslt.AddRange(Converter.ToTerms(item))
            Next

            ' More than one output cell ends the list with rows, columns and a Mat term of 2 +
            ' rows x cols arguments.
            If indexX > 1 Then
                rslt.AddRange(Converter.ToTerms(intRelRowEnd.ToString))
                rslt.AddRange(Converter.ToTerms(intRelColumnEnd.ToString))
                rslt.Add(New Term(Functions.Mat, TermType.Function, 2 + ((intRelColumnEnd * intRelRowEnd))))
            End If

            If save = "yes" Then
                WB.Save()
            End If

            Return rslt

        Catch ex As Exception
            Dim rsltX As New List(Of Term)
            ' Failures return the exception text as terms, as in excel_out.
            rsltX.AddRange(Converter.ToTerms(ex.ToString))
            Return rsltX
        End Try

    End Function

    ''' <summary>
    ''' Exports rangeOUT as a PNG at pathOUT on every call, with no change check. The range is
    ''' copied as a picture, pasted into a temporary chart object of the same size, and the chart is
    ''' exported and deleted. The method returns the quoted path, an empty string when the paste
    ''' fails, or the exception text; connect, save and quit are not read.
    ''' </summary>
    Private Function excel_img(connect As String, save As String, quit As String, fileName As String, sheetName As String, rangeOUT As String, pathOUT As String) As String
        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If


        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))


        Dim oChartObject As Microsoft.Office.Interop.Excel.ChartObject
        Try
            ' Same attach sequence and wb_list tagging as excel_in.
            Try
                ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
                If excelMain IsNot Nothing Then
                    EXCELmath = excelMain
                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If
                ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                    EXCELmath = GetObject(, "Excel.Application")
                    Dim WBndx As Long
                    WBndx = EXCELmath.Workbooks.Count
                    Do While WBndx >= 1
                        If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                            Exit Do
                        End If
                        WBndx = WBndx - 1
                    Loop
                    If WBndx <> 0 Then

                        WB = EXCELmath.Workbooks(fNameOld)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                        End If

                    Else
                        WB = EXCELmath.Workbooks.Open(fileName)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                        End If
                    End If
                Else
                    EXCELmath = New Microsoft.Office.Interop.Excel.Application
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Catch ex As Exception
                WB = Marshal.BindToMoniker(fileName)
                EXCELmath = WB.Parent
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End Try
            GlobalVariables.excelMain = EXCELmath

            ' The workbook is activated here and the sheet before the copy, since the picture is
            ' taken with its screen appearance.
            WB.Activate()
            EXCELmath.Windows(WB.Name).Visible = True

            If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If
            ' Alerts stay off for the rest of this call; ExpressionEvaluation turns them back on
            ' after the worker returns.
            EXCELmath.DisplayAlerts = False
            EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable


            If WB Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' Sheet name as input
            Dim intSheet As Integer
            If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
                For Each objSheet In WB.Worksheets
                    If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        SheetToActivate = objSheet
                        GoTo SheetFound
                    End If
                Next
            Else
                If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                    SheetToActivate = WB.Worksheets(intSheet)
                    GoTo SheetFound
                End If
            End If
SheetFound:

            If SheetToActivate Is Nothing Then
                Throw New System.Exception("File doesn't exist" + fileName)
            End If

            Dim SelRange As Microsoft.Office.Interop.Excel.Range
            SelRange = SheetToActivate.Range((rangeOUT))

            'cvt to image
            Dim counter As Integer
            counter = 0
            Dim imagecreated As Boolean = False

            ' Activating the target sheet first makes it the visible one when CopyPicture runs.
            SheetToActivate.Activate()

            ' CopyPicture is retried until it succeeds. Each failure adds one to counter, and the
            ' hundredth raises an ApplicationException that the outer Catch turns into the result
            ' text.
            Do While imagecreated = False AndAlso (counter <= 100)
                Try
                    SheetToActivate.Range((rangeOUT)).CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
                    imagecreated = True
                Catch ex As Exception
                    counter += 1
                End Try
                If counter = 100 Then
                    Throw New ApplicationException("Unable to copy the selected range")
                End If
            Loop

            With SheetToActivate.ChartObjects
                ' The chart object is placed over the range with the range's left, top, width and
                ' height in points, so the exported image has the range's size.
                oChartObject = .Add(SheetToActivate.Range((rangeOUT)).Left, SheetToActivate.Range((rangeOUT)).Top, SheetToActivate.Range((rangeOUT)).Width, SheetToActivate.Range((rangeOUT)).Height)
            End With
            Dim oGraph As Microsoft.Office.Interop.Excel.Chart
            oGraph = oChartObject.Chart
            Try
                ' Paste puts the copied picture into the empty chart.
                oGraph.Paste()
            Catch ex As Exception
                ' When the paste fails, the chart is still exported without the range picture and
                ' then deleted, and an empty string is returned instead of the path.
                oGraph.Export(pathOUT, "PNG")   'If chart is not available
                oChartObject.Delete()
                oGraph = Nothing
                oChartObject = Nothing
                Dim resultPathX As String = ""
                Return resultPathX
            End Try

            'No need to save the file
            oGraph.Export(pathOUT, "PNG")
            oChartObject.Delete()
            oGraph = Nothing
            oChartObject = Nothing

            Dim resultPath As String = ""
            ' The path comes back in quotes so the result term is an SMath string.
            resultPath = Chr(34) & pathOUT & Chr(34)

            Return resultPath

        Catch ex As Exception
            ' Removes the temporary chart if the failure came after it was added.
            If oChartObject IsNot Nothing Then oChartObject.Delete()

            Dim resultTemp As String = ex.ToString

            Return resultTemp

        End Try

    End Function


    ''' <summary>
    ''' Works like excel_img but skips the export when the range values are unchanged. A hash of the
    ''' range shape and values is compared with the one stored in pathOUT plus ".txt"; on a match
    ''' the quoted path is returned at once. A new hash is stored only after a successful export.
    ''' The attach and the sheet lookup run outside any Try, so their failures leave as exceptions.
    ''' </summary>
    Private Function excel_img_new(connect As String, save As String, quit As String, fileName As String, sheetName As String, rangeOUT As String, pathOUT As String) As String
        Dim hash_OLD As String = Nothing  'Does not exist
        Dim hash_NEW As String = Nothing
        Try
            ' A missing or unreadable record leaves hash_OLD as Nothing. Nothing never equals a
            ' computed hash, so the image is drawn.
            hash_OLD = (System.IO.File.ReadAllText(pathOUT & ".txt")) 'with hash
        Catch ex As Exception

        End Try

        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If

        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If
        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))

        ' Same attach sequence as excel_in but without an outer Try, so a failing BindToMoniker
        ' propagates to ExpressionEvaluation.
        Try
            ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
            If excelMain IsNot Nothing Then
                EXCELmath = excelMain
                WB = EXCELmath.Workbooks(fNameOld)
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                End If
            ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                EXCELmath = GetObject(, "Excel.Application")
                Dim WBndx As Long
                WBndx = EXCELmath.Workbooks.Count
                Do While WBndx >= 1
                    If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                        Exit Do
                    End If
                    WBndx = WBndx - 1
                Loop
                If WBndx <> 0 Then

                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If

                Else
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Else
                EXCELmath = New Microsoft.Office.Interop.Excel.Application
                WB = EXCELmath.Workbooks.Open(fileName)
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End If
        Catch ex As Exception
            WB = Marshal.BindToMoniker(fileName)
            EXCELmath = WB.Parent
            If wb_list.Contains(WB.Name) = False Then
                wb_list = wb_list & "*/\*" & WB.Name & "- opened"
            End If
        End Try
        GlobalVariables.excelMain = EXCELmath

        ' Activates the workbook and unhides its window before the visibility switch, as excel_img
        ' does.
        WB.Activate()
        EXCELmath.Windows(WB.Name).Visible = True

        If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
            GlobalVariables.excelMain.Visible = True
        ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
            GlobalVariables.excelMain.Visible = False
        End If

        EXCELmath.DisplayAlerts = False
        EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable


        If WB Is Nothing Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If

        Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' Sheet name as input
        Dim intSheet As Integer
        If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
            For Each objSheet In WB.Worksheets
                If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                    SheetToActivate = objSheet
                    GoTo SheetFound
                End If
            Next
        Else
            If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                SheetToActivate = WB.Worksheets(intSheet)
                GoTo SheetFound
            End If
        End If
SheetFound:

        If SheetToActivate Is Nothing Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If


        ' The sheet is activated before its values are read so that a later copy shows it.
        SheetToActivate.Activate()
        Dim SelRange As Microsoft.Office.Interop.Excel.Range
        SelRange = SheetToActivate.Range((rangeOUT))

        '------ create new hash

        Dim intRelColumnEnd = SelRange.Columns.Count
        Dim intRelRowEnd = SelRange.Rows.Count

        Dim intVALUEtotal As Integer = intRelColumnEnd * intRelRowEnd

        ' Values are read as in excel_out; a single cell ends up at (1, 1) of a 2 x 2 array.
        Dim valueOUT(intRelRowEnd, intRelColumnEnd)

        ' Output
        If intVALUEtotal > 1 Then
            valueOUT = SelRange.Value
        Else
            valueOUT(1, 1) = SelRange.Value
        End If

        Dim resultPathX As String = ""
        Dim indexX As Integer = 0

        Dim cellTopLeft As String

        cellTopLeft = Split(rangeOUT, ":")(0)
        Dim indR = SheetToActivate.Range((cellTopLeft)).Row
        Dim indC = SheetToActivate.Range((cellTopLeft)).Column


        Dim sBuilder As New System.Text.StringBuilder()

        sBuilder.Append("*/\*")
        sBuilder.Append(intRelColumnEnd.ToString)
        sBuilder.Append("*/\*")
        sBuilder.Append(intRelRowEnd.ToString)
        sBuilder.Append("*/\*")
        For Each item In valueOUT
            If item IsNot Nothing Then
                sBuilder.Append(item)
            End If
            sBuilder.Append("*/\*")
        Next


        ' The decimal text of String.GetHashCode on the joined input is what gets stored beside
        ' the image and compared on the next call.
        hash_NEW = sBuilder.ToString.GetHashCode.ToString


        ' On a match the file at pathOUT is returned without being redrawn, and it is not checked
        ' for existence.
        If hash_NEW = hash_OLD Then
            Return Chr(34) & pathOUT & Chr(34)
        End If


        ' Create an image
        Dim oChartObject As Microsoft.Office.Interop.Excel.ChartObject
        Try
            Dim counter As Integer
            counter = 0
            Dim imagecreated As Boolean = False

            ' The workbook and sheet are activated again right before the copy, as the picture is
            ' taken with the screen appearance.
            WB.Activate()
            SheetToActivate.Activate()

            ' Same retry rule as excel_img: at most 100 attempts, and the hundredth failure throws
            ' into the Catch below.
            Do While imagecreated = False AndAlso (counter <= 100)
                Try
                    SheetToActivate.Range((rangeOUT)).CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
                    imagecreated = True
                Catch ex As Exception
                    counter += 1
                End Try
                If counter = 100 Then
                    Throw New ApplicationException("Unable to copy the selected range")
                End If
            Loop

            With SheetToActivate.ChartObjects
                oChartObject = .Add(SheetToActivate.Range((rangeOUT)).Left, SheetToActivate.Range((rangeOUT)).Top, SheetToActivate.Range((rangeOUT)).Width, SheetToActivate.Range((rangeOUT)).Height)
            End With
            Dim oGraph As Microsoft.Office.Interop.Excel.Chart
            oGraph = oChartObject.Chart
            Try
                oGraph.Paste()
            Catch ex As Exception
                ' A failed paste returns the empty string before the hash is written, so the next
                ' call redraws.
                oGraph.Export(pathOUT, "PNG")   'If chart is not available
                oChartObject.Delete()
                oGraph = Nothing
                oChartObject = Nothing

                Return resultPathX
            End Try


            'No need to save the file
            oGraph.Export(pathOUT, "PNG")
            oChartObject.Delete()
            oGraph = Nothing
            oChartObject = Nothing


            ' Written only after the export succeeded. Any earlier failure leaves the old hash,
            ' which differs from the current values, so the next call redraws.
            System.IO.File.WriteAllText((pathOUT & ".txt"), hash_NEW)

            resultPathX = Chr(34) & pathOUT & Chr(34)

        Catch ex As Exception
            ' Removes the chart if it was added before the failure; the exception text becomes the
            ' result.
            If oChartObject IsNot Nothing Then oChartObject.Delete()

            resultPathX = ex.ToString

        End Try

        Return resultPathX

    End Function

    ''' <summary>
    ''' Uses the same change check and hash file as excel_img_new, but the picture comes from a
    ''' temporary sheet that shows the range with row numbers and column letters around it. That
    ''' sheet is built, copied as a picture, exported and deleted in one Try, and deleted on failure
    ''' too. The attach, sheet lookup and hashing run outside that Try, so their failures leave as
    ''' exceptions.
    ''' </summary>
    Private Function excel_img_hash(connect As String, save As String, quit As String, fileName As String, sheetName As String, rangeOUT As String, pathOUT As String) As String
        Dim hash_OLD As String = Nothing  'Does not exist
        Dim hash_NEW As String = Nothing
        Try
            hash_OLD = (System.IO.File.ReadAllText(pathOUT & ".txt")) 'with hash
        Catch ex As Exception

        End Try

        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If

        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If
        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))

        ' Same attach sequence as excel_in, without an outer Try.
        Try
            ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
            If excelMain IsNot Nothing Then
                EXCELmath = excelMain
                WB = EXCELmath.Workbooks(fNameOld)
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                End If
            ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                EXCELmath = GetObject(, "Excel.Application")
                Dim WBndx As Long
                WBndx = EXCELmath.Workbooks.Count
                Do While WBndx >= 1
                    If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                        Exit Do
                    End If
                    WBndx = WBndx - 1
                Loop
                If WBndx <> 0 Then

                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If

                Else
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Else
                EXCELmath = New Microsoft.Office.Interop.Excel.Application
                WB = EXCELmath.Workbooks.Open(fileName)
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End If
        Catch ex As Exception
            WB = Marshal.BindToMoniker(fileName)
            EXCELmath = WB.Parent
            If wb_list.Contains(WB.Name) = False Then
                wb_list = wb_list & "*/\*" & WB.Name & "- opened"
            End If
        End Try
        GlobalVariables.excelMain = EXCELmath

        WB.Activate()
        EXCELmath.Windows(WB.Name).Visible = True

        If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
            GlobalVariables.excelMain.Visible = True
        ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
            GlobalVariables.excelMain.Visible = False
        End If

        ' Turned off for this call so that deleting the temporary sheet later brings up no
        ' confirmation prompt; ExpressionEvaluation switches alerts back on afterwards.
        EXCELmath.DisplayAlerts = False
        EXCELmath.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable


        If WB Is Nothing Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If

        Dim SheetToActivate As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' Sheet name as input
        Dim intSheet As Integer
        If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
            For Each objSheet In WB.Worksheets
                If objSheet.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                    SheetToActivate = objSheet
                    GoTo SheetFound
                End If
            Next
        Else
            If Integer.TryParse(sheetName, intSheet) And intSheet > 0 And intSheet <= WB.Worksheets.Count Then
                SheetToActivate = WB.Worksheets(intSheet)
                GoTo SheetFound
            End If
        End If
SheetFound:

        If SheetToActivate Is Nothing Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If


        SheetToActivate.Activate()
        Dim SelRange As Microsoft.Office.Interop.Excel.Range
        SelRange = SheetToActivate.Range((rangeOUT))

        '------ create new hash

        Dim intRelColumnEnd = SelRange.Columns.Count
        Dim intRelRowEnd = SelRange.Rows.Count

        Dim intVALUEtotal As Integer = intRelColumnEnd * intRelRowEnd

        ' Shape, values and hash below are computed exactly as in excel_img_new, so both functions
        ' skip redrawing on the same values.
        Dim valueOUT(intRelRowEnd, intRelColumnEnd)

        ' Output
        If intVALUEtotal > 1 Then
            valueOUT = SelRange.Value
        Else
            valueOUT(1, 1) = SelRange.Value
        End If

        Dim resultPathX As String = ""
        Dim indexX As Integer = 0

        Dim cellTopLeft As String

        cellTopLeft = Split(rangeOUT, ":")(0)
        ' Row and column number of the range's top-left cell, taken from the part of rangeOUT
        ' before any colon, set the first labels drawn on the temporary sheet. Example: C5:E8
        ' gives row 5 and column 3.
        Dim indR = SheetToActivate.Range((cellTopLeft)).Row
        Dim indC = SheetToActivate.Range((cellTopLeft)).Column


        Dim sBuilder As New System.Text.StringBuilder()

        sBuilder.Append("*/\*")
        sBuilder.Append(intRelColumnEnd.ToString)
        sBuilder.Append("*/\*")
        sBuilder.Append(intRelRowEnd.ToString)
        sBuilder.Append("*/\*")
        For Each item In valueOUT
            If item IsNot Nothing Then
                sBuilder.Append(item)
            End If
            sBuilder.Append("*/\*")
        Next


        hash_NEW = sBuilder.ToString.GetHashCode.ToString


        If hash_NEW = hash_OLD Then
            Return Chr(34) & pathOUT & Chr(34)
        End If


        ' Read CMU table
        Dim SheetCMU As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Everything after the sheet is added sits inside this Try, so the Catch can delete the
        ' sheet when any later step fails.
        Try
            ' LAYOUT ---- Create Sheet ---------------- Move To New SHEET - START
            ' Worksheets.Add with no arguments inserts the new sheet before the active one and
            ' makes it active.
            SheetCMU = WB.Worksheets.Add
            'set range variables
            Dim rngToCopyCMU As Excel.Range = SheetCMU.Range("A1").Resize(intRelRowEnd + 1, intRelColumnEnd + 1)

            ' The header row and the header column each reach one cell past the range to hold the
            ' labels, with A1 as the shared corner.
            Dim rngFirstRowCMU As Excel.Range = SheetCMU.Range("A1").Resize(, intRelColumnEnd + 1)
            Dim rngFirstColumnCMU As Excel.Range = SheetCMU.Range("A1").Resize(intRelRowEnd + 1)

            'format cells
            rngFirstRowCMU.Font.Bold = True
            rngFirstColumnCMU.Font.Bold = True

            ' The labels are bold and centred both ways so they stand apart from the copied
            ' values.
            rngFirstRowCMU.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            rngFirstColumnCMU.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            rngFirstRowCMU.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            rngFirstColumnCMU.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter

            'copy and paste source ranges into target sheet
            SheetToActivate.Range((rangeOUT)).Copy(SheetCMU.Range("B2"))
            ' The copy to B2 also brings formulas whose relative references shift with the move.
            ' Copying again and pasting values and number formats replaces them with the source
            ' results, and pasting column widths keeps the layout.
            SheetToActivate.Range((rangeOUT)).Copy()
            SheetCMU.Range("B2").PasteSpecial(Excel.XlPasteType.xlPasteColumnWidths)
            SheetCMU.Range("B2").PasteSpecial(Excel.XlPasteType.xlPasteValuesAndNumberFormats)
            'format target sheet

            rngFirstColumnCMU.ColumnWidth = 6.57
            Dim COLNum(,) As Object
            indexX = 0
            ' One column of rows + 1 labels: index 0 is the corner, and index k shows source row
            ' indR + k - 1. Example: a range starting at row 5 labels its first data row "- 5 -".
            ReDim COLNum(0 To (intRelRowEnd), 0)
            For Each item In COLNum
                Dim LOCALINDK As Integer
                LOCALINDK = (indexX + indR - 1)
                If indexX = 0 Then
                    COLNum(indexX, 0) = "R\C"
                Else
                    COLNum(indexX, 0) = "- " & LOCALINDK.ToString & " -"
                End If
                indexX = indexX + 1
                LOCALINDK = 0
            Next
            ' Value2 takes the whole label array in one assignment, filling column A down from A1.
            SheetCMU.Range("A1").Resize(COLNum.GetLength(0), COLNum.GetLength(1)).Value2 = COLNum

            Dim RowNum(,) As Object
            indexX = 0
            ' One row of cols + 1 labels: index 0 is the corner, and index k names source column
            ' indC + k - 1 in letters.
            ReDim RowNum(0, 0 To (intRelColumnEnd))
            For Each item In RowNum
                Dim LOCALINDK As Integer
                LOCALINDK = (indexX + indC - 1)


                Dim dividend As Integer
                Dim columnName As String
                Dim modulo As Integer

                dividend = LOCALINDK
                columnName = String.Empty

                ' Converts a column number to letters in bijective base 26. Each step takes (n -
                ' 1) mod 26 as the next letter from the right and carries (n - modulo) \ 26.
                ' Example: 28 gives modulo 1, letter B, then 1 gives A, so AB.
                Do While dividend > 0
                    modulo = (dividend - 1) Mod 26
                    columnName = Chr(65 + modulo) & columnName
                    dividend = (dividend - modulo) \ 26
                Loop

                If indexX = 0 Then
                    RowNum(0, indexX) = "R\C"
                Else
                    RowNum(0, indexX) = "- " & columnName & " -"
                End If
                indexX = indexX + 1
                LOCALINDK = 0
                dividend = Nothing
                columnName = Nothing
                modulo = Nothing

            Next
            ' This write overlaps the column labels at A1; both arrays put R\C there.
            SheetCMU.Range("A1").Resize(RowNum.GetLength(0), RowNum.GetLength(1)).Value2 = RowNum

            ' LAYOUT ---- Create Sheet ---------------- Move To New SHEET - STOP


            Dim counter As Integer
            counter = 0
            Dim imagecreated As Boolean = False

            WB.Activate()
            ' The temporary sheet becomes the active one so the picture is taken from it.
            SheetCMU.Activate()

            Do While imagecreated = False AndAlso (counter <= 100)
                Try
                    ' The copied block runs from A1 over the labels and data, rows + 1 by cols + 1
                    ' cells.
                    SheetCMU.Range("A1").Resize((intRelRowEnd + 1), (intRelColumnEnd + 1)).CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
                    imagecreated = True
                Catch ex As Exception
                    counter += 1
                End Try
                If counter = 100 Then
                    Throw New ApplicationException("Unable to copy the selected range")
                End If
            Loop

            Dim oChartObject As Microsoft.Office.Interop.Excel.ChartObject
            With SheetCMU.ChartObjects
                ' The chart object covers the same block through rngToCopyCMU, so the image
                ' includes the labels.
                oChartObject = .Add(rngToCopyCMU.Left, rngToCopyCMU.Top, rngToCopyCMU.Width, rngToCopyCMU.Height)
            End With
            Dim oGraph As Microsoft.Office.Interop.Excel.Chart
            oGraph = oChartObject.Chart
            Try
                oGraph.Paste()
            Catch ex As Exception
                oGraph.Export(pathOUT, "PNG")   'If chart is not available
                oChartObject.Delete()
                oGraph = Nothing
                oChartObject = Nothing

                ' On a failed paste the temporary sheet is deleted as well, and the empty result
                ' leaves the old hash in place.
                SheetCMU.Delete()
                Return resultPathX
            End Try


            'No need to save the file
            oGraph.Export(pathOUT, "PNG")
            oChartObject.Delete()
            oGraph = Nothing
            oChartObject = Nothing


            ' Removing the temporary sheet restores the workbook's sheet list; the workbook itself
            ' is not saved here.
            SheetCMU.Delete()
            SheetCMU = Nothing

            rngToCopyCMU = Nothing
            rngFirstRowCMU = Nothing
            rngFirstColumnCMU = Nothing

            COLNum = Nothing
            RowNum = Nothing

            counter = 0
            imagecreated = False


            ' As in excel_img_new, the hash is written only after a successful export.
            System.IO.File.WriteAllText((pathOUT & ".txt"), hash_NEW)

            resultPathX = Chr(34) & pathOUT & Chr(34)

        Catch ex As Exception
            ' Deletes the temporary sheet if it had been added, so a failed run leaves no extra
            ' sheet behind.
            If SheetCMU IsNot Nothing Then SheetCMU.Delete()

            resultPathX = ex.ToString

        End Try

        Return resultPathX

    End Function

    ''' <summary>
    ''' Stores the visibility choice for later calls and applies it at once when an application is
    ''' already held. It returns "1" on success, or a quoted message when the input is not yes or no
    ''' or when no application is held. In that second case the choice is still stored, and the next
    ''' attach applies it.
    ''' </summary>
    Private Function excel_VISIBLE(isVisible As String) As String


        Try

            ' Any value other than yes or no is rejected before the shared setting changes.
            If isVisible = "yes" Or isVisible = "no" Then
            Else
                excel_VISIBLE = Chr(34) & "use yes/no as an input" & Chr(34)
                Exit Function
            End If
            ' Stored before the application check, so the choice holds even when Excel has not
            ' been reached yet.
            GlobalVariables.isVisible = isVisible

            ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
            If GlobalVariables.excelMain IsNot Nothing Then


                ' Visible is set only when it differs from the request.
                If isVisible = "yes" AndAlso GlobalVariables.excelMain.Visible = False Then
                    GlobalVariables.excelMain.Visible = True
                ElseIf isVisible = "no" AndAlso GlobalVariables.excelMain.Visible = True Then
                    GlobalVariables.excelMain.Visible = False
                End If
            Else
                ' The message is quoted so it shows as an SMath string.
                excel_VISIBLE = Chr(34) & "EXCEL process was not started or connected to yet" & Chr(34)
                Exit Function
            End If

            Dim resultTemp As String = "1"
            Return resultTemp

        Catch ex As Exception
            ' An exception comes back as quoted text, unlike the other workers, which return it
            ' unquoted.
            excel_VISIBLE = Chr(34) & ex.ToString & Chr(34)
        End Try

        Return excel_VISIBLE
    End Function

    ''' <summary>
    ''' Attaches to the workbook as the other workers do, then closes it without saving when close
    ''' is "yes" and quits Excel when quit is "yes". If the workbook was not open, the attach opens
    ''' it just to close it. Returns "1" or the exception text; connect and save are not read.
    ''' </summary>
    Private Function excel_QUIT(connect As String, save As String, close As String, quit As String, fileName As String) As String
        If System.IO.File.Exists(fileName) = False Then
            Throw New System.Exception("File doesn't exist" + fileName)
        End If

        Dim EXCELmath As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim fNameOld As String = (System.IO.Path.GetFileName(fileName))


        Try
            ' Same attach sequence and wb_list tagging as excel_in.
            Try
                ' If EXCEL application is open,take Excel applicaton INFO and WorkBook INFO
                If excelMain IsNot Nothing Then
                    EXCELmath = excelMain
                    WB = EXCELmath.Workbooks(fNameOld)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                    End If
                ElseIf (excelMain Is Nothing) And (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                    EXCELmath = GetObject(, "Excel.Application")
                    Dim WBndx As Long
                    WBndx = EXCELmath.Workbooks.Count
                    Do While WBndx >= 1
                        If EXCELmath.Workbooks.Item(WBndx).Name = fNameOld Then
                            Exit Do
                        End If
                        WBndx = WBndx - 1
                    Loop
                    If WBndx <> 0 Then

                        WB = EXCELmath.Workbooks(fNameOld)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- connected"
                        End If

                    Else
                        WB = EXCELmath.Workbooks.Open(fileName)
                        If wb_list.Contains(WB.Name) = False Then
                            wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                        End If
                    End If
                Else
                    EXCELmath = New Microsoft.Office.Interop.Excel.Application
                    WB = EXCELmath.Workbooks.Open(fileName)
                    If wb_list.Contains(WB.Name) = False Then
                        wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                    End If
                End If
            Catch ex As Exception
                WB = Marshal.BindToMoniker(fileName)
                EXCELmath = WB.Parent
                If wb_list.Contains(WB.Name) = False Then
                    wb_list = wb_list & "*/\*" & WB.Name & "- opened"
                End If
            End Try
            GlobalVariables.excelMain = EXCELmath

            If isVisible = "yes" AndAlso EXCELmath.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            ElseIf isVisible = "no" AndAlso EXCELmath.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If

            If close = "yes" Then
                ' Close(False) discards unsaved changes in this workbook.
                WB.Close(False)
                WB = Nothing
            End If


            ' Quitting also clears excelMain, so the next call finds a running instance or starts
            ' a new one.
            If quit = "yes" Then
                EXCELmath.Quit()
                EXCELmath = Nothing
                GlobalVariables.excelMain = Nothing
            End If


            excel_QUIT = "1"

        Catch ex As Exception

            excel_QUIT = ex.ToString

        End Try
    End Function

#Region "Public interface"
    ''' <summary>
    ''' Provides a list of assembly dependences (references in terminology
    ''' of Visual Studio) that are required by this plugin to work.
    ''' </summary>
    ''' <remarks>
    ''' This list is used to resolve assemblies needed by the plugin when the
    ''' SMath Studio assembly resolver is unable to do it, as for plugins 
    ''' contained in subfolders.
    ''' </remarks>
    Public ReadOnly Property Dependences As SMath.Manager.AssemblyInfo() Implements IPluginInfo.Dependences
        Get
            ' Nothing until Initialize has run.
            Return assemblyInfos
        End Get
    End Property

    ''' <summary>
    ''' Do initialization.
    ''' </summary>
    Public Sub Initialize() Implements IPluginInfo.Initialize
        ' These names and argument descriptions are what SMath offers in its function list. Each
        ' name, with its argument count, must match one branch of ExpressionEvaluation: excel_IN
        ' 5, excel_OUT 3, excel_IO 5, the three PNG functions 4, excel_VISIBLE 1 and excel_QUIT 3.
        termInfos = New SMath.Manager.TermInfo() _
            {
                New TermInfo(
                    "excel_IN",
                    TermType.Function,
                    "excel_IN(save? (yes/no) as string, filename, sheetname, Starting Input Cell e.i. A1, Input Value or Matrix)",
                    FunctionSections.Unknown, True),
                New TermInfo(
                    "excel_OUT",
                    TermType.Function,
                    "excel_OUT(filename, sheetname, Output Range e.i. A1:A1)",
                    FunctionSections.Unknown, True),
                New TermInfo(
                    "excel_IO",
                    TermType.Function,
                    "excel_IO(filename, sheetname, Input Cell e.i. A1, Input Value or Matrix, Output Range e.i. A1:A1)",
                    FunctionSections.Unknown, True),
                New TermInfo(
                    "excel_PNGv0",
                    TermType.Function,
                    "excel_PNGv0(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG)",
                    FunctionSections.Unknown, True),
                New TermInfo(
                    "excel_PNG",
                    TermType.Function,
                    "excel_PNG(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG)",
                    FunctionSections.Unknown, True),
                 New TermInfo(
                    "excel_PNGv2",
                    TermType.Function,
                    "excel_PNGv2(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG)",
                    FunctionSections.Unknown, True),
                New TermInfo(
                    "excel_VISIBLE",
                    TermType.Function,
                    "excel_VISIBLE(is visible? (yes/no) as string)",
                    FunctionSections.Unknown, True),
                 New TermInfo(
                                    "excel_QUIT",
                                    TermType.Function,
                                    "excel_QUIT(close wb? (yes/no) as string, quit? (yes/no) as string, filename)",
                                    FunctionSections.Unknown, True)
            }
        ' Declares the single host assembly this plugin depends on.
        assemblyInfos = New AssemblyInfo() _
          {
             New AssemblyInfo(
                "Smath Studio",
                New Version(0, 88),
                New Guid("a37cba83-b69c-4c71-9992-55ff666763bd")
                ) _
                }
    End Sub

    ''' <summary>
    ''' Provide informations about the commands installed by this plugin.
    ''' </summary>
    ''' <remarks>
    ''' This list is used to ask for the parsing of unknown terms.
    ''' </remarks>
    Public ReadOnly Property TermsHandled As SMath.Manager.TermInfo() Implements SMath.Manager.IPluginHandleEvaluation.TermsHandled
        Get
            Return termInfos
        End Get
    End Property
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of Dispose(disposing) even when disposing is False, so cleanup runs at most
    ''' once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Dim EXCELmath_Apps As Microsoft.Office.Interop.Excel.Application
                    ' If no application is held, EXCELmath_Apps is Nothing, the Workbooks access
                    ' throws, and the outer Catch skips all cleanup, leaving the shared state
                    ' unchanged.
                    EXCELmath_Apps = excelMain
                    Dim wb_list_TEMP As String
                    wb_list_TEMP = GlobalVariables.wb_list

                    Dim w As Excel.Workbook
                    Dim wbc As Excel.Workbooks
                    wbc = EXCELmath_Apps.Workbooks


                    ' Every workbook open in the held application is checked against wb_list, not
                    ' only those this plugin touched.
                    For Each w In wbc
                        Dim fNameOld As String = w.Name
                        ' A workbook that fails to save is left as it is, and the rest are still
                        ' saved.
                        Try
                            ' Tags from wb_list decide the action: a workbook tagged opened is
                            ' saved and closed, one tagged connected is saved and left open, and
                            ' any other open workbook is left alone.
                            If wb_list_TEMP.Contains(fNameOld & "- opened") = True Then
                                w.Close(True)
                            ElseIf wb_list_TEMP.Contains(fNameOld & "- connected") = True Then
                                w.Save()
                            End If
                        Catch ex As Exception
                        End Try
                    Next


                    ' Excel is left visible with alerts on and is not quit, so it stays running
                    ' for the user.
                    EXCELmath_Apps.Visible = True
                    EXCELmath_Apps.DisplayAlerts = True
                    EXCELmath_Apps = Nothing

                    w = Nothing
                    wbc = Nothing
                    wb_list_TEMP = Nothing

                    ' The shared state is reset, so a later plugin instance starts with no
                    ' application, an empty list and no visibility choice.
                    GlobalVariables.wb_list = ""
                    GlobalVariables.excelMain = Nothing
                    GlobalVariables.isVisible = Nothing
                Catch ex As Exception

                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "IPluginLowLevelEvaluation"

    ''' <summary>
    ''' Entry point for every evaluated function. It returns True with result set when root is a
    ''' registered name with the expected argument count, otherwise False so SMath handles the term
    ''' itself. Each argument is evaluated with Decision.Preprocessing and read back as its standard
    ''' string before being handed to a worker.
    ''' </summary>
    Function ExpressionEvaluation(root As Term, args As Term()(), ByRef store As SMath.Math.Store, ByRef result() As Term) As Boolean Implements SMath.Math.IPluginLowLevelEvaluation.ExpressionEvaluation
        If root.Type <> TermType.Function Then
            'This plugin does not manage this kind of expression.
            Return False
        End If

        Dim saveY As String
        Dim save As String
        Dim quit As String
        Dim fileName As String
        Dim sheetName As String
        Dim cellIN As String
        Dim valueIN As Object(,)
        Dim valueINtemp As String
        Dim rangeOut As String
        Dim close As String
        Dim pathOUT As String


        If root.Type = TermType.Function And root.Text = "excel_IN" And root.ChildCount = 5 Then
            ' excel_IN calls excel_in; close and save fill its connect and quit positions, which
            ' excel_in does not read.
            close = "no"

            args(0) = Decision.Preprocessing(args(0), store)
            saveY = Converter.ToStringStandard(args(0))
            ' Quotes are removed so the yes argument compares equal to yes inside excel_in.
            saveY = saveY.Replace((Chr(34)), (""))
            save = "yes"

            args(1) = Decision.Preprocessing(args(1), store)
            fileName = Converter.ToStringStandard(args(1))
            fileName = fileName.Replace((Chr(34)), (""))
            ' Forward slashes become backslashes before the path rules below, so C:/a.xlsx is
            ' tested as C:\a.xlsx.
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            ' A path containing a drive separator, or a share path starting with "\\", is used as
            ' given. Anything else is taken relative to the folder of the worksheet file and must
            ' exist there.
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                ' A relative name is joined to the folder of the current SMath file. When
                ' store.FileName is not an existing file, the last branch rejects relative names.
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(2) = Decision.Preprocessing(args(2), store)
            ' Quotes are kept: excel_in treats a quoted value as a sheet name and anything else as
            ' a 1-based index.
            sheetName = Converter.ToStringStandard(args(2))

            args(3) = Decision.Preprocessing(args(3), store)
            cellIN = Converter.ToStringStandard(args(3))
            ' The cell address is unquoted, so "B2" reaches Range as B2.
            cellIN = cellIN.Replace((Chr(34)), (""))

            args(4) = Decision.Preprocessing(args(4), store)
            ' The raw standard string, in its mat(...) form for a matrix, is parsed by excel_in.
            valueINtemp = Converter.ToStringStandard(args(4))

            ' Positional: saveY reaches the save parameter of excel_in, so the first worksheet
            ' argument decides whether the workbook is saved.
            result = {New Term(excel_in(close, saveY, save, fileName, sheetName, cellIN, valueINtemp), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                ' Alerts are switched back on after every worker, undoing the DisplayAlerts =
                ' False set by the image workers.
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        ElseIf root.Text = "excel_OUT" And root.ChildCount = 3 Then
            ' excel_OUT uses the same path rules as excel_IN, and the sheet name again keeps its
            ' quotes.
            quit = "no"
            close = "no"
            save = "yes"

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOut = Converter.ToStringStandard(args(2))
            rangeOut = rangeOut.Replace((Chr(34)), (""))

            Dim myTermsX As New List(Of Term)
            ' The flags reach excel_out in the order connect, save, quit, so its save parameter
            ' receives close, which is "no".
            myTermsX = excel_out(quit, close, save, fileName, sheetName, rangeOut)

            ' The terms from excel_out are evaluated once more, so the postfix value or mat
            ' expression becomes the result.
            result = Decision.Preprocessing((myTermsX.ToArray), store)

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        ElseIf root.Type = TermType.Function And root.Text = "excel_IO" And root.ChildCount = 5 Then
            ' excel_IO builds the input array here with the same parsing rules as excel_in, then
            ' passes it with the output range to excel_IO.
            save = "yes"
            quit = "no"
            close = "no"


            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            cellIN = Converter.ToStringStandard(args(2))
            cellIN = cellIN.Replace((Chr(34)), (""))

            args(3) = Decision.Preprocessing(args(3), store)
            valueINtemp = Converter.ToStringStandard(args(3))

            'Input string processing
            Dim IsMatrix As Boolean
            ' Same mat(...) trimming, trailing shape fields and text rules as excel_in, producing
            ' valueIN directly.
            If valueINtemp.StartsWith("mat(") And valueINtemp.EndsWith(")") Then
                IsMatrix = True
                valueINtemp = valueINtemp.TrimEnd(({Chr(34), Chr(41), Chr(40)})) 'Chr(34)=", Chr(41)=), Chr(40)=(

                valueINtemp = valueINtemp.Remove(0, 4)
            Else
                IsMatrix = False
            End If
            '--------------------------------

            'Input array processing
            Dim valueIN_array As String()
            If IsMatrix Then
                valueIN_array = Split(valueINtemp, ",")
            Else
                valueIN_array = Split(valueINtemp, "#!*random@stuff,.34")
            End If

            If IsMatrix Then
                Dim intVALUEcol As Integer
                Dim intVALUEr As Integer
                Dim cellINhLocal As Integer
                Dim cellINvLocal As Integer

                ' As in excel_in, a non-numeric shape field makes Integer.Parse throw out of
                ' ExpressionEvaluation.
                intVALUEcol = Integer.Parse(valueIN_array(valueIN_array.Length - 1))
                intVALUEr = Integer.Parse(valueIN_array(valueIN_array.Length - 2))

                ReDim valueIN(intVALUEr - 1, intVALUEcol - 1)


                Dim i As Integer
                Dim item As String
                Dim doubleValue As Double
                i = 0
                For Each item In valueIN_array
                    If i < (valueIN_array.Length - 2) Then
                        cellINhLocal = i - (Fix(i / intVALUEcol) * intVALUEcol)
                        cellINvLocal = Fix(i / intVALUEcol)
                        If Double.TryParse(valueIN_array(i), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, doubleValue) Then ' Check if value  is a double
                            valueIN(cellINvLocal, cellINhLocal) = doubleValue
                        Else
                            If valueIN_array(i).StartsWith(Chr(34)) Then
                                valueIN(cellINvLocal, cellINhLocal) = valueIN_array(i).Replace(Chr(34), "")
                            ElseIf valueIN_array(i).Contains("*'") Then
                                valueIN(cellINvLocal, cellINhLocal) = valueIN_array(i).Replace((Chr(34)), ("''")).Replace(("{"), ("")).Replace(("}"), (""))
                            Else
                                valueIN(cellINvLocal, cellINhLocal) = "=" + valueIN_array(i).Replace((Chr(34)), ("''")).Replace(("{"), ("(")).Replace(("}"), (")"))
                            End If
                        End If
                        i = i + 1
                    End If
                Next
            Else
                ReDim valueIN(0, 0)
                Dim value As Double
                If Double.TryParse(valueIN_array(0), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, value) Then ' Check if value  is a double
                    valueIN(0, 0) = value
                Else
                    If valueIN_array(0).StartsWith(Chr(34)) Then
                        valueIN(0, 0) = valueIN_array(0).Replace(Chr(34), "")
                    ElseIf valueIN_array(0).Contains("*'") Then
                        valueIN(0, 0) = valueIN_array(0).Replace((Chr(34)), ("''")).Replace(("{"), ("")).Replace(("}"), (""))
                    Else
                        valueIN(0, 0) = "=" + valueIN_array(0).Replace((Chr(34)), ("''")).Replace(("{"), ("(")).Replace(("}"), (")"))
                    End If
                End If
            End If
            '--------------------------------------------------------------------------

            args(4) = Decision.Preprocessing(args(4), store)
            rangeOut = Converter.ToStringStandard(args(4))
            rangeOut = rangeOut.Replace((Chr(34)), (""))

            Dim myTermsX As New List(Of Term)
            ' excel_IO receives save, quit and close as connect, save and quit, so its save
            ' parameter gets "no".
            myTermsX = excel_IO(save, quit, close, fileName, sheetName, cellIN, valueIN, rangeOut)

            result = Decision.Preprocessing((myTermsX.ToArray), store)

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        ElseIf root.Type = TermType.Function And root.Text = "excel_PNG" And root.ChildCount = 4 Then
            ' excel_PNG calls excel_img_new, the version with the hash check; it does not read the
            ' flags set here.
            save = "no"
            quit = "no"
            close = "yes"

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOut = Converter.ToStringStandard(args(2))
            rangeOut = rangeOut.Replace((Chr(34)), (""))

            args(3) = Decision.Preprocessing(args(3), store)
            pathOUT = Converter.ToStringStandard(args(3))
            ' The output path is unquoted and normalised to backslashes, like the workbook path.
            pathOUT = pathOUT.Replace((Chr(34)), ("")).Replace("/", "\")
            'Can use path local, in case another path is used.
            '/ can't be used as path
            If pathOUT.Contains(Chr(58) & Chr(92)) Or pathOUT.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                pathOUT = pathOUT
            ElseIf pathOUT.Contains(Chr(58) & Chr(47)) Then '':/"
                pathOUT = pathOUT
            ElseIf System.IO.File.Exists(store.FileName) Then
                ' A relative PNG path is joined to the worksheet folder without an existence
                ' check, since the image may not exist yet.
                pathOUT = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & pathOUT
            Else
                Throw New System.Exception("Specify the path to PNG - save SMath workbook? " & pathOUT)

            End If

            ' The worker's string, either the quoted path, an empty string or exception text,
            ' becomes a single operand term.
            result = {New Term(excel_img_new(save, quit, close, fileName, sheetName, rangeOut, pathOUT), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        ElseIf root.Type = TermType.Function And root.Text = "excel_PNGv0" And root.ChildCount = 4 Then
            ' excel_PNGv0 calls excel_img, which exports on every call without the hash check.
            save = "no"
            quit = "no"
            close = "yes"

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOut = Converter.ToStringStandard(args(2))
            rangeOut = rangeOut.Replace((Chr(34)), (""))

            args(3) = Decision.Preprocessing(args(3), store)
            pathOUT = Converter.ToStringStandard(args(3))
            pathOUT = pathOUT.Replace((Chr(34)), ("")).Replace("/", "\")
            'Can use path local, in case another path is used.
            '/ can't be used as path
            If pathOUT.Contains(Chr(58) & Chr(92)) Or pathOUT.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                pathOUT = pathOUT
            ElseIf pathOUT.Contains(Chr(58) & Chr(47)) Then '':/"
                pathOUT = pathOUT
            ElseIf System.IO.File.Exists(store.FileName) Then
                pathOUT = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & pathOUT
            Else
                Throw New System.Exception("Specify the path to PNG - save SMath workbook? " & pathOUT)

            End If

            ' The result is wrapped as one operand term, as for excel_PNG.
            result = {New Term(excel_img(save, quit, close, fileName, sheetName, rangeOut, pathOUT), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        ElseIf root.Type = TermType.Function And root.Text = "excel_PNGv2" And root.ChildCount = 4 Then
            ' excel_PNGv2 calls excel_img_hash, which adds row and column labels around the
            ' picture.
            save = "no"
            quit = "no"
            close = "yes"

            args(0) = Decision.Preprocessing(args(0), store)
            fileName = Converter.ToStringStandard(args(0))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            args(1) = Decision.Preprocessing(args(1), store)
            sheetName = Converter.ToStringStandard(args(1))

            args(2) = Decision.Preprocessing(args(2), store)
            rangeOut = Converter.ToStringStandard(args(2))
            rangeOut = rangeOut.Replace((Chr(34)), (""))

            args(3) = Decision.Preprocessing(args(3), store)
            pathOUT = Converter.ToStringStandard(args(3))
            pathOUT = pathOUT.Replace((Chr(34)), ("")).Replace("/", "\")
            'Can use path local, in case another path is used.
            '/ can't be used as path
            If pathOUT.Contains(Chr(58) & Chr(92)) Or pathOUT.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                pathOUT = pathOUT
            ElseIf pathOUT.Contains(Chr(58) & Chr(47)) Then '':/"
                pathOUT = pathOUT
            ElseIf System.IO.File.Exists(store.FileName) Then
                pathOUT = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & pathOUT
            Else
                Throw New System.Exception("Specify the path to PNG - save SMath workbook? " & pathOUT)

            End If

            ' The returned string becomes one operand term.
            result = {New Term(excel_img_hash(save, quit, close, fileName, sheetName, rangeOut, pathOUT), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True


        ElseIf root.Type = TermType.Function And root.Text = "excel_VISIBLE" And root.ChildCount = 1 Then

            args(0) = Decision.Preprocessing(args(0), store)
            Dim isVisibleY As String = Converter.ToStringStandard(args(0))
            ' excel_VISIBLE takes yes or no, unquoted here before the check in excel_VISIBLE.
            isVisibleY = isVisibleY.Replace((Chr(34)), (""))

            result = {New Term(excel_VISIBLE(isVisibleY), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True
        ElseIf root.Type = TermType.Function And root.Text = "excel_QUIT" And root.ChildCount = 3 Then
            ' save and quit fill the connect and save positions of excel_QUIT, which it does not
            ' read. The close and quit arguments from the worksheet land in its close and quit
            ' parameters.
            save = "yes"
            quit = "no"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim closeY As String = Converter.ToStringStandard(args(0))
            closeY = closeY.Replace((Chr(34)), (""))

            args(1) = Decision.Preprocessing(args(1), store)
            Dim quitY As String = Converter.ToStringStandard(args(1))
            quitY = quitY.Replace((Chr(34)), (""))

            args(2) = Decision.Preprocessing(args(2), store)
            fileName = Converter.ToStringStandard(args(2))
            fileName = fileName.Replace((Chr(34)), (""))
            fileName = fileName.Replace("/", "\")

            Dim fFileNameLocalX As String = store.FileName
            If fileName.Contains(Chr(58) & Chr(92)) Or fileName.StartsWith(Chr(92) & Chr(92)) Then '':\" or "\\"
                fileName = fileName
            ElseIf fileName.Contains(Chr(58) & Chr(47)) Then '':/"
                fileName = fileName
            ElseIf System.IO.File.Exists(store.FileName) Then
                fileName = System.IO.Path.GetDirectoryName(fFileNameLocalX) & "\" & fileName

                If System.IO.File.Exists(fileName) = False Then
                    Throw New System.Exception("File doesn't exist - " & fileName)

                End If
            Else
                Throw New System.Exception("File doesn't exist - save SMath workbook? " & fileName)

            End If

            ' The worker's "1" or exception text becomes a single operand term.
            result = {New Term(excel_QUIT(save, quit, closeY, quitY, fileName), TermType.Operand, 0)}

            If GlobalVariables.excelMain IsNot Nothing Then
                GlobalVariables.excelMain.DisplayAlerts = True
            End If

            Return True

        End If

        ' Reached for any other function name or argument count; returning False lets SMath
        ' evaluate the term by other means.
        If GlobalVariables.excelMain IsNot Nothing Then
            GlobalVariables.excelMain.DisplayAlerts = True
        End If
        Return False

    End Function


#End Region

End Class
