Namespace Global.ERP_Library
    ''' <summary>
    ''' Converts Windows (Unicode) Persian text into the Iran System code page of DOS programs (the
    ''' insurance DBF files). Iran System keeps a letter's joined shapes as separate bytes, so each
    ''' letter is coded by whether it joins the letter before and the letter after it.
    ''' </summary>
    Public Class ConvertWindowsPersianToDos

#Region " Tables "
        ' Codes of the shapes: isolated, final, initial, medial.
        Private Const Isolated As Integer = 0
        Private Const Final As Integer = 1
        Private Const Initial As Integer = 2
        Private Const Medial As Integer = 3

        ' Letters that join the letters on both sides.
        Private Shared ReadOnly DualJoining As New Dictionary(Of Char, Integer()) From {
            {ChrW(&H628), {&H92, &H92, &H93, &H93}},
            {ChrW(&H67E), {&H94, &H94, &H95, &H95}},
            {ChrW(&H62A), {&H96, &H96, &H97, &H97}},
            {ChrW(&H62B), {&H98, &H98, &H99, &H99}},
            {ChrW(&H62C), {&H9A, &H9A, &H9B, &H9B}},
            {ChrW(&H686), {&H9C, &H9C, &H9D, &H9D}},
            {ChrW(&H62D), {&H9E, &H9E, &H9F, &H9F}},
            {ChrW(&H62E), {&HA0, &HA0, &HA1, &HA1}},
            {ChrW(&H633), {&HA7, &HA7, &HA8, &HA8}},
            {ChrW(&H634), {&HA9, &HA9, &HAA, &HAA}},
            {ChrW(&H635), {&HAB, &HAB, &HAC, &HAC}},
            {ChrW(&H636), {&HAD, &HAD, &HAE, &HAE}},
            {ChrW(&H637), {&HAF, &HAF, &HAF, &HAF}},
            {ChrW(&H638), {&HE0, &HE0, &HE0, &HE0}},
            {ChrW(&H639), {&HE1, &HE2, &HE4, &HE3}},
            {ChrW(&H63A), {&HE5, &HE6, &HE8, &HE7}},
            {ChrW(&H641), {&HE9, &HE9, &HEA, &HEA}},
            {ChrW(&H642), {&HEB, &HEB, &HEC, &HEC}},
            {ChrW(&H6A9), {&HED, &HED, &HEE, &HEE}},
            {ChrW(&H643), {&HED, &HED, &HEE, &HEE}},
            {ChrW(&H6AF), {&HEF, &HEF, &HF0, &HF0}},
            {ChrW(&H644), {&HF1, &HF1, &HF3, &HF3}},
            {ChrW(&H645), {&HF4, &HF4, &HF5, &HF5}},
            {ChrW(&H646), {&HF6, &HF6, &HF7, &HF7}},
            {ChrW(&H647), {&HF9, &HF9, &HFB, &HFA}},
            {ChrW(&H6CC), {&HFD, &HFC, &HFE, &HFE}},
            {ChrW(&H64A), {&HFD, &HFC, &HFE, &HFE}},
            {ChrW(&H649), {&HFD, &HFC, &HFE, &HFE}},
            {ChrW(&H626), {&HFD, &HFC, &H8E, &H8E}},
            {ChrW(&H640), {&H8B, &H8B, &H8B, &H8B}}
        }

        ' Letters that join only the letter before them.
        Private Shared ReadOnly RightJoining As New Dictionary(Of Char, Integer()) From {
            {ChrW(&H627), {&H90, &H91}},
            {ChrW(&H623), {&H90, &H91}},
            {ChrW(&H625), {&H90, &H91}},
            {ChrW(&H622), {&H8D, &H8D}},
            {ChrW(&H62F), {&HA2, &HA2}},
            {ChrW(&H630), {&HA3, &HA3}},
            {ChrW(&H631), {&HA4, &HA4}},
            {ChrW(&H632), {&HA5, &HA5}},
            {ChrW(&H698), {&HA6, &HA6}},
            {ChrW(&H648), {&HF8, &HF8}},
            {ChrW(&H624), {&HF8, &HF8}},
            {ChrW(&H629), {&HF9, &HF9}}
        }

        ' Signs that join nothing.
        Private Shared ReadOnly NonJoining As New Dictionary(Of Char, Integer) From {
            {ChrW(&H621), &H8F},
            {ChrW(&H60C), &H8A},
            {ChrW(&H61F), &H8C},
            {ChrW(&H61B), &H3B}
        }

        Private Const LamAlef As Integer = &HF2
        Private Const ZeroWidthNonJoiner As Char = ChrW(&H200C)
        Private Const Unknown As Integer = &H3F
#End Region

#Region " Functions "
        ''' <summary>
        ''' Returns the Iran System byte of each shape as a two-digit hexadecimal text, in the
        ''' order the text is written. Iran System stores a line in the order it is seen on a
        ''' left-to-right screen, so the caller reads the list from its end; runs of digits and Latin
        ''' letters, which are seen left to right, are therefore given here in reverse so that they
        ''' come out in their own order.
        ''' </summary>
        Public Function get_Unicode_To_IranSystem(ByVal value_ As String) As List(Of String)
            Dim Codes As New List(Of Integer)
            Dim IsLtr As New List(Of Boolean)
            Dim Text As String = RemoveDiacritics(If(value_, ""))

            Dim i As Integer = 0
            While i < Text.Length
                Dim c As Char = Text(i)
                Dim NextChar As Char = If(i + 1 < Text.Length, Text(i + 1), ChrW(0))
                Dim PrevChar As Char = If(i > 0, Text(i - 1), ChrW(0))

                If c = ChrW(&H644) AndAlso IsAlef(NextChar) Then
                    ' Lam followed by alef is written as one sign.
                    Codes.Add(LamAlef) : IsLtr.Add(False)
                    i += 2
                    Continue While
                End If

                If c = ZeroWidthNonJoiner Then
                    ' Only keeps the letters on its sides apart.
                    i += 1
                    Continue While
                End If

                Dim JoinsPrev As Boolean = DualJoining.ContainsKey(PrevChar) AndAlso IsJoining(c)
                Dim JoinsNext As Boolean = DualJoining.ContainsKey(c) AndAlso IsJoining(NextChar)

                If DualJoining.ContainsKey(c) Then
                    Dim Shape As Integer = Isolated
                    If JoinsPrev AndAlso JoinsNext Then
                        Shape = Medial
                    ElseIf JoinsPrev Then
                        Shape = Final
                    ElseIf JoinsNext Then
                        Shape = Initial
                    End If
                    Codes.Add(DualJoining(c)(Shape)) : IsLtr.Add(False)
                ElseIf RightJoining.ContainsKey(c) Then
                    Codes.Add(RightJoining(c)(If(JoinsPrev, Final, Isolated))) : IsLtr.Add(False)
                ElseIf NonJoining.ContainsKey(c) Then
                    Codes.Add(NonJoining(c)) : IsLtr.Add(False)
                ElseIf DigitValue(c) >= 0 Then
                    Codes.Add(&H80 + DigitValue(c)) : IsLtr.Add(True)
                ElseIf AscW(c) >= &H20 AndAlso AscW(c) < &H7F Then
                    Codes.Add(AscW(c)) : IsLtr.Add(Char.IsLetter(c))
                Else
                    Codes.Add(Unknown) : IsLtr.Add(False)
                End If
                i += 1
            End While

            ReverseLtrRuns(Codes, IsLtr)

            Dim Result As New List(Of String)
            For Each Code As Integer In Codes
                Result.Add(Code.ToString("X2"))
            Next
            Return Result
        End Function

        Private Shared Function IsAlef(ByVal c As Char) As Boolean
            Return c = ChrW(&H627) OrElse c = ChrW(&H622) OrElse c = ChrW(&H623) OrElse c = ChrW(&H625)
        End Function

        Private Shared Function IsJoining(ByVal c As Char) As Boolean
            Return DualJoining.ContainsKey(c) OrElse RightJoining.ContainsKey(c)
        End Function

        ''' <summary>
        ''' 0 to 9 for a Latin, Persian or Arabic digit; -1 for anything else.
        ''' </summary>
        Private Shared Function DigitValue(ByVal c As Char) As Integer
            Dim Code As Integer = AscW(c)
            If Code >= &H30 AndAlso Code <= &H39 Then Return Code - &H30
            If Code >= &H6F0 AndAlso Code <= &H6F9 Then Return Code - &H6F0
            If Code >= &H660 AndAlso Code <= &H669 Then Return Code - &H660
            Return -1
        End Function

        ''' <summary>
        ''' Harakat have no sign of their own in Iran System and do not break the joining.
        ''' </summary>
        Private Shared Function RemoveDiacritics(ByVal value_ As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In value_
                Dim Code As Integer = AscW(c)
                If Not ((Code >= &H64B AndAlso Code <= &H652) OrElse Code = &H670) Then sb.Append(c)
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Reverses each run of left-to-right items; a . / : or - between two of them belongs to the
        ''' run (1402/07/15, 12.5).
        ''' </summary>
        Private Shared Sub ReverseLtrRuns(ByVal Codes As List(Of Integer), ByVal IsLtr As List(Of Boolean))
            Dim p As Integer = 0
            While p < Codes.Count
                If Not IsLtr(p) Then
                    p += 1
                    Continue While
                End If
                Dim RunEnd As Integer = p
                While RunEnd + 1 < Codes.Count
                    If IsLtr(RunEnd + 1) Then
                        RunEnd += 1
                    ElseIf RunEnd + 2 < Codes.Count AndAlso IsLtr(RunEnd + 2) AndAlso "./:-".Contains(ChrW(Codes(RunEnd + 1))) Then
                        RunEnd += 2
                    Else
                        Exit While
                    End If
                End While
                Codes.Reverse(p, RunEnd - p + 1)
                p = RunEnd + 1
            End While
        End Sub
#End Region

    End Class
End Namespace
