Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.FarsiDate

Namespace General

    ''' <summary>
    ''' Holds one Long row identifier through the RowID property, backed by the private RowID_
    ''' field; the class has no other state or behaviour.
    ''' </summary>
    Public Class GN_Copy_Paste_PersonCategory
        Private RowID_ As Long
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal value As Long)
                RowID_ = value
            End Set
        End Property
    End Class


End Namespace
