Imports System.Data.SqlClient
Imports System.Text
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.General
Imports WelmeviaLibrary.General.Common
Imports WelmeviaLibrary.General.MySetting


Namespace HumanAndOrganization

    ''' <summary>
    ''' Maintains HO_PersonnelPost rows, each linking a GN_Person_GN_Fix_PersonType record to a post
    ''' within the current company. Insert_ stamps the company, the user and the Farsi date and time
    ''' from shared globals. Update_ stamps the updater and times and advances RowUpdateVersion.
    ''' Insert_, Update_ and Delete_ all run on the caller's Connection and Transaction and report
    ''' failure as False, with the details in Err_. The three reads open their own connection from
    ''' CnString: Select_By_RowID and Select_All_ rethrow errors, while
    ''' IsUnique_GN_Person_GN_Fix_PersonType_ID turns any error into False.
    ''' </summary>
    Public Class HO_PersonnelPost

#Region "High-Level Properties"

#Region "Common Table Members"
        ''' <summary>
        ''' Prefix for Err_.ErrRutine. Each method appends its own name to it.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.HumanAndOrganization.HO_PersonnelPost."
        ''' <summary>
        ''' Table and column names are public constants, so callers can address the same columns in
        ''' returned tables.
        ''' </summary>
        Public Const TableName_ As String = "HO_PersonnelPost"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const HO_Post_ID As String = "HO_Post_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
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

#End Region

#Region "Properties"
        ''' <summary>
        ''' Insert_, Update_ and Delete_ enlist in this transaction. It must belong to Connection_
        ''' whenever that connection has a transaction pending.
        ''' </summary>
        Dim Transaction_ As SqlTransaction
        Public Property [Transaction]() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' The write methods never open this connection, so the caller must supply it already open.
        ''' </summary>
        Dim Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property
#End Region

#Region "Methods"

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction Nothing, so only the read methods, which open their
        ''' own connections, work until both are assigned.
        ''' </summary>
        Public Sub New()


        End Sub

