' Stand-in for SMath Studio's plug-in API (namespace SMath.Math): SMath Studio is the host program
' that loads the plug-in and can't be had here. It does no math.

Namespace SMath.Math

    Public Interface IPluginLowLevelEvaluation
        Function ExpressionEvaluation(root As SMath.Manager.Term, args As SMath.Manager.Term()(), ByRef store As Store, ByRef result As SMath.Manager.Term()) As Boolean
    End Interface

    ''' <summary>The worksheet's context; FileName is the full path of the worksheet file, set by the host.</summary>
    Public Class Store
        Public Property FileName As String
    End Class

    Public Class Decision
        ''' <summary>The host would simplify the terms here; the stand-in hands them back.</summary>
        Public Shared Function Preprocessing(terms As SMath.Manager.Term(), store As Store) As SMath.Manager.Term()
            Return terms
        End Function
    End Class

End Namespace
