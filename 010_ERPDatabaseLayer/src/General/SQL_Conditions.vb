Namespace General
    ''' <summary>
    ''' Builds the WHERE text of a select. A key condition names its value as the parameter
    ''' @Field, which the caller adds to the command.
    ''' </summary>
    Public Class SQL_Conditions

#Region "Conditions"
        ''' <summary>The condition "(Field = @Field)" on the first key column.</summary>
        Public Shared Function Make_First_Key(ByVal Field_ As String, ByVal Value_ As Object) As String
            Return "(" & Field_ & " = @" & Field_ & ")"
        End Function

        ''' <summary>The whole WHERE text made of the given conditions, joined by AND.</summary>
        Public Shared Function Full(ByVal ParamArray Conditions_() As String) As String
            Dim Result_ As String = ""
            For Each Condition_ As String In Conditions_
                If Condition_ Is Nothing OrElse Condition_.Trim.Length = 0 Then Continue For
                If Result_.Length > 0 Then Result_ &= " AND "
                Result_ &= Condition_
            Next
            Return Result_
        End Function
#End Region

    End Class
End Namespace
