' One test's own folder: a workbook book.xlsx (sheets "Data" and "Other"), a saved worksheet file
' for the Store, and the plug-in started as SMath Studio starts it. Disposing it disposes the plug-in.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Session
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Public ReadOnly Plugin As New XLSXupdate.ExcelPlugin
    Public ReadOnly Store As New SMath.Math.Store

    Public Sub New(Optional fill As Action(Of IXLWorksheet) = Nothing)
        IO.Directory.CreateDirectory(Folder)
        Using book As New XLWorkbook
            Dim data = book.Worksheets.Add("Data")
            fill?.Invoke(data)
            book.Worksheets.Add("Other").Cell("A1").Value = "other"
            book.SaveAs(InFolder("book.xlsx"))
        End Using
        Store.FileName = InFolder("sheet.sm")
        IO.File.WriteAllText(Store.FileName, "")
        Plugin.Initialize()
    End Sub

    Public Function InFolder(name As String) As String
        Return IO.Path.Combine(Folder, name)
    End Function

    ''' <summary>What the host shows after " = ", or Nothing when the plug-in does not handle the line.</summary>
    Public Function Evaluate(line As String) As String
        Dim shown = Example.Program.Evaluate(Plugin, line, Store)
        Return If(shown = line, Nothing, shown.Substring(line.Length + 3))
    End Function

    ''' <summary>As Evaluate, with the system set to the given culture for this line only.</summary>
    Public Function EvaluateIn(culture As String, line As String) As String
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
        Try
            Return Evaluate(line)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Function

    ''' <summary>The Data sheet as it stands in the file on disk.</summary>
    Public Function SavedData() As IXLWorksheet
        Return New XLWorkbook(New IO.MemoryStream(IO.File.ReadAllBytes(InFolder("book.xlsx")))).Worksheet("Data")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
