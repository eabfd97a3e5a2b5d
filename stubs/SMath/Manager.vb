' Stand-in for SMath Studio's plug-in API (namespace SMath.Manager): SMath Studio is the host
' program that loads the plug-in and can't be had here. Only what the plug-in and the example
' host call is here.

Namespace SMath.Manager

    Public Enum TermType
        Operand
        [Function]
    End Enum

    Public Enum FunctionSections
        Unknown
    End Enum

    ''' <summary>One term of an expression in reverse-Polish order: a function term follows its ChildCount arguments.</summary>
    Public Class Term
        Public ReadOnly Property Text As String
        Public ReadOnly Property Type As TermType
        Public ReadOnly Property ChildCount As Integer

        Public Sub New(text As String, type As TermType, argsCount As Integer)
            Me.Text = text
            Me.Type = type
            Me.ChildCount = argsCount
        End Sub
    End Class

    Public Class TermInfo
        Public ReadOnly Property Text As String

        ''' <summary>
        ''' Only the text is kept here, and the other arguments are dropped; SMath Studio's TermInfo
        ''' also keeps the type, description and section.
        ''' </summary>
        Public Sub New(text As String, type As TermType, description As String, section As FunctionSections, canBeEvaluated As Boolean)
            Me.Text = text
        End Sub
    End Class

    Public Class AssemblyInfo
        Public Sub New(name As String, version As Version, guid As Guid)
        End Sub
    End Class

    Public Interface IPluginInfo
        ReadOnly Property Dependences As AssemblyInfo()
        Sub Initialize()
    End Interface

    Public Interface IPluginHandleEvaluation
        Inherits IPluginInfo
        ReadOnly Property TermsHandled As TermInfo()
    End Interface

    Public Class Functions
        Public Const Mat As String = "mat"
    End Class

    ''' <summary>The system's number settings and the worksheet's.</summary>
    Public Class GlobalParams
        Public Shared ReadOnly Property DecimalSymbolSystem As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End Get
        End Property

        Public Shared ReadOnly Property ArgumentsSeparatorSystem As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            End Get
        End Property

        ''' <summary>
        ''' These are fixed at "." and "," in this stub, whatever the worksheet's settings; in SMath
        ''' Studio they follow the program's settings.
        ''' </summary>
        Public Shared ReadOnly Property DecimalSymbol As String = "."
        Public Shared ReadOnly Property ArgumentsSeparator As String = ","
    End Class

    ''' <summary>Writes terms in the worksheet's standard notation and reads that notation back.</summary>
    Public Class Converter

        Public Shared Function ToStringStandard(terms As Term()) As String
            Dim stack As New List(Of String)
            For Each t In terms
                If t.Type = TermType.Function Then
                    Dim first = stack.Count - t.ChildCount
                    Dim callText = t.Text & "(" & String.Join(",", stack.GetRange(first, t.ChildCount)) & ")"
                    stack.RemoveRange(first, t.ChildCount)
                    stack.Add(callText)
                Else
                    stack.Add(t.Text)
                End If
            Next
            Return String.Join(",", stack)
        End Function

        ''' <summary>
        ''' Only function calls are split into terms here, and any other text, operators included,
        ''' becomes one operand; SMath Studio's own parser gives operators and their operands terms
        ''' of their own.
        ''' </summary>
        Public Shared Function ToTerms(text As String) As Term()
            Dim terms As New List(Of Term)
            AddTerms(text.Trim(), terms)
            Return terms.ToArray()
        End Function

        ' A name directly followed by "(" whose matching ")" ends the text is a call; anything else is one operand.
        Private Shared Sub AddTerms(text As String, terms As List(Of Term))
            Dim nameEnd = 0
            Do While nameEnd < text.Length AndAlso (Char.IsLetterOrDigit(text(nameEnd)) OrElse text(nameEnd) = "_"c)
                nameEnd += 1
            Loop
            If nameEnd > 0 AndAlso Char.IsLetter(text(0)) AndAlso nameEnd < text.Length AndAlso text(nameEnd) = "("c Then
                Dim args = SplitArguments(text, nameEnd)
                If args IsNot Nothing Then
                    For Each arg In args
                        AddTerms(arg.Trim(), terms)
                    Next
                    terms.Add(New Term(text.Substring(0, nameEnd), TermType.Function, args.Count))
                    Return
                End If
            End If
            terms.Add(New Term(text, TermType.Operand, 0))
        End Sub

        ' The arguments between the "(" at open and the text's last character, or Nothing when that
        ' "(" closes before the end.
        Private Shared Function SplitArguments(text As String, open As Integer) As List(Of String)
            Dim args As New List(Of String)
            Dim depth = 0, inQuotes = False, start = open + 1
            For i = open To text.Length - 1
                Dim c = text(i)
                If c = """"c Then
                    inQuotes = Not inQuotes
                ElseIf inQuotes Then
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                    If depth = 0 Then
                        If i <> text.Length - 1 Then Return Nothing
                        If i > start OrElse args.Count > 0 Then args.Add(text.Substring(start, i - start))
                        Return args
                    End If
                ElseIf c = ","c AndAlso depth = 1 Then
                    args.Add(text.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Rewrites decimalFrom to decimalTo and separatorFrom to separatorTo, both in one pass.</summary>
        Public Shared Function CorrectExpressionString(text As String, decimalFrom As String, decimalTo As String, separatorFrom As String, separatorTo As String) As String
            Dim result As New Text.StringBuilder
            Dim i = 0
            Do While i < text.Length
                If decimalFrom <> "" AndAlso String.CompareOrdinal(text, i, decimalFrom, 0, decimalFrom.Length) = 0 Then
                    result.Append(decimalTo)
                    i += decimalFrom.Length
                ElseIf separatorFrom <> "" AndAlso String.CompareOrdinal(text, i, separatorFrom, 0, separatorFrom.Length) = 0 Then
                    result.Append(separatorTo)
                    i += separatorFrom.Length
                Else
                    result.Append(text(i))
                    i += 1
                End If
            Loop
            Return result.ToString()
        End Function
    End Class

End Namespace
