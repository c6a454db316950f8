Namespace Constants
    ''' <summary>
    ''' Callers that import ERP_Common write Constants.vbCrLf and Constants.vbNewLine meaning
    ''' Microsoft.VisualBasic.Constants; this namespace's name hides that module, so the two line
    ''' breaks are given here under the same names and values.
    ''' </summary>
    Public Module VbConstants
        Public Const vbCrLf As String = Microsoft.VisualBasic.Constants.vbCrLf
        Public Const vbNewLine As String = Microsoft.VisualBasic.Constants.vbNewLine
    End Module
End Namespace
