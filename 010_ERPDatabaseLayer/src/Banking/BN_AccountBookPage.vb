Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common

Namespace Banking
Public Class BN_AccountBookPage
    ''' <summary>
    ''' Prefix for ErrRutine in every catch block. The method name is appended to it, so a failure
    ''' in Update_IsVoid is recorded as
    ''' "ERP_DatabaseLayer.Banking.BN_AccountBookPage.Update_IsVoid".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountBookPage."

    ''' <summary>
    ''' Table name handed to every SQL_Builder call. The hand-written queries below spell the same
    ''' name literally, so renaming the table means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountBookPage"
    ''' <summary>
    ''' Column-name constants passed as parameter names to the SQL_Builder methods. Each must match
    ''' a column of the table exactly, because these strings are all the builder receives to name
    ''' the columns.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_AccountBook_ID As String = "BN_AccountBook_ID"
    Public Const Serial As String = "Serial"
    Public Const IsUsed As String = "IsUsed"
    Public Const IsVoid As String = "IsVoid"
    Public Const IsBanned As String = "IsBanned"
    Public Const BanReason As String = "BanReason"
    Public Const IsReturned As String = "IsReturned"
    Public Const ReturnFDate As String = "ReturnFDate"
    Public Const ReturnDesc As String = "ReturnDesc"
    Public Const IsEliminateAdverseEffect As String = "IsEliminateAdverseEffect"
    Public Const IsEliminateAdverseEffectFDate As String = "IsEliminateAdverseEffectFDate"
    Public Const EliminateAdverseEffectDesc As String = "EliminateAdverseEffectDesc"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    ''' <summary>
    ''' The write methods never set InsertServerDateTime. UpdateServerDateTime is given a GETDATE()
    ''' expression by every update method, while the FDate and FTime columns get client-side
    ''' strings.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Every update method raises this by one. Insert_ does not write it, so a new row starts from
    ''' whatever the table supplies.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    ''' <summary>
    ''' Only Insert_ writes this column, and none of the update methods change it.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Transaction that every insert, update and delete command in this class is enlisted in. It is
    ''' read at call time, so it can be swapped between calls. When it is Nothing the write runs
    ''' outside any transaction. If the connection has a pending local transaction, ADO.NET then
    ''' refuses the command, and the method returns False.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
#Region "BN_AccountBookPage Property"
    Get
        Return Transaction_
    End Get
    Set(ByVal Value As SqlTransaction)
        Transaction_ = Value
    End Set
#End Region
    End Property
    Private Transaction_ As SqlTransaction

    ''' <summary>
    ''' Connection used only by the write methods. Every read method opens and closes its own
    ''' connection from PublicVariables.CnString, so reads never join Transaction_ and never depend
    ''' on this connection being open.
    ''' </summary>
    Public Property Connection() As SqlConnection
#Region "BN_AccountBookPage Property"
    Get
        Return Connection_
    End Get
    Set(ByVal Value As SqlConnection)
        Connection_ = Value
    End Set
#End Region
    End Property
    Private Connection_ As SqlConnection

