Namespace WelmeviaValidation

    ''' <summary>Turns database / control values into plain values, and Persian/Arabic letter forms into each other.</summary>
    Public Module Validating

#Region " Get values "
        ' A number from a DB value, a control value or a text; Nothing, DBNull, "" and a non-number give Default_.
        Public Function GetNumericValue(ByVal Value_ As Object, Optional ByVal Default_ As Decimal = 0D) As Decimal
            Try
                If Value_ Is Nothing OrElse TypeOf Value_ Is DBNull Then Return Default_
                If TypeOf Value_ Is String Then
                    Dim Text_ As String = CStr(Value_).Trim
                    If Text_ = "" OrElse Not IsNumeric(Text_) Then Return Default_
                    Return CDec(Text_)
                End If
                If TypeOf Value_ Is Boolean Then Return If(CBool(Value_), 1D, 0D)
                Return CDec(Value_)
            Catch ex As Exception
                Return Default_
            End Try
        End Function

        ' A text from a DB value or a control value; Nothing and DBNull give Default_.
        Public Function GetStringValue(ByVal Value_ As Object, Optional ByVal Default_ As String = "") As String
            Try
                If Value_ Is Nothing OrElse TypeOf Value_ Is DBNull Then Return Default_
                Return CStr(Value_)
            Catch ex As Exception
                Return Default_
            End Try
        End Function

        ' A Boolean from a DB value (bit, number or text); Nothing, DBNull and anything else give Default_.
        Public Function GetBooleanValue(ByVal Value_ As Object, Optional ByVal Default_ As Boolean = False) As Boolean
            Try
                If Value_ Is Nothing OrElse TypeOf Value_ Is DBNull Then Return Default_
                If TypeOf Value_ Is Boolean Then Return CBool(Value_)
                If TypeOf Value_ Is String Then
                    Dim Text_ As String = CStr(Value_).Trim
                    Dim Result_ As Boolean
                    If Boolean.TryParse(Text_, Result_) Then Return Result_
                    If IsNumeric(Text_) Then Return CDec(Text_) <> 0D
                    Return Default_
                End If
                Return CDec(Value_) <> 0D
            Catch ex As Exception
                Return Default_
            End Try
        End Function
#End Region

#Region " Persian / Arabic letters "
        ' A name may be stored with the Persian letters (ی ک) or the Arabic ones (ي ى ك). A search binds the
        ' text in all six forms: every Yeh (Persian ی, Arabic ي, Alef Maksura ى) with every Kaf (Persian ک, Arabic ك).
        Private Const FaYeh As Char = ChrW(&H6CC)    ' ی
        Private Const ArYeh As Char = ChrW(&H64A)    ' ي
        Private Const ArYeh2 As Char = ChrW(&H649)   ' ى
        Private Const FaKaf As Char = ChrW(&H6A9)    ' ک
        Private Const ArKaf As Char = ChrW(&H643)    ' ك

        Private Function SetLetters(ByVal Value_ As String, ByVal Yeh_ As Char, ByVal Kaf_ As Char) As String
            If Value_ Is Nothing Then Return ""
            Dim sb As New StringBuilder(Value_.Length)
            For Each c As Char In Value_
                Select Case c
                    Case FaYeh, ArYeh, ArYeh2
                        sb.Append(Yeh_)
                    Case FaKaf, ArKaf
                        sb.Append(Kaf_)
                    Case Else
                        sb.Append(c)
                End Select
            Next
            Return sb.ToString
        End Function

        ' ی ک (Persian)
        Public Function GetFarsi(ByVal Value_ As String) As String
            Return SetLetters(Value_, FaYeh, FaKaf)
        End Function
        ' ی ك
        Public Function GetFarsi2(ByVal Value_ As String) As String
            Return SetLetters(Value_, FaYeh, ArKaf)
        End Function
        ' ي ک
        Public Function GetFarsi3(ByVal Value_ As String) As String
            Return SetLetters(Value_, ArYeh, FaKaf)
        End Function
        ' ي ك (Arabic)
        Public Function GetArabic(ByVal Value_ As String) As String
            Return SetLetters(Value_, ArYeh, ArKaf)
        End Function
        ' ى ك
        Public Function GetArabic2(ByVal Value_ As String) As String
            Return SetLetters(Value_, ArYeh2, ArKaf)
        End Function
        ' ى ک
        Public Function GetArabic3(ByVal Value_ As String) As String
            Return SetLetters(Value_, ArYeh2, FaKaf)
        End Function

        ' Trims the text and leaves one blank between words.
        Public Function GetRemoveExtraBlank(ByVal Value_ As String) As String
            If Value_ Is Nothing Then Return ""
            Return System.Text.RegularExpressions.Regex.Replace(Value_.Trim, " {2,}", " ")
        End Function
#End Region

    End Module

End Namespace
