''' <summary>
''' Holds program-wide shared state: two strings and one Excel interop Application reference.
''' </summary>
Public Module GlobalVariables
    Public wb_list As String = ""
    ''' <summary>
    ''' Stays Nothing until some code assigns it.
    ''' </summary>
    Public excelMain As Microsoft.Office.Interop.Excel.Application
    Public isVisible As String

End Module
