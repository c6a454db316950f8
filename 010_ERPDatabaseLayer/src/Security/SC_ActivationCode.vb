Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient

Namespace Security


#Region "SC_ActivationCode"
    ''' <summary>
    ''' Maps the SC_ActivationCode table as column-name constants, one insert that runs on a
    ''' connection and transaction supplied by the caller, and reads that each open and close their
    ''' own connection from the shared connection string.
    ''' </summary>
    Public Class SC_ActivationCode
        ''' <summary>
        ''' This prefix is joined with a method name and stored in ErrRutine, so a recorded error
        ''' names the routine that raised it, e.g.
        ''' "ERP_DatabaseLayer.Security.SC_ActivationCode.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_ActivationCode."

        Public Const TableName_ As String = "SC_ActivationCode"

#Region "Table Fields Defination"

        ''' <summary>
        ''' The value of each constant equals its own name. Each serves as a column name in the
        ''' field lists and filters, and as the base of the "@" parameter names built from it.
        ''' </summary>
        Public Const RowID As String = "RowID"

        Public Const ActivationCode As String = "ActivationCode"

        Public Const IsActive As String = "IsActive"

        Public Const RowDesc As String = "RowDesc"

        Public Const InsertedBy As String = "InsertedBy"

        Public Const UpdatedBy As String = "UpdatedBy"

        Public Const FDateInsert As String = "FDateInsert"

        Public Const FDateUpdate As String = "FDateUpdate"

        Public Const FTimeInsert As String = "FTimeInsert"

        Public Const FTimeUpdate As String = "FTimeUpdate"

        Public Const InsertServerDateTime As String = "InsertServerDateTime"

        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"

        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

        ''' <summary>
        ''' Only Insert_ uses these two fields. The read methods connect separately, so a read
        ''' neither joins nor waits on the caller's transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' This constructor leaves Connection_ and Transaction_ as Nothing. Set the Connection
        ''' property before calling Insert_, otherwise ExecuteNonQuery throws, the error is recorded
        ''' and Insert_ returns False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds one activation code row stamped with the current user, the Farsi date and the
        ''' formatted time. It returns True when the command runs without an exception. On an
        ''' exception it records the error in the shared Err_ object, without clearing or
        ''' rethrowing, and returns False.
        ''' </summary>
        Public Function Insert_(ByVal ActivationCode_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Ret_ = False
            Dim Com_ As New SqlCommand
            Try
                Dim GN_Company_ID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = Common.Common.MyFormatTime

                ' Fields_ and Values_ are matched by position, so an added column must go into
                ' both arrays at the same index.
                Dim Fields_() As Object = {ActivationCode, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim Values_() As Object = {ActivationCode_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                Com_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Com_.Connection = Connection_
                Com_.Transaction = Transaction_

                ' The affected-row count is not checked; success means only that no exception was
                ' raised.
                Com_.ExecuteNonQuery()

                Ret_ = True

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ' For SQL errors the number is stored as text in the form "<Err.Number> /
                ' <ErrorCode>".
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & " / " & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            End Try
            Return Ret_
        End Function


        ''' <summary>
        ''' Returns the row with the given RowID as a DataTable holding zero or one row. Unlike
        ''' Insert_, it records an error and then rethrows it, so callers such as CanEdit receive
        ''' the exception.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand

            Try
                Cn_.Open()
                ' The filter names the @RowID parameter and its value is bound on the next step,
                ' so the id never becomes part of the SQL text.
                Com_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Com_.Connection = Cn_

                Com_.Parameters.AddWithValue("@" & RowID, RowID_)

                Da_.SelectCommand = Com_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Com_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' After a successful Fill the DataSet holds the result table even when no row matches,
            ' so Tables(0) is an empty table rather than missing.
            Return Ds_.Tables(0)

        End Function
        Public Function Select_All() As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand

            Try
                Cn_.Open()
                ' The always-true filter "(1=1)" makes the builder's WHERE clause select every
                ' row.
                Com_ = SQL_Builder.Build_SelectAll_Command(TableName_, "(1=1)")
                Com_.Connection = Cn_

                Da_.SelectCommand = Com_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                Com_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Clears the shared error state, then allows editing only when the row still exists. For a
        ''' missing row it sets a Persian "record not found, editing not possible" message and shows
        ''' it when IsShowErrMsg_ is True. Exceptions from Select_By_RowID pass through uncaught.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret_ = False
            ERP_Common.PublicVariables.Err_.ClearErr()

            Dim Dt_ As DataTable = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo ExitProc_
            End If

            Ret_ = True
ExitProc_:
            If Ret_ = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If

            Return Ret_
        End Function
        ''' <summary>
        ''' Uses the same existence check as CanEdit with a delete-specific message; nothing else
        ''' here blocks deletion.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret_ = False
            ERP_Common.PublicVariables.Err_.ClearErr()

            Dim Dt_ As DataTable = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo ExitProc_
            End If

            Ret_ = True
ExitProc_:
            If Ret_ = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If

            Return Ret_
        End Function
    End Class
#End Region
End Namespace
