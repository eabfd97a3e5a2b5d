' Stand-in for COM's file moniker (System.Runtime.InteropServices.Marshal.BindToMoniker), which Mono
' doesn't implement: binding a workbook's path to Excel is the COM host's work. It stands in the
' global namespace because Visual Basic searches the containing namespaces before a file's Imports,
' so the plug-in's unchanged call Marshal.BindToMoniker reaches this class.

Public NotInheritable Class Marshal

    ''' <summary>
    ''' The workbook at this path: the one a running Excel has open, else the file opened in the
    ''' last Excel started that has not quit, else in a new Excel. Its Parent is that Application.
    ''' </summary>
    Public Shared Function BindToMoniker(monikerName As String) As Object
        Dim fullName = IO.Path.GetFullPath(monikerName)
        For Each started In Application.Running
            For Each book As Workbook In started.Workbooks
                If String.Equals(IO.Path.GetFullPath(book.Path), fullName, StringComparison.OrdinalIgnoreCase) Then Return book
            Next
        Next
        Dim instance = If(Application.Running.LastOrDefault(), New Application)
        Return instance.Workbooks.Open(monikerName)
    End Function

End Class
