' Stand-in for Excel (Microsoft.Office.Interop.Excel): Excel and COM can't be had here. These are
' ranges of cells over ClosedXML, and charts that picture them, drawn with System.Drawing. Only the
' members that the plug-in calls are here.

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        Private ReadOnly worksheet As Worksheet
        Private ReadOnly area As IXLRange
        ' What Count counts: the cells, or for Rows and Columns the rows or the columns.
        Private ReadOnly countOf As String

        Friend Sub New(worksheet As Worksheet, area As IXLRange, Optional countOf As String = "cells")
            Me.worksheet = worksheet
            Me.area = area
            Me.countOf = countOf
        End Sub

        Private ReadOnly Property Application As Application
            Get
                Return worksheet.Workbook.Parent
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return area.RangeAddress.FirstAddress.RowNumber
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return area.RangeAddress.FirstAddress.ColumnNumber
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(worksheet, area, "rows")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(worksheet, area, "columns")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If countOf = "rows" Then Return area.RowCount()
                If countOf = "columns" Then Return area.ColumnCount()
                Return area.RowCount() * area.ColumnCount()
            End Get
        End Property

        ''' <summary>The one cell at this row and column, counted from 1 within the range.</summary>
        Public ReadOnly Property Cells(RowIndex As Integer, ColumnIndex As Integer) As Range
            Get
                Return New Range(worksheet, area.Cell(RowIndex, ColumnIndex).AsRange())
            End Get
        End Property

        ''' <summary>The top-left cell's shown text.</summary>
        Public ReadOnly Property Text As Object
            Get
                Return area.FirstCell().GetFormattedString()
            End Get
        End Property

        ''' <summary>The same top-left cell spanning the given size; an omitted size stays as it is.</summary>
        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim rowCount = If(RowSize Is Nothing, area.RowCount(), CInt(RowSize))
            Dim columnCount = If(ColumnSize Is Nothing, area.ColumnCount(), CInt(ColumnSize))
            Return New Range(worksheet, worksheet.Sheet.Range(Row, Column, Row + rowCount - 1, Column + columnCount - 1))
        End Function

        ''' <summary>One cell's bare value, or a 1-based rows x cols array of them.</summary>
        Public ReadOnly Property Value As Object
            Get
                If Count = 1 Then Return ComValue(area.FirstCell().Value)
                Dim values = Array.CreateInstance(GetType(Object), {area.RowCount(), area.ColumnCount()}, {1, 1})
                For r = 1 To area.RowCount()
                    For c = 1 To area.ColumnCount()
                        values.SetValue(ComValue(area.Cell(r, c).Value), r, c)
                    Next
                Next
                Return values
            End Get
        End Property

        ' Numbers as Double, text as String, empty as Nothing, errors as Excel's COM error codes.
        Private Shared Function ComValue(value As XLCellValue) As Object
            Select Case value.Type
                Case XLDataType.Blank
                    Return Nothing
                Case XLDataType.Boolean
                    Return value.GetBoolean()
                Case XLDataType.Number
                    Return value.GetNumber()
                Case XLDataType.Text
                    Return value.GetText()
                Case XLDataType.Error
                    Select Case value.GetError()
                        Case XLError.NullValue : Return -2146826288
                        Case XLError.DivisionByZero : Return -2146826281
                        Case XLError.IncompatibleValue : Return -2146826273
                        Case XLError.CellReference : Return -2146826265
                        Case XLError.NameNotRecognized : Return -2146826259
                        Case XLError.NumberInvalid : Return -2146826252
                        Case Else : Return -2146826246
                    End Select
                Case Else
                    Return Date.FromOADate(value.GetUnifiedNumber())
            End Select
        End Function

        ''' <summary>Writes an array from the top-left cell: text starting with "=" as a formula, numbers as numbers, other text as text.</summary>
        Public WriteOnly Property Formula As Object
            Set(values As Object)
                Dim array = CType(values, Array)
                For r = 0 To array.GetLength(0) - 1
                    For c = 0 To array.GetLength(1) - 1
                        Dim item = array.GetValue(r + array.GetLowerBound(0), c + array.GetLowerBound(1))
                        Dim cell = worksheet.Sheet.Cell(Row + r, Column + c)
                        If TypeOf item Is String AndAlso CStr(item).StartsWith("=") Then
                            cell.FormulaA1 = CStr(item)
                        Else
                            cell.Value = XLCellValue.FromObject(item)
                        End If
                    Next
                Next
            End Set
        End Property

        Public WriteOnly Property Value2 As Object
            Set(values As Object)
                Formula = values
            End Set
        End Property

        ''' <summary>In points, from the widths of the columns to the left.</summary>
        Public ReadOnly Property Left As Double
            Get
                Return Enumerable.Range(1, Column - 1).Sum(Function(c) ColumnPoints(worksheet.Sheet, c))
            End Get
        End Property

        ''' <summary>In points, from the heights of the rows above.</summary>
        Public ReadOnly Property Top As Double
            Get
                Return Enumerable.Range(1, Row - 1).Sum(Function(r) worksheet.Sheet.Row(r).Height)
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return Enumerable.Range(Column, area.ColumnCount()).Sum(Function(c) ColumnPoints(worksheet.Sheet, c))
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Enumerable.Range(Row, area.RowCount()).Sum(Function(r) worksheet.Sheet.Row(r).Height)
            End Get
        End Property

        ' A width in characters is shown as 7 pixels a character and 5 of padding; a pixel is 0.75 points.
        Friend Shared Function ColumnPoints(sheet As IXLWorksheet, column As Integer) As Double
            Return Math.Truncate(sheet.Column(column).Width * 7 + 5) * 0.75
        End Function

        Public ReadOnly Property Font As Font
            Get
                Return New Font(area)
            End Get
        End Property

        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                area.Style.Alignment.Horizontal = If(CInt(value) = XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.General)
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As Object
            Set(value As Object)
                area.Style.Alignment.Vertical = If(CInt(value) = XlVAlign.xlVAlignCenter, XLAlignmentVerticalValues.Center, XLAlignmentVerticalValues.Bottom)
            End Set
        End Property

        Public WriteOnly Property ColumnWidth As Object
            Set(value As Object)
                For c = Column To Column + area.ColumnCount() - 1
                    worksheet.Sheet.Column(c).Width = CDbl(value)
                Next
            End Set
        End Property

        ''' <summary>Copies the cells to Destination, or with none keeps them for PasteSpecial.</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If Destination Is Nothing Then
                Application.Clipboard = Me
            Else
                CType(Destination, Range).area.FirstCell().CopyFrom(area)
            End If
            Return True
        End Function

        ''' <summary>Pastes from the copied cells, from this range's top-left cell on.</summary>
        Public Function PasteSpecial(Paste As XlPasteType) As Object
            Dim source = CType(Application.Clipboard, Range)
            For c = 0 To source.area.ColumnCount() - 1
                If Paste = XlPasteType.xlPasteColumnWidths Then
                    worksheet.Sheet.Column(Column + c).Width = source.worksheet.Sheet.Column(source.Column + c).Width
                    Continue For
                End If
                For r = 0 To source.area.RowCount() - 1
                    Dim from = source.worksheet.Sheet.Cell(source.Row + r, source.Column + c)
                    Dim target = worksheet.Sheet.Cell(Row + r, Column + c)
                    target.Value = from.Value
                    target.Style.NumberFormat = from.Style.NumberFormat
                Next
            Next
            Return True
        End Function

        ''' <summary>Puts a picture of the cells, their shown text and sizes, on the clipboard.</summary>
        Public Function CopyPicture(Appearance As XlPictureAppearance, Format As XlCopyPictureFormat) As Object
            Application.Clipboard = New Picture(area)
            Return True
        End Function
    End Class

    Public Class Font
        Private ReadOnly cells As IXLRange

        Friend Sub New(cells As IXLRange)
            Me.cells = cells
        End Sub

        Public WriteOnly Property Bold As Boolean
            Set(value As Boolean)
                cells.Style.Font.Bold = value
            End Set
        End Property
    End Class

    ''' <summary>A range's shown text with its column widths and row heights in points.</summary>
    Friend Class Picture
        Friend ReadOnly Texts As String(,)
        Friend ReadOnly Widths As Double()
        Friend ReadOnly Heights As Double()

        Friend Sub New(cells As IXLRange)
            Dim first = cells.RangeAddress.FirstAddress
            ReDim Texts(cells.RowCount() - 1, cells.ColumnCount() - 1)
            For r = 0 To cells.RowCount() - 1
                For c = 0 To cells.ColumnCount() - 1
                    Texts(r, c) = cells.Cell(r + 1, c + 1).GetFormattedString()
                Next
            Next
            Widths = Enumerable.Range(first.ColumnNumber, cells.ColumnCount()).Select(Function(c) Range.ColumnPoints(cells.Worksheet, c)).ToArray()
            Heights = Enumerable.Range(first.RowNumber, cells.RowCount()).Select(Function(r) cells.Worksheet.Row(r).Height).ToArray()
        End Sub
    End Class

    Public Class ChartObjects
        Private ReadOnly application As Application

        Friend Sub New(application As Application)
            Me.application = application
        End Sub

        ''' <summary>A new chart of this size, in points; where it stands changes nothing in its export.</summary>
        Public Function Add(Left As Double, Top As Double, Width As Double, Height As Double) As ChartObject
            Return New ChartObject(New Chart(application, Width, Height))
        End Function
    End Class

    Public Class ChartObject
        Public ReadOnly Property Chart As Chart

        Friend Sub New(chart As Chart)
            Me.Chart = chart
        End Sub

        ''' <summary>A chart lives only in this object (ClosedXML writes no charts), so nothing else holds it.</summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class Chart
        Private ReadOnly application As Application
        Private ReadOnly width As Double
        Private ReadOnly height As Double
        Private picture As Picture

        Friend Sub New(application As Application, width As Double, height As Double)
            Me.application = application
            Me.width = width
            Me.height = height
        End Sub

        ''' <summary>Puts the clipboard's picture in the chart; throws when the clipboard holds none.</summary>
        Public Sub Paste()
            If TypeOf application.Clipboard IsNot Picture Then Throw New InvalidOperationException("The clipboard holds no picture")
            picture = CType(application.Clipboard, Picture)
        End Sub

        ''' <summary>Writes the chart as a PNG at 96 dots an inch: the pasted cells as a grid with their text, or blank.</summary>
        Public Function Export(Filename As String, Optional FilterName As Object = Nothing) As Boolean
            Const Scale = 96 / 72
            Using image As New Drawing.Bitmap(Math.Max(1, CInt(width * Scale)), Math.Max(1, CInt(height * Scale)))
                Using graphics = Drawing.Graphics.FromImage(image), font As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 8)
                    graphics.Clear(Drawing.Color.White)
                    If picture IsNot Nothing Then
                        Dim y = 0.0
                        For r = 0 To picture.Heights.Length - 1
                            Dim x = 0.0
                            For c = 0 To picture.Widths.Length - 1
                                Dim cell As New Drawing.RectangleF(CSng(x * Scale), CSng(y * Scale), CSng(picture.Widths(c) * Scale), CSng(picture.Heights(r) * Scale))
                                graphics.DrawRectangle(Drawing.Pens.Silver, cell.X, cell.Y, cell.Width, cell.Height)
                                graphics.DrawString(picture.Texts(r, c), font, Drawing.Brushes.Black, cell)
                                x += picture.Widths(c)
                            Next
                            y += picture.Heights(r)
                        Next
                    End If
                End Using
                ' Through a FileStream, which MONO_IOMAP maps.
                Using file As New IO.FileStream(Filename, IO.FileMode.Create, IO.FileAccess.Write)
                    image.Save(file, Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using
            Return True
        End Function
    End Class

End Namespace
