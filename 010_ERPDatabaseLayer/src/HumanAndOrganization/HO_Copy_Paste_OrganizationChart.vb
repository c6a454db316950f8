Namespace HumanAndOrganization
    ''' <summary>
    ''' Holds only a row identifier, kept in RowID_ and exposed through RowID, with no database
    ''' access or other members of its own.
    ''' </summary>
    Public Class HO_Copy_Paste_OrganizationChart

        Public Sub New()
        End Sub
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property

        Private RowID_ As Long
    End Class
End Namespace