#Region "BN_AccountBookPage New"
    ''' <summary>
    ''' Stores the caller's transaction and connection without opening, closing or disposing them.
    ''' The caller owns both and must keep the connection open for as long as write methods are
    ''' called.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which the read methods do not need. A write
    ''' method called before the properties are set fails on ExecuteNonQuery and returns False, with
    ''' the error recorded in PublicVariables.Err_.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region


    ''' <summary>
    ''' Inserts one page row for an account book and returns True when the command runs. Company,
    ''' inserting user, date and time come from global state rather than parameters. Columns not
    ''' listed are left to the table's own defaults. The new RowID is not returned, so a caller that
    ''' needs it must read the row back, for example with Get_RowID_By_Serial. On any exception the
    ''' error is recorded and the function reaches End Function, returning False.
    ''' </summary>
    Public Function Insert_(ByVal BN_AccountBook_ID_ As Long, ByVal Serial_ As Double, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command

        Try

            ' CType to Integer throws OverflowException when the current company or user RowID is
            ' outside the Integer range. That exception lands in the general Catch, and the insert
            ' is never attempted.
            Dim CompanyID_ As Integer = CType(PublicVariables.CurrentCompanyInfo_.RowID, Integer)
            Dim InsertedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            ' Date and time are taken on the client machine, not the database server, so rows
            ' written from machines with different clocks carry that difference.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' ParamName_ and ParamValue_ are parallel arrays: element i of one pairs with element
            ' i of the other, so both must keep the same length and order. Dim x(7) gives eight
            ' slots, indexes 0 to 7.
            Dim ParamName_(7) As Object
            ParamName_(0) = GN_Company_ID
            ParamName_(1) = BN_AccountBook_ID
            ParamName_(2) = Serial
            ParamName_(3) = RowDesc
            ParamName_(4) = InsertedBy
            ParamName_(5) = FDateInsert
            ParamName_(6) = FTimeInsert
            ParamName_(7) = UniqueIdentifierValue

            Dim ParamValue_(7) As Object
            ParamValue_(0) = CompanyID_
            ParamValue_(1) = BN_AccountBook_ID_
            ParamValue_(2) = Serial_
            ParamValue_(3) = RowDesc_
            ParamValue_(4) = InsertedBy_
            ParamValue_(5) = FDateInsert_
            ParamValue_(6) = FTimeInsert_
            ParamValue_(7) = UniqueIdentifierValue_

            ' The builder turns the table name and the eight name/value pairs into the command.
            ' This method then adds only the shared connection, the transaction and a 300-second
            ' timeout.
            cmd_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ParamName_, ParamValue_)
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300
            ' The affected-row count is ignored, so success means only that no exception was
            ' raised.
            cmd_.ExecuteNonQuery()

            ReturnValue_ = True
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            ' PublicVariables.Err_ is one shared record, overwritten by each failing call in this
            ' class. The caller should read it right after a False, -1 or empty result, before
            ' another failure replaces it.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Insert_"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Finally
            ' cmd_ is either the builder's command or, if the builder threw, the empty command
            ' from the declaration. Either way it is disposed here, while the shared connection
            ' and transaction stay open.
            cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable fields of one page, found by RowID_, together with the audit columns.
    ''' IsUsed, IsReturned and the adverse-effect fields are left untouched; each has its own method
    ''' below. Returns True when the command runs, even if RowID_ matches no row, and False after
    ''' recording the error otherwise.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal Serial_ As String, ByVal IsVoid_ As Boolean, ByVal IsBanned_ As Boolean _
                             , ByVal BanReason_ As String, ByVal RowDesc_ As String) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL text behind the marker prefix, so the builder receives
            ' GETDATE() and (RowUpdateVersion + 1) rather than a date or number computed here.
            ' With the expression applied, a row at version 3 becomes version 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Ten names for ten values, indexes 0 to 9. The last two pairs hold the SQL
            ' expressions above, and the order must match ParamValue_ exactly.
            Dim ParamName_(9) As Object
            ParamName_(0) = Serial
            ParamName_(1) = IsVoid
            ParamName_(2) = IsBanned
            ParamName_(3) = BanReason
            ParamName_(4) = RowDesc
            ParamName_(5) = UpdatedBy
            ParamName_(6) = FDateUpdate
            ParamName_(7) = FTimeUpdate

            ParamName_(8) = UpdateServerDateTime
            ParamName_(9) = RowUpdateVersion

            Dim ParamValue_(9) As Object
            ParamValue_(0) = Serial_
            ParamValue_(1) = IsVoid_
            ParamValue_(2) = IsBanned_
            ParamValue_(3) = BanReason_
            ParamValue_(4) = RowDesc_
            ParamValue_(5) = UpdatedBy_
            ParamValue_(6) = FDateUpdate_
            ParamValue_(7) = FTimeUpdate_

            ParamValue_(8) = UpdateServerDateTime_
            ParamValue_(9) = RowUpdateVersion_

            ' RowID is not among the name/value pairs, so @RowID in the WHERE text is supplied
            ' separately by the AddWithValue call below. That call has to come before
            ' ExecuteNonQuery.
            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            ' Unlike Insert_ and the delete methods, no CommandTimeout is set here, so the command
            ' keeps whatever timeout it has when the builder returns it.
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            ' As with every write here, the affected-row count is discarded, so an unknown RowID_
            ' still returns True.
            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
