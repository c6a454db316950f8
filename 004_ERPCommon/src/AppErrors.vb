' Holds one pending error as number, description and routine text, shows it to the user and then
' resets it. Only a description with non-blank text marks an error. IsErr and MsgErr both test
' only ErrDesc, so a number or routine set on its own is neither reported nor displayed.
Imports WelmeviaLibrary

Public Class AppErrors

    Private ErrNumber_ As String = ""
    Public Property ErrNumber() As String
        Get
            Return ErrNumber_
        End Get
        Set(ByVal value As String)
            ErrNumber_ = value
        End Set
    End Property
    Private ErrDesc_ As String = ""
    Public Property ErrDesc() As String
        Get
            Return ErrDesc_
        End Get
        Set(ByVal value As String)
            ErrDesc_ = value
        End Set
    End Property
    Private ErrRutine_ As String = ""
    Public Property ErrRutine() As String
        Get
            Return ErrRutine_
        End Get
        Set(ByVal value As String)
            ErrRutine_ = value
        End Set
    End Property

    Public ReadOnly Property IsErr() As Boolean
        Get
            Dim BoolVal As Boolean = False
            If ErrDesc_.Trim.Length > 0 Then
                BoolVal = True
            Else
                BoolVal = False
            End If
            Return BoolVal
        End Get
    End Property

    Public Sub MsgErr()

        If ErrDesc_.Trim.Length > 0 Then
            Dim Msgs As String = ""
            If ErrNumber_.Trim.Length > 0 Then
                ' The number is set apart from the rest by a blank line, and the description and
                ' routine each end with a line break.
                Msgs &= ErrNumber_ & vbCrLf & vbCrLf
            End If
            If ErrDesc_.Trim.Length > 0 Then
                Msgs &= ErrDesc_ & vbCrLf
            End If
            If ErrRutine_.Trim.Length > 0 Then
                Msgs &= ErrRutine_ & vbCrLf
            End If
            Msg.Err(Msgs, "خطا")
            ' Because the fields are cleared after display, a second call shows nothing until a
            ' new description is set.
            ClearErr()
        End If

    End Sub

    Public Sub ClearErr()

        ErrNumber_ = ""
        ErrDesc_ = ""
        ErrRutine_ = ""

    End Sub

End Class
