' The example host: it does SMath Studio's part for the plug-in and no more. It reads a worksheet
' file, one expression a line, evaluates each line through XLSXupdate.ExcelPlugin, prints the
' results, and disposes the plug-in at the end as SMath Studio does on closing.

Public Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("usage: Example.exe WORKSHEET (a text file with one expression a line)")
            Return 1
        End If
        Dim store As New SMath.Math.Store With {.FileName = IO.Path.GetFullPath(args(0))}
        Using plugin As New XLSXupdate.ExcelPlugin
            plugin.Initialize()
            For Each line In IO.File.ReadAllLines(store.FileName)
                If line.Trim() = "" Then Continue For
                Try
                    Console.WriteLine(Evaluate(plugin, line, store))
                Catch ex As Exception
                    Console.WriteLine(line & " : " & ex.Message)
                End Try
            Next
        End Using
        Return 0
    End Function

    ' The line with " = " and its result, or as it stands when the plug-in does not handle it.
    Public Function Evaluate(plugin As XLSXupdate.ExcelPlugin, line As String, store As SMath.Math.Store) As String
        Dim terms = Converter.ToTerms(line)
        Dim root = terms(terms.Length - 1)
        If root.Type <> TermType.Function OrElse Not plugin.TermsHandled.Any(Function(info) info.Text = root.Text) Then Return line
        Dim args = New Term(root.ChildCount - 1)() {}
        Dim last = terms.Length - 2
        For k = root.ChildCount - 1 To 0 Step -1
            Dim first = ArgumentStart(terms, last)
            args(k) = terms.Skip(first).Take(last - first + 1).ToArray()
            last = first - 1
        Next
        Dim result As Term() = Nothing
        If Not plugin.ExpressionEvaluation(root, args, store, result) Then Return line
        Return line & " = " & Converter.ToStringStandard(result)
    End Function

    ' Where the argument that ends at last begins: a function term follows its ChildCount arguments.
    Private Function ArgumentStart(terms As Term(), last As Integer) As Integer
        Dim first = last + 1
        Dim needed = 1
        Do While needed > 0
            first -= 1
            needed += terms(first).ChildCount - 1
        Loop
        Return first
    End Function

End Module
