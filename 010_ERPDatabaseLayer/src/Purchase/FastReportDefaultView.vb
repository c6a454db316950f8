#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

Namespace Purchase

    ''' <summary>
    ''' Declares an empty class that has no members or behavior of its own.
    ''' </summary>
    Public Class FastReportDefaultView

    End Class

End Namespace
