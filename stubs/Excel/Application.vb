' Stand-in for Excel (Microsoft.Office.Interop.Excel): Excel and COM can't be had here. This is the
' application and its workbooks and sheets, doing the work on real .xlsx files through ClosedXML.
' Only the members that the plug-in calls are here.

Namespace Microsoft.Office.Core

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityForceDisable = 3
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlPictureAppearance
        xlScreen = 1
    End Enum

    Public Enum XlCopyPictureFormat
        xlPicture = -4147
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum

    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlPasteType
        xlPasteColumnWidths = 8
        xlPasteValuesAndNumberFormats = 12
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As Workbooks
        Public Property Visible As Boolean = False
        Public Property DisplayAlerts As Boolean = True
        Public Property AutomationSecurity As Core.MsoAutomationSecurity

        ''' <summary>The instances started and not quit, oldest first: COM's running object table.</summary>
        Friend Shared ReadOnly Running As New List(Of Application)

        ''' <summary>What Range.Copy or Range.CopyPicture left: a Range or a Picture.</summary>
        Friend Clipboard As Object

        Public Sub New()
            Workbooks = New Workbooks(Me)
            Running.Add(Me)
        End Sub

        ''' <summary>The window of the open workbook with this name.</summary>
        Public Function Windows(index As Object) As Window
            Return Workbooks(index).Window
        End Function

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Quit()
            For Each book As Workbook In Workbooks
                book.Close(False)
            Next
            Running.Remove(Me)
        End Sub
    End Class

    Public Class Window
        Public Property Visible As Boolean
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly application As Application
        Friend ReadOnly Books As New List(Of Workbook)

        Friend Sub New(application As Application)
            Me.application = application
        End Sub

        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook(application, Filename)
            Books.Add(book)
            Return book
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Books.Count
            End Get
        End Property

        ''' <summary>By name or 1-based index; throws when no such workbook is open.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim found = Books.Find(Function(book) String.Equals(book.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No open workbook is named " & CStr(Index))
                    Return found
                End If
                Return Books(CInt(Index) - 1)
            End Get
        End Property

        ' A copy, so that closing a workbook inside For Each goes on with the rest.
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Books.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Path As String
        Friend ReadOnly Book As ClosedXML.Excel.XLWorkbook
        Friend ActiveSheet As ClosedXML.Excel.IXLWorksheet
        Friend ReadOnly Window As New Window

        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Application
        Public ReadOnly Property Worksheets As Sheets

        Friend Sub New(application As Application, path As String)
            ' Read through a FileStream, which MONO_IOMAP maps, into memory, so the file is not held open.
            Dim content As New IO.MemoryStream
            Using file As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                file.CopyTo(content)
            End Using
            content.Position = 0
            Book = New ClosedXML.Excel.XLWorkbook(content)
            ActiveSheet = Book.Worksheet(1)
            Me.path = path
            Name = IO.Path.GetFileName(path)
            Parent = application
            Worksheets = New Sheets(Me)
        End Sub

        ' Saved into memory first: ClosedXML reads the stream it last saved to when it saves again.
        Public Sub Save()
            Dim content As New IO.MemoryStream
            Book.SaveAs(content)
            Using file As New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
                content.WriteTo(file)
            End Using
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            Parent.Workbooks.Books.Remove(Me)
            Book.Dispose()
        End Sub

        ''' <summary>The stand-in shows no windows, so there is nothing to bring to the front.</summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly workbook As Workbook

        Friend Sub New(workbook As Workbook)
            Me.workbook = workbook
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return workbook.Book.Worksheets.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then Return New Worksheet(workbook, workbook.Book.Worksheet(CStr(Index)))
                Return New Worksheet(workbook, workbook.Book.Worksheet(CInt(Index)))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return workbook.Book.Worksheets.Select(Function(sheet) New Worksheet(workbook, sheet)).ToArray().GetEnumerator()
        End Function

        ''' <summary>Inserts a new sheet before the active one and makes it active.</summary>
        Public Function Add() As Worksheet
            workbook.ActiveSheet = workbook.Book.Worksheets.Add(workbook.ActiveSheet.Position)
            Return New Worksheet(workbook, workbook.ActiveSheet)
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Workbook As Workbook
        Friend ReadOnly Sheet As ClosedXML.Excel.IXLWorksheet

        Friend Sub New(workbook As Workbook, sheet As ClosedXML.Excel.IXLWorksheet)
            Me.Workbook = workbook
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Sheet.Name
            End Get
        End Property

        ''' <summary>A cell such as "B2" or an area such as "A1:C3".</summary>
        Public Function Range(Cell1 As String) As Range
            Return New Range(Me, Sheet.Range(Cell1))
        End Function

        Public Sub Activate()
            Workbook.ActiveSheet = Sheet
        End Sub

        Public Sub Delete()
            Dim position = Sheet.Position
            Sheet.Delete()
            If Workbook.ActiveSheet Is Sheet Then
                Workbook.ActiveSheet = Workbook.Book.Worksheet(Math.Min(position, Workbook.Book.Worksheets.Count))
            End If
        End Sub

        Public Function ChartObjects() As ChartObjects
            Return New ChartObjects(Workbook.Parent)
        End Function
    End Class

End Namespace