#Region "Update fields"
    ''' <summary>
    ''' Sets only the IsUsed flag of one page, plus the audit columns and version. Get_Next_Serial,
    ''' Get_RowID_By_Serial and Get_Count_UsablePage skip pages with IsUsed true, so marking a page
    ''' used takes it out of the free-page search. Returns False after recording the error on
    ''' failure.
    ''' </summary>
    Public Function Update_IsUsed(ByVal RowID_ As Long, ByVal IsUsed_ As Boolean) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Six pairs, indexes 0 to 5: the flag, three audit values and the two SQL expressions,
            ' in the same order in both arrays.
            Dim ParamName_(5) As Object
            ParamName_(0) = IsUsed
            ParamName_(1) = UpdatedBy
            ParamName_(2) = FDateUpdate
            ParamName_(3) = FTimeUpdate

            ParamName_(4) = UpdateServerDateTime
            ParamName_(5) = RowUpdateVersion

            Dim ParamValue_(5) As Object
            ParamValue_(0) = IsUsed_
            ParamValue_(1) = UpdatedBy_
            ParamValue_(2) = FDateUpdate_
            ParamValue_(3) = FTimeUpdate_

            ParamValue_(4) = UpdateServerDateTime_
            ParamValue_(5) = RowUpdateVersion_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_IsUsed"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_IsUsed"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets only IsVoid for one page, plus the audit columns. A void page is excluded by
    ''' Get_Next_Serial, Get_RowID_By_Serial and Get_Count_UsablePage. Get_Count_UsedPage, however,
    ''' still counts a used page when it is also void.
    ''' </summary>
    Public Function Update_IsVoid(ByVal RowID_ As Long, ByVal IsVoid_ As Boolean) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ParamName_(5) As Object
            ParamName_(0) = IsVoid
            ParamName_(1) = UpdatedBy
            ParamName_(2) = FDateUpdate
            ParamName_(3) = FTimeUpdate

            ParamName_(4) = UpdateServerDateTime
            ParamName_(5) = RowUpdateVersion

            Dim ParamValue_(5) As Object
            ParamValue_(0) = IsVoid_
            ParamValue_(1) = UpdatedBy_
            ParamValue_(2) = FDateUpdate_
            ParamValue_(3) = FTimeUpdate_

            ParamValue_(4) = UpdateServerDateTime_
            ParamValue_(5) = RowUpdateVersion_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_IsVoid"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_IsVoid"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Writes IsBanned and BanReason together in one statement, so BanReason is overwritten on
    ''' every call. A caller that changes only the flag must pass the reason it wants kept.
    ''' Get_Count_IsBanned counts the pages flagged here across an account's open books.
    ''' </summary>
    Public Function Update_IsBanned(ByVal RowID_ As Long, ByVal IsBanned_ As Boolean, ByVal BanReason_ As String) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Seven pairs, indexes 0 to 6, with BanReason directly after IsBanned in both arrays.
            Dim ParamName_(6) As Object
            ParamName_(0) = IsBanned
            ParamName_(1) = BanReason
            ParamName_(2) = UpdatedBy
            ParamName_(3) = FDateUpdate
            ParamName_(4) = FTimeUpdate
            ParamName_(5) = UpdateServerDateTime
            ParamName_(6) = RowUpdateVersion

            Dim ParamValue_(6) As Object
            ParamValue_(0) = IsBanned_
            ParamValue_(1) = BanReason_
            ParamValue_(2) = UpdatedBy_
            ParamValue_(3) = FDateUpdate_
            ParamValue_(4) = FTimeUpdate_
            ParamValue_(5) = UpdateServerDateTime_
            ParamValue_(6) = RowUpdateVersion_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_IsBanned"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_IsBanned"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Records whether a page was returned, along with its date and description. ReturnFDate_ and
    ''' ReturnDesc_ are typed Object and placed in ParamValue_ as given, so the caller decides
    ''' whether a text, a date or DBNull.Value reaches the builder.
    ''' </summary>
    Public Function Update_IsReturned(ByVal RowID_ As Long, ByVal IsReturned_ As Boolean, ByVal ReturnFDate_ As Object, _
                                       ByVal ReturnDesc_ As Object) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The name order here (flag, description, date) differs from the method's parameter
            ' order (flag, date, description). What matters is that ParamValue_ below follows the
            ' same order as ParamName_.
            Dim ParamName_(7) As Object
            ParamName_(0) = IsReturned
            ParamName_(1) = ReturnDesc
            ParamName_(2) = ReturnFDate
            ParamName_(3) = UpdatedBy
            ParamName_(4) = FDateUpdate
            ParamName_(5) = FTimeUpdate
            ParamName_(6) = UpdateServerDateTime
            ParamName_(7) = RowUpdateVersion

            Dim ParamValue_(7) As Object
            ParamValue_(0) = IsReturned_
            ParamValue_(1) = ReturnDesc_
            ParamValue_(2) = ReturnFDate_
            ParamValue_(3) = UpdatedBy_
            ParamValue_(4) = FDateUpdate_
            ParamValue_(5) = FTimeUpdate_
            ParamValue_(6) = UpdateServerDateTime_
            ParamValue_(7) = RowUpdateVersion_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_IsReturned"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_IsReturned"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as Update_IsReturned, applied to the adverse-effect flag, its date and its
    ''' description. Only the flag is typed Boolean; the date and description are Object values
    ''' placed in ParamValue_ as given.
    ''' </summary>
    Public Function Update_IsEliminateAdverseEffect(ByVal RowID_ As Long, ByVal IsEliminateAdverseEffect_ As Boolean, ByVal IsEliminateAdverseEffectFDate_ As Object _
                                            , ByVal EliminateAdverseEffectDesc_ As Object) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try
            Dim UpdatedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eight pairs, indexes 0 to 7, with the description placed before the date column in
            ' both arrays.
            Dim ParamName_(7) As Object
            ParamName_(0) = IsEliminateAdverseEffect
            ParamName_(1) = EliminateAdverseEffectDesc
            ParamName_(2) = IsEliminateAdverseEffectFDate
            ParamName_(3) = UpdatedBy
            ParamName_(4) = FDateUpdate
            ParamName_(5) = FTimeUpdate
            ParamName_(6) = UpdateServerDateTime
            ParamName_(7) = RowUpdateVersion

            Dim ParamValue_(7) As Object
            ParamValue_(0) = IsEliminateAdverseEffect_
            ParamValue_(1) = EliminateAdverseEffectDesc_
            ParamValue_(2) = IsEliminateAdverseEffectFDate_
            ParamValue_(3) = UpdatedBy_
            ParamValue_(4) = FDateUpdate_
            ParamValue_(5) = FTimeUpdate_
            ParamValue_(6) = UpdateServerDateTime_
            ParamValue_(7) = RowUpdateVersion_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamName_, ParamValue_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_

            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            cmd_.ExecuteNonQuery()
            ReturnValue_ = True


            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_IsEliminateAdverseEffect"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Update_IsEliminateAdverseEffect"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Removes one page by RowID, giving the builder a single name/value pair. True only means the
    ''' command ran, so a RowID with no row still returns True. The command runs on the shared
    ''' connection and transaction, so a rollback on Transaction_ undoes the delete.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command

        Try

            Dim ParamName_(0) As Object
            ParamName_(0) = RowID

            Dim ParamValue_(0) As Object
            ParamValue_(0) = RowID_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ParamName_, ParamValue_)
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300
            cmd_.ExecuteNonQuery()

            ReturnValue_ = True
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Delete_"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes every page of one account book in a single command, with BN_AccountBook_ID as the
    ''' only pair given to the builder. A book with no pages still yields True.
    ''' </summary>
    Public Function Delete_By_BN_AccountBook_ID(ByVal BN_AccountBook_ID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False 'Set Return Value
        Dim cmd_ As New SqlClient.SqlCommand 'Sql Command

        Try

            Dim ParamName_(0) As Object
            ParamName_(0) = BN_AccountBook_ID

            Dim ParamValue_(0) As Object
            ParamValue_(0) = BN_AccountBook_ID_

            cmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ParamName_, ParamValue_)
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300
            cmd_.ExecuteNonQuery()

            ReturnValue_ = True
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Delete_By_BN_AccountBook_ID"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Delete_By_BN_AccountBook_ID"
            End With

        Finally
            cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads one page row with all its columns, using a connection of its own rather than the
    ''' shared one. A RowID that matches nothing yields an empty table that still has the adapter's
    ''' columns. A failure before Fill leaves the DataSet with no tables, and the caller then gets a
    ''' new, column-less DataTable.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DT_ As New DataSet 'Set Return Value
        Dim Adapter_ As New SqlClient.SqlDataAdapter 'Sql Adapter
        ' This is a separate connection from Connection_. It is opened inside the Try and, in the
        ' Finally, closed only if it reached the Open state.
        Dim Cn_ As New SqlConnection(PublicVariables.CnString) 'Sql Connection
        Dim Cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try

            Cn_.Open()

            ' Build_SelectAll_Command receives the filter text containing @RowID, and the value is
            ' added as a parameter after the connection is assigned.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            ' 2000 seconds, far above the 300 used by Insert_ and the delete methods.
            Cmd_.CommandTimeout = 2000
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(DT_)

        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With

        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            ' The Finally runs on both success and failure, so this method never leaves its own
            ' connection open.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Fill on a DataSet creates its table even for zero rows, so Tables.Count is 0 only when
        ' an exception stopped Fill. The caller then receives an empty DataTable rather than
        ' Nothing.
        If DT_.Tables.Count = 0 Then Return New DataTable
        Return DT_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the pages of one account book for the current company, filtered by active state and by
    ''' the extra SQL in Where_. Each row carries the page's transaction date and amounts, plus the
    ''' names of the users who inserted and last updated it. The inner select is wrapped in an outer
    ''' select so that Where_ can filter on these computed columns as well as on page columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_AccountBook_ID_ As Long, _
                               ByVal Where_ As String) As DataTable
        Dim DT_ As New DataSet 'Set Return Value
        Dim Adapter_ As New SqlClient.SqlDataAdapter 'Sql Adapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString) 'Sql Connection
        Dim Cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try

            ' Enums.IsActive.All, and any value not listed, leave the filter empty. The other two
            ' cases add a condition that starts with "and" so it can follow the inner query's
            ' WHERE lines directly.
            Dim IsActiveStr As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveStr = ""
                Case Enums.IsActive.Is_Active
                    IsActiveStr = "and (A.IsActive=1)"
                Case Enums.IsActive.Is_Not_Active
                    IsActiveStr = "and (A.IsActive=0)"
            End Select

            Dim Sql_1_ As String = ""
            Sql_1_ &= "SELECT A.*" & vbNewLine
            Sql_1_ &= ",AT.FDate AS BN_AccountTransaction_FDate" & vbNewLine
            Sql_1_ &= ",AT.InPrice" & vbNewLine
            Sql_1_ &= ",AT.OutPrice" & vbNewLine
            Sql_1_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Sql_1_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Sql_1_ &= "FROM BN_AccountBookPage A " & vbNewLine
            ' The LEFT JOIN keeps pages that have no transaction, with null FDate, InPrice and
            ' OutPrice. A page with two transactions appears twice, once per transaction, so the
            ' row count can exceed the page count.
            Sql_1_ &= "LEFT JOIN BN_AccountTransaction AT ON AT.BN_AccountBookPage_ID = A.RowID" & vbNewLine
            ' Two joins to SC_UserInfo under different aliases give separate names for the
            ' inserting and the updating user. A user RowID with no match yields a null name and
            ' does not drop the page.
            Sql_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Sql_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' The company value comes from PublicVariables.CurrentCompanyInfo_ below, not from a
            ' parameter, so pages of other companies are removed inside the inner query.
            Sql_1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_1_ &= "AND (A.BN_AccountBook_ID = @BN_AccountBook_ID)" & vbNewLine
            Sql_1_ &= IsActiveStr & vbNewLine

            Dim Sql_2_ As String = ""
            ' READ UNCOMMITTED lets this read see rows that other connections have not committed,
            ' including writes still pending on Transaction_. It also avoids waiting on those
            ' writers' locks.
            Sql_2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_2_ &= "SELECT * FROM " & vbNewLine
            ' The inner select becomes derived table Q, so Where_ refers to columns by their
            ' output names, such as InsertedBy_N or BN_AccountTransaction_FDate, without an A or
            ' AT prefix.
            Sql_2_ &= "(" & Sql_1_ & ")Q" & vbNewLine
            Sql_2_ &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended as raw text after WHERE (1=1), so it must be empty or begin with
            ' AND. For example, " AND (Serial >= 100)" keeps pages from serial 100 upward.
            Sql_2_ &= Where_ & vbNewLine
            Sql_2_ &= "" & vbNewLine

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_2_

                With .Parameters
                    ' Only the company and book IDs travel as parameters; IsActiveStr and Where_
                    ' are part of the command text itself.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_AccountBook_ID", BN_AccountBook_ID_)
                End With
            End With
            ' Fill runs the command and stores the result as the DataSet's first table, which is
            ' what the method returns.
            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(DT_)

        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Tables.Count is 0 only when an exception came before or inside Fill; that case returns
        ' an empty DataTable.
        If DT_.Tables.Count = 0 Then Return New DataTable
        Return DT_.Tables(0)
    End Function

    ''' <summary>
    ''' Finds the free page with the lowest serial for an account and a book type. The page must be
    ''' neither used nor void, and its book neither finished nor void. Returns a table with at most
    ''' one row holding all page columns. An empty table means either that no such page exists or
    ''' that the query failed.
    ''' </summary>
    Public Function Get_Next_Serial(ByVal BN_Account_ID_ As Long, ByVal BN_Fix_AccountBookType_ID_ As Integer) As DataTable
        Dim DT_ As New DataTable 'Set Return Value
        Dim Adapter_ As New SqlClient.SqlDataAdapter 'Sql Adapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString) 'Sql Connection
        Dim Cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try

            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT TOP 1 A.*" & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            ' Because the WHERE clause tests AB columns, pages whose book row is missing drop out,
            ' so this LEFT JOIN keeps the same rows an inner join would.
            SqlStr_ &= "LEFT JOIN BN_AccountBook AB ON A.BN_AccountBook_ID = AB.RowID" & vbNewLine
            SqlStr_ &= "WHERE (AB.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            ' SQL Server converts 'False' to 0 when comparing it with a bit column, so this
            ' matches pages whose IsUsed is 0. A null IsUsed does not match.
            SqlStr_ &= "AND (A.IsUsed = 'False')" & vbNewLine
            SqlStr_ &= "AND (A.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.IsFinished = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.BN_Fix_AccountBookType_ID = @BN_Fix_AccountBookType_ID)" & vbNewLine
            ' With TOP 1, ascending order picks the smallest serial. For free pages 1002, 1003 and
            ' 1004 across the account's open books of this type, the row for 1002 comes back.
            ' IsBanned is not tested, so the returned page can be a banned one.
            SqlStr_ &= "ORDER BY A.Serial ASC" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                With .Parameters
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@BN_Fix_AccountBookType_ID", BN_Fix_AccountBookType_ID_)
                End With
            End With

            Adapter_.SelectCommand = Cmd_
            ' Filling a DataTable adds columns and rows directly. On failure, DT_ stays the empty
            ' table created at the start and is still returned.
            Adapter_.Fill(DT_)

        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Next_Serial"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_Next_Serial"
            End With

        Finally
            ' Setting Cmd_ to Nothing only drops the reference; the connection is what gets closed
            ' here.
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return DT_
    End Function

    ''' <summary>
    ''' Looks up one specific serial under the same rules as Get_Next_Serial and returns its full
    ''' page row, from which the caller reads RowID. An empty table means the serial does not exist
    ''' for this account and type, that its page or book is used, void or finished, or that the
    ''' query failed.
    ''' </summary>
    Public Function Get_RowID_By_Serial(ByVal BN_Account_ID_ As Long, ByVal BN_Fix_AccountBookType_ID_ As Integer, ByVal Serial_ As Double) As DataTable
        Dim DT_ As New DataTable 'Set Return Value
        Dim Adapter_ As New SqlClient.SqlDataAdapter 'Sql Adapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString) 'Sql Connection
        Dim Cmd_ As New SqlClient.SqlCommand 'Sql Command
        Try

            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT TOP 1 A.*" & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "LEFT JOIN BN_AccountBook AB ON A.BN_AccountBook_ID = AB.RowID" & vbNewLine
            SqlStr_ &= "WHERE (AB.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            ' Serial_ is a Double, so the serial is compared as a number. When two open books of
            ' the same account and type hold the same free serial, TOP 1 returns one of them, and
            ' ordering by Serial does not decide which.
            SqlStr_ &= "AND (A.Serial = @Serial)" & vbNewLine
            SqlStr_ &= "AND (A.IsUsed = 'False')" & vbNewLine
            SqlStr_ &= "AND (A.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.IsFinished = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.BN_Fix_AccountBookType_ID = @BN_Fix_AccountBookType_ID)" & vbNewLine
            SqlStr_ &= "ORDER BY A.Serial ASC" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                With .Parameters
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@BN_Fix_AccountBookType_ID", BN_Fix_AccountBookType_ID_)
                    .AddWithValue("@Serial", Serial_)
                End With
            End With

            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(DT_)

        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_RowID_By_Serial"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_RowID_By_Serial"
            End With

        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return DT_
    End Function

    ''' <summary>
    ''' Counts the pages of one book that are neither used nor void; banned pages are included.
    ''' Returns -1 when the query fails, and callers must tell that apart from a genuine 0.
    ''' </summary>
    Public Function Get_Count_UsablePage(ByVal BN_AccountBook_ID_ As Long) As Integer
        Dim ReturnValue_ As Integer = -1
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.BN_AccountBook_ID = @BN_AccountBook_ID)" & vbNewLine
            SqlStr_ &= "AND (A.IsUsed = 'False')" & vbNewLine
            SqlStr_ &= "AND (A.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@BN_AccountBook_ID", BN_AccountBook_ID_)
            End With

            ' ExecuteScalar returns the COUNT(*) value, which goes to GetNumericValue with -1 as
            ' the fallback before conversion to Integer.
            ReturnValue_ = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar(), -1))
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Count_UsablePage"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_Count_UsablePage"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
        Return ReturnValue_
    End Function

    ''' <summary>
    ''' Returns the book ID of one page, or -1 when the query fails. For a RowID with no row,
    ''' ExecuteScalar returns Nothing, which goes to GetNumericValue with -1 as the fallback.
    ''' </summary>
    Public Function Get_BN_AccountBook_ID(ByVal RowID_ As Long) As Long
        Dim ReturnValue_ As Long = -1
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.BN_AccountBook_ID " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Convert.ToInt64 gives the Long that the method's signature returns.
            ReturnValue_ = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar(), -1))
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_BN_AccountBook_ID"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_BN_AccountBook_ID"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
        Return ReturnValue_
    End Function
    ''' <summary>
    ''' Counts the pages of one book flagged as used, whether or not they are also void; unlike
    ''' Get_Count_UsablePage, it does not test IsVoid. For example, a 50-page book with 12 used
    ''' pages, 3 of them void, gives 12. Returns -1 on failure.
    ''' </summary>
    Public Function Get_Count_UsedPage(ByVal BN_AccountBook_ID_ As Long) As Integer
        Dim ReturnValue_ As Integer = -1
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.BN_AccountBook_ID = @BN_AccountBook_ID)" & vbNewLine
            SqlStr_ &= "AND (A.IsUsed = 'True')" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@BN_AccountBook_ID", BN_AccountBook_ID_)
            End With

            ReturnValue_ = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar(), -1))
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Count_UsedPage"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_Count_UsedPage"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
        Return ReturnValue_
    End Function

    ''' <summary>
    ''' Reads the IsUsed flag of one page on a separate connection. There is no Return after End
    ''' Try, so after a caught exception the function ends with its default value, False. A False
    ''' result therefore does not prove that the page exists or that the read succeeded.
    ''' </summary>
    Public Function Get_IsUsed(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.IsUsed " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' GetBooleanValue receives the scalar, which is Nothing for a missing row, with False
            ' as the fallback.
            ReturnValue_ = WelmeviaValidation.Validating.GetBooleanValue(cmd_.ExecuteScalar(), False)
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_IsUsed"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_IsUsed"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same shape as Get_IsUsed, for the IsBanned flag. Caught failures return the default False,
    ''' and a missing page is handed to GetBooleanValue with False as the fallback, so False cannot
    ''' tell an unbanned page from an unknown one.
    ''' </summary>
    Public Function Get_IsBanned(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.IsBanned " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ReturnValue_ = WelmeviaValidation.Validating.GetBooleanValue(cmd_.ExecuteScalar(), False)
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_IsBanned"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_IsBanned"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the BanReason text of one page. An empty string is both the fallback handed to
    ''' GetStringValue for a missing row or null value and the initial value returned after a caught
    ''' failure.
    ''' </summary>
    Public Function Get_BanReason(ByVal RowID_ As Long) As String
        Dim ReturnValue_ As String = ""
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.BanReason " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ReturnValue_ = WelmeviaValidation.Validating.GetStringValue(cmd_.ExecuteScalar(), "")
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_BanReason"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_BanReason"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
        Return ReturnValue_
    End Function

    ''' <summary>
    ''' Reads IsReturned the same way. False is also what a caught exception produces, because the
    ''' function then ends without a Return.
    ''' </summary>
    Public Function Get_IsReturned(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.IsReturned " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ReturnValue_ = WelmeviaValidation.Validating.GetBooleanValue(cmd_.ExecuteScalar(), False)
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_IsReturned"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_IsReturned"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads the IsEliminateAdverseEffect flag, with the same False-on-failure result as the other
    ''' single-flag readers.
    ''' </summary>
    Public Function Get_IsEliminateAdverseEffect(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue_ As Boolean = False
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT A.IsEliminateAdverseEffect " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ReturnValue_ = WelmeviaValidation.Validating.GetBooleanValue(cmd_.ExecuteScalar(), False)
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_IsEliminateAdverseEffect"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_IsEliminateAdverseEffect"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Counts banned pages across all of an account's books that are neither finished nor void. It
    ''' ignores the book type and the page's own used and void flags. Returns -1 on failure.
    ''' </summary>
    Public Function Get_Count_IsBanned(ByVal BN_Account_ID_ As Long) As Integer
        Dim ReturnValue_ As Integer = -1
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
            SqlStr_ &= "FROM BN_AccountBookPage A" & vbNewLine
            ' As in Get_Next_Serial, the WHERE tests on AB remove pages without a matching book,
            ' so this join behaves as an inner join.
            SqlStr_ &= "LEFT JOIN BN_AccountBook AB ON A.BN_AccountBook_ID = AB.RowID" & vbNewLine
            SqlStr_ &= "WHERE (AB.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            SqlStr_ &= "AND (AB.IsFinished = 'False')" & vbNewLine
            SqlStr_ &= "AND (AB.IsVoid = 'False')" & vbNewLine
            SqlStr_ &= "AND (A.IsBanned = 'True')" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_

                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            ReturnValue_ = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar(), -1))
            Return ReturnValue_
        Catch ex As System.Data.SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Count_IsBanned"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ + "Get_Count_IsBanned"
            End With

        Finally
            cmd_ = Nothing

            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
        Return ReturnValue_
    End Function

End Class
End Namespace
