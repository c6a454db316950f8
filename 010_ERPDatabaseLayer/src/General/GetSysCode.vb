Namespace General
    ''' <summary>
    ''' Stands in for the module licence codes that GN_Menue asks before it shows a module's menus.
    ''' No licence is to be had here, so like a licence server's stand-in every module is refused and
    ''' GN_Menue keeps those menus hidden.
    ''' </summary>
    Public Class GetSysCode

#Region "Module licences"
        Public Shared Function GetSySCode_AC() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_TR() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_WF() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_WH() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_PR() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_SL() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_BN() As Boolean
            Return False
        End Function

        Public Shared Function GetSySCode_SK() As Boolean
            Return False
        End Function
#End Region

    End Class
End Namespace