#Region "CRUD"

        ''' <summary>
        ''' The caller supplies only the post, the person-type link, the description and the
        ''' identifier. The remaining columns written here come from globals, and IsActive plus the
        ''' update audit columns are left out of the INSERT.
        ''' </summary>
        Public Function Insert_(ByVal HO_Post_ID_ As Int64, _
                               ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, _
                               ByVal RowDesc_ As String, _
                               ByVal UniqueIdentifierValue_ As String _
                               ) As Boolean


            Dim Res_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                ' Company and user come from CurrentCompanyInfo_ and CurrentUserInfo_ at call
                ' time, so both must be loaded before inserting, and the row belongs to whichever
                ' company is current.
                Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Int32 = CurrentUserInfo_.RowID
                ' The insert date and time are stored as the strings returned by
                ' FarsiDate.strFarsiDate and MyFormatTime, not as a DateTime.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' Names and values are paired by position, so the two arrays must stay the same
                ' length and order.
                Dim CN_() As Object = {GN_Company_ID, HO_Post_ID, GN_Person_GN_Fix_PersonType_ID, UniqueIdentifierValue, RowDesc, InsertedBy, FDateInsert, FTimeInsert}
                Dim Val_() As Object = {GN_Company_ID_, HO_Post_ID_, GN_Person_GN_Fix_PersonType_ID_, UniqueIdentifierValue_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_}

                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, CN_, Val_)

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                ' The timeout is in seconds: 300 for writes here, 2000 for the reads below.
                Cmd_.CommandTimeout = 300
                Cmd_.ExecuteNonQuery()
                Res_ = True

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                Cmd_.Dispose()
            End Try

            Return Res_

        End Function


        ''' <summary>
        ''' Changes only IsActive and RowDesc plus the audit columns. The company, post and
        ''' person-type link keep their inserted values.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
                           ByVal RowDesc_ As String, _
                           ByVal IsActive_ As Boolean _
                          ) As Boolean


            Dim Res_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two hold marker-prefixed SQL expression text, GETDATE() and
                ' RowUpdateVersion + 1, instead of plain data values. What reaches the database
                ' depends on how Build_Update_Command treats the marker.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim CN_() As Object = {IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Val_() As Object = {IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The condition names @RowID, which is added to the built command before it
                ' executes.
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, CN_, Val_, "(RowID = @RowID)")

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.CommandTimeout = 300

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                ' The affected-row count is not checked, so an unknown RowID changes nothing and
                ' still returns True.
                Cmd_.ExecuteNonQuery()

                Res_ = True

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Cmd_.Dispose()
            End Try

            Return Res_

        End Function

        ''' <summary>
        ''' Deletes by RowID alone. The result reports only that no exception occurred, not that a
        ''' row was removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim Res_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                Dim CN_() As Object = {RowID}
                Dim Val_() As Object = {RowID_}

                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, CN_, Val_)

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.CommandTimeout = 300
                Cmd_.ExecuteNonQuery()
                Res_ = True

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Cmd_.Dispose()
            End Try

            Return Res_

        End Function


        ''' <summary>
        ''' Returns the table's own columns only, without the joined person and user names that
        ''' Select_All_ adds. An unknown RowID yields an empty table.
        ''' </summary>
        Public Function Select_By_RowID( _
                                         ByVal RowID_ As Int64 _
                                       ) As DataTable

            Dim myDataSet As New DataSet
            Dim myAdapter As New SqlDataAdapter
            ' This separate connection runs the read outside the caller's Transaction.
            Dim cn_ As New SqlConnection(CnString)
            Dim myCommand As New SqlCommand
            Try
                

                cn_.Open()
                myCommand = SQL_Builder.Build_SelectAll_Command(TableName_, " RowID = @RowID")
                myCommand.Connection = cn_
                myCommand.CommandTimeout = 2000
                myCommand.Parameters.AddWithValue("@RowID", RowID_)

                myAdapter.SelectCommand = myCommand
                myAdapter.Fill(myDataSet)

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                myCommand.Dispose()
                myAdapter.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return myDataSet.Tables(0)

        End Function


        ''' <summary>
        ''' Lists the current company's rows for one post, optionally filtered by IsActive and by
        ''' extra text in Where_. The result carries the personnel code, person code and name, and
        ''' the inserting and updating user names.
        ''' </summary>
        Public Function Select_All_( _
                                     ByVal IsActive_ As Enums.IsActive, _
                                     ByVal HO_Post_ID_ As Int64, _
                                     ByVal Where_ As String _
                                   ) As DataTable

            Dim myDataSet As New DataSet
            Dim myAdapter As New SqlDataAdapter
            Dim cn_ As New SqlConnection(CnString)
            Dim myCommand As New SqlCommand

            Try

                Dim Chk_isActive As String = ""

                ' Both adds no activity filter, True keeps rows with IsActive=1 and False keeps
                ' rows with IsActive=0. Any other enum value leaves the filter empty, the same as
                ' Both.
                Select Case IsActive_
                    Case Enums.IsActive.Both
                        Chk_isActive = ""
                    Case Enums.IsActive.True
                        Chk_isActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.False
                        Chk_isActive = "and (A.IsActive=0)"
                End Select


                Dim Str_1_ST As String = ""
                Str_1_ST += "SELECT A.*" & vbCrLf
                Str_1_ST += ",PFPT.RowCode AS Personnel_Code" & vbCrLf
                Str_1_ST += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                Str_1_ST += ",P.RowName AS GN_Person_ID_N" & vbCrLf
                Str_1_ST += ",U1.RowName AS InsertedBy_N" & vbCrLf
                Str_1_ST += ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Str_1_ST += "FROM HO_PersonnelPost A" & vbCrLf
                ' The INNER JOINs drop post rows whose person-type record or person is missing.
                ' The LEFT JOINs keep rows whose user is unknown, leaving InsertedBy_N or
                ' UpdatedBy_N null.
                Str_1_ST += "INNER JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Str_1_ST += "INNER JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Str_1_ST += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Str_1_ST += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Str_1_ST += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_1_ST += "AND (A.HO_Post_ID = @HO_Post_ID)" & vbCrLf
                Str_1_ST &= Chk_isActive & vbCrLf

                Dim Str_2_ST As String = ""

                ' READ UNCOMMITTED lets the read skip waiting on locks, so it can return rows that
                ' another transaction has not yet committed.
                Str_2_ST += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_2_ST += "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ filter on the aliases, such as
                ' Personnel_Code or GN_Person_ID_N. Because Where_ follows WHERE (1=1), it must be
                ' empty or begin with AND or OR, for example "AND Personnel_Code = '12'".
                Str_2_ST += "(" & Str_1_ST & ")Q" & vbCrLf
                Str_2_ST += "WHERE (1=1) " & vbCrLf
                Str_2_ST += Where_ & vbCrLf

                Str_2_ST += "" & vbCrLf

                cn_.Open()

                myCommand.Connection = cn_
                myCommand.CommandTimeout = 2000

                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = Str_2_ST

                With myCommand
                    ' The company filter always comes from the current company global, never from
                    ' the caller.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@HO_Post_ID", HO_Post_ID_)
                End With

                myAdapter.SelectCommand = myCommand
                myAdapter.Fill(myDataSet)

            Catch Ex_Sql As SqlException

                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw

            Finally
                myCommand.Dispose()
                myAdapter.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            ' Returns the first result set. It is empty, but still has its columns, when nothing
            ' matches.
            Return myDataSet.Tables(0)

        End Function

        ''' <summary>
        ''' Counts other rows in the current company that have the same person-type link and post.
        ''' It returns True only when that count is 0, meaning the pair is free.
        ''' </summary>
        Public Function IsUnique_GN_Person_GN_Fix_PersonType_ID( _
                                                                ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, _
                                                                ByVal HO_Post_ID_ As Int64, _
                                                                ByVal RowID_ As Int64 _
                                                                 ) As Boolean

            Dim Res_ As Boolean = False
            Dim cn_ As New SqlConnection(CnString)
            Dim myCommand As New SqlCommand

            Try


                Dim Str_1_ST As String = ""
                Str_1_ST += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_1_ST += "SELECT COUNT(*) " & vbCrLf
                Str_1_ST += "FROM HO_PersonnelPost A" & vbCrLf
                Str_1_ST += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_1_ST += "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                Str_1_ST += "AND (A.HO_Post_ID = @HO_Post_ID)" & vbCrLf
                ' Excluding RowID_ keeps an edited row from clashing with itself. For example,
                ' editing row 7 with RowID_ = 7 ignores row 7, while a new row passes a RowID that
                ' matches no row, so every existing match counts.
                Str_1_ST += "AND (A.RowID <> @RowID)" & vbCrLf
                Str_1_ST += "" & vbCrLf

                cn_.Open()

                myCommand.Connection = cn_
                myCommand.CommandTimeout = 2000

                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = Str_1_ST

                With myCommand

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@HO_Post_ID", HO_Post_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' ExecuteScalar's result goes through GetNumericValue with a default of 0D
                    ' before being converted to Int64.
                    Dim Count_ As Int64 = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar(), 0D))

                    If Count_ = 0 Then Res_ = True Else Res_ = False

                End With

            Catch Ex_Sql As SqlException

                ' Errors are recorded but not rethrown, and Res_ stays False, so a failed check
                ' looks the same as a duplicate.
                Err_.ErrDesc = Ex_Sql.Message
                Err_.ErrNumber = Err().Number & "/" & Ex_Sql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_GN_Person_GN_Fix_PersonType_ID"

            Catch ex_ As Exception

                Err_.ErrDesc = Err().Description
                Err_.ErrNumber = Err().Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_GN_Person_GN_Fix_PersonType_ID"

            Finally
                ' The command is released by setting it to Nothing rather than by Dispose. The
                ' connection is closed only if it was opened.
                myCommand = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return Res_

        End Function

#End Region

#End Region

    End Class

End Namespace
