Namespace General
''' <summary>
''' Declares no members, so it carries no state and no behavior of its own.
''' </summary>
Public Class FastReportDefaultView

End Class
End Namespace
