#Region "Option"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common
Imports ERP_Common.PublicVariables


#End Region

Namespace Treasury
    ''' <summary>
    ''' Reads and writes cheque book page rows for the current company, with each row holding a
    ''' serial number and a void flag under one cheque book. Insert_, Update_ and Delete_ run on the
    ''' caller's Connection and Transaction, so those must be assigned through the first constructor
    ''' or the properties before any write. The select and check methods ignore those properties:
    ''' each opens its own connection from PublicVariables.CnString and closes it in Finally. Every
    ''' method catches SqlException, passes it to ErrSql, and then returns False, -1 or an empty
    ''' DataTable. Select_NotUsedPages and IsExist_In_TR_ChequePayH decide whether a page is in use
    ''' by looking for TR_ChequePayH rows that point at it.
    ''' </summary>
    Public Class TR_ChequeBookPage

#Region "Sql_Column"
        ''' <summary>
        ''' The builder-based commands take the table name from this constant, but the hand-written
        ''' queries below spell TR_ChequeBookPage out, so renaming the table means changing both.
        ''' </summary>
        Public Const TableName_ As String = "TR_ChequeBookPage"

        ''' <summary>
        ''' Each constant is used as a column name by the builders, and RowID is also used with an
        ''' "@" prefix as a parameter name in Update_ and Select_By_RowID.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const TR_ChequeBook_ID As String = "TR_ChequeBook_ID"
        Public Const Serial As String = "Serial"
        Public Const IsVoid As String = "IsVoid"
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
#End Region

#Region "Sql_Transaction"
        ''' <summary>
        ''' Only the write methods use these two properties. The reads run on separate connections
        ''' under READ UNCOMMITTED, so they may see rows this transaction has written but not yet
        ''' committed.
        ''' </summary>
        Public Property Transaction() As SqlClient.SqlTransaction
        Public Property Connection() As SqlClient.SqlConnection
#End Region

#Region "Simple Sub New..."
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction = _Transaction
            Connection = _Connection
        End Sub


        ''' <summary>
        ''' With this constructor, Transaction and Connection stay unset until assigned, so only the
        ''' read and check methods can be used straight away.
        ''' </summary>
        Public Sub New()

        End Sub


#End Region

#Region "Sql_Command_Insert"

        ''' <summary>
        ''' Adds one page under a cheque book, stamping the current company, user, Farsi date and
        ''' formatted time. IsVoid and RowDesc are not written here. Returns True only when the
        ''' insert reports at least one affected row, and False after a SqlException that ErrSql has
        ''' shown. Exceptions of other types pass to the caller.
        ''' </summary>
        Public Function Insert_(ByVal TR_ChequeBook_ID_ As Long _
                                , ByVal Serial_ As Double _
                                ) As Boolean

            Dim flag_ As Boolean = False
            ' The builder replaces this placeholder command, and Finally disposes whichever
            ' command the variable holds at that point.
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try
                Dim CurrentCompanyID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim EnterByUserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim EnterByDate_ As String = strFarsiDate()
                Dim EnterTime_ As String = MyFormatTime()

                ' Names and values are matched by position, so this array and ColumnValue_ must
                ' keep the same order and length.
                Dim ColumnName_() As Object = {
                                    GN_Company_ID, _
                                    TR_ChequeBook_ID, _
                                    Serial, _
                                    InsertedBy, _
                                    FDateInsert, _
                                    FTimeInsert _
                                    }
                Dim ColumnValue_() As Object = {
                                    CurrentCompanyID_, _
                                    TR_ChequeBook_ID_, _
                                    Serial_, _
                                    EnterByUserID_, _
                                    EnterByDate_, _
                                    EnterTime_ _
                                   }
                Sql_Command_ = Build_Insert_Command(TableName_, ColumnName_, ColumnValue_)

                ' The builder's command has no connection of its own, so it is attached to the
                ' caller's connection and transaction before it runs.
                Sql_Command_.Connection = Connection
                Sql_Command_.Transaction = Transaction

                If Sql_Command_.ExecuteNonQuery > 0 Then
                    flag_ = True
                End If

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
            End Try

            Return flag_
        End Function

#End Region

#Region "Sql_Command_Update"

        ''' <summary>
        ''' Overwrites IsVoid, RowDesc and Serial of a single row found by RowID and stamps the
        ''' updating user, date and time. The company and cheque book of the row are left unchanged.
        ''' Returns True only when a row was matched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal Serial_ As Double _
                                , ByVal IsVoid_ As Boolean _
                                , ByVal RowDesc_ As String _
                                ) As Boolean

            Dim flag_ As Boolean = False
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try
                Dim CurrentUserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim ChangebyDate_ As String = strFarsiDate()
                Dim ChangeTime_ As String = MyFormatTime()
                ' Values with this prefix reach the builder as SQL expressions, so the server
                ' fills in the time and increments the version. For example, a row at
                ' RowUpdateVersion 3 is saved as 4.
                Dim ChangeDatetime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' This array is matched by position to FieldValue_, so the two must be reordered
                ' together.
                Dim ColumnName_() As Object = {
                                    IsVoid, _
                                    RowDesc, _
                                    Serial, _
                                    UpdatedBy, _
                                    FDateUpdate, _
                                    FTimeUpdate, _
                                    UpdateServerDateTime, _
                                    RowUpdateVersion _
                                    }

                Dim FieldValue_() As Object = {
                                    IsVoid_, _
                                    RowDesc_, _
                                    Serial_, _
                                    CurrentUserID_, _
                                    ChangebyDate_, _
                                    ChangeTime_, _
                                    ChangeDatetime_, _
                                    RowUpdateVersion_ _
                                   }

                ' The condition names @RowID, which the builder does not supply, so the parameter
                ' is added by hand once the command is built.
                Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"
                Sql_Command_ = Build_Update_Command(TableName_, ColumnName_, FieldValue_, Where_)

                Sql_Command_.Connection = Connection
                Sql_Command_.Transaction = Transaction

                ' The parameter name must match the one written into Where_ exactly, or the update
                ' fails with an undeclared-variable error.
                Sql_Command_.Parameters.AddWithValue("@" & RowID, RowID_)

                If Sql_Command_.ExecuteNonQuery > 0 Then
                    flag_ = True
                End If

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
            End Try
            Return flag_
        End Function

#End Region

#Region "Sql_Command_Delete"

        ''' <summary>
        ''' Deletes every page of a cheque book by matching TR_ChequeBook_ID, not a single row.
        ''' Returns True whenever no SqlException occurs, even if no rows were removed.
        ''' </summary>
        Public Function Delete_(ByVal TR_ChequeBook_ID_ As Long _
                                ) As Boolean

            Dim flag_ As Boolean = False
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try

                Dim ColumnName_() As Object = {
                                    TR_ChequeBook_ID _
                                    }

                Dim ColumnValue_() As Object = {
                                    TR_ChequeBook_ID_ _
                                   }

                Sql_Command_ = Build_Delete_Command(TableName_, ColumnName_, ColumnValue_)

                Sql_Command_.Connection = Connection
                Sql_Command_.Transaction = Transaction

                ' The affected-row count is not checked, so an empty cheque book still gives True.
                Sql_Command_.ExecuteNonQuery()
                flag_ = True

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
            End Try
            Return flag_
        End Function
#End Region

#Region "Sql_Command_Select ( By_RowID )"
        'Return just one row by its primary key
        Public Function Select_By_RowID(ByVal RowID_ As Long _
                              ) As DataTable

            Dim Data_Set_ As New DataSet
            Dim Data_Adapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try

                Connection_.Open()

                Sql_Command_ = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)

                Sql_Command_.Connection = Connection_

                Sql_Command_.Parameters.AddWithValue("@" & RowID, RowID_)

                Data_Adapter_.SelectCommand = Sql_Command_
                Data_Adapter_.Fill(Data_Set_)

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
                Data_Adapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            ' After a SqlException, Fill never runs and the DataSet has no tables, so callers get
            ' an empty table rather than Nothing.
            If Data_Set_.Tables.Count = 0 Then Return New DataTable
            Return Data_Set_.Tables(0)
        End Function

#End Region

#Region "Sql_Command_Select ( All_ )"

        ''' <summary>
        ''' Lists the pages of one cheque book for the current company, together with the FDate1,
        ''' FDate2 and Tot columns of the linked payment header and the names of the inserting and
        ''' updating users. Because the join to TR_ChequePayH is a LEFT JOIN, an unused page comes
        ''' back once with nulls in those columns. A page referenced by two headers comes back
        ''' twice.
        ''' </summary>
        Public Function Select_All(ByVal TR_ChequeBook_ID_ As Long _
                                   , ByVal Where_ As String _
                                   ) As DataTable

            Dim Data_Set_ As New DataSet
            Dim Data_Adapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try

                Dim Sql_Column_Stmt_ As String = ""
                Sql_Column_Stmt_ &= "SELECT A.*" & vbCrLf
                Sql_Column_Stmt_ &= ",CPH.FDate1" & vbCrLf
                Sql_Column_Stmt_ &= ",CPH.FDate2" & vbCrLf
                Sql_Column_Stmt_ &= ",CPH.Tot" & vbCrLf
                Sql_Column_Stmt_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql_Column_Stmt_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql_Column_Stmt_ &= "FROM TR_ChequeBookPage A " & vbCrLf
                Sql_Column_Stmt_ &= "LEFT JOIN TR_ChequePayH CPH ON A.RowID = CPH.TR_ChequeBookPage_ID" & vbCrLf
                Sql_Column_Stmt_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_Column_Stmt_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql_Column_Stmt_ &= "WHERE (1=1)" & vbCrLf
                Sql_Column_Stmt_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_Column_Stmt_ &= "AND (A.TR_ChequeBook_ID = @TR_ChequeBook_ID)" & vbCrLf
                Sql_Column_Stmt_ &= "" & vbCrLf

                Dim Complete_Sql_Stmt_ As String = ""
                ' The statement runs under READ UNCOMMITTED, so the list can include rows other
                ' sessions have not yet committed.
                Complete_Sql_Stmt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Complete_Sql_Stmt_ &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as Q so that Where_ can filter on computed columns
                ' such as InsertedBy_N or Tot. Where_ is appended after "WHERE (1=1)", so it must
                ' be empty or begin with AND, for example " AND (Q.IsVoid = 0)".
                Complete_Sql_Stmt_ &= "(" & Sql_Column_Stmt_ & ")Q" & vbCrLf
                Complete_Sql_Stmt_ &= "WHERE (1=1) " & vbCrLf
                Complete_Sql_Stmt_ &= "" & Where_ & vbCrLf
                Complete_Sql_Stmt_ &= "" & vbCrLf

                Connection_.Open()

                With Sql_Command_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = Complete_Sql_Stmt_
                    With Sql_Command_
                        ' The company is taken from the current session, not from a parameter, so
                        ' a caller cannot list another company's pages.
                        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .Parameters.AddWithValue("@TR_ChequeBook_ID", TR_ChequeBook_ID_)
                    End With
                End With

                Data_Adapter_.SelectCommand = Sql_Command_
                Data_Adapter_.Fill(Data_Set_)

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
                Data_Adapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            If Data_Set_.Tables.Count = 0 Then Return New DataTable
            Return Data_Set_.Tables(0)
        End Function

#End Region

#Region "Sql_Command_Select NotUsedPages ( All_ )"

        ''' <summary>
        ''' Returns the pages of a cheque book that are not void and that no payment header of the
        ''' company refers to. The header passed as TR_ChequePayH_ID_ is the exception, so when a
        ''' payment is being edited its own page still shows. For example, if page 10 is used only
        ''' by header 5, passing 5 includes page 10, while any other header ID leaves it out.
        ''' </summary>
        Public Function Select_NotUsedPages(ByVal TR_ChequeBook_ID_ As Long _
                                            , ByVal TR_ChequePayH_ID_ As Long _
                                            , ByVal Where_ As String _
                                            ) As DataTable

            Dim Data_Set_ As New DataSet
            Dim Data_Adapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try

                Dim Sql_Column_Stmt_ As String = ""
                Sql_Column_Stmt_ &= "SELECT A.*" & vbCrLf
                Sql_Column_Stmt_ &= "FROM TR_ChequeBookPage A " & vbCrLf
                Sql_Column_Stmt_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_Column_Stmt_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql_Column_Stmt_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_Column_Stmt_ &= "AND (A.TR_ChequeBook_ID = @TR_ChequeBook_ID)" & vbCrLf
                Sql_Column_Stmt_ &= "AND (A.IsVoid = 0)" & vbCrLf
                ' The subquery filters on company but not on cheque book. That is enough here
                ' because it only has to exclude page IDs that are already taken.
                Sql_Column_Stmt_ &= "AND (A.RowID NOT IN(SELECT CPH.TR_ChequeBookPage_ID FROM TR_ChequePayH CPH WHERE (CPH.GN_Company_ID=@GN_Company_ID) AND (CPH.RowID <> @TR_ChequePayH_ID)))" & vbCrLf
                Sql_Column_Stmt_ &= "" & vbCrLf

                Dim Complete_Sql_Stmt_ As String = ""
                Complete_Sql_Stmt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Complete_Sql_Stmt_ &= "SELECT * FROM " & vbCrLf
                Complete_Sql_Stmt_ &= "(" & Sql_Column_Stmt_ & ")Q" & vbCrLf
                Complete_Sql_Stmt_ &= "WHERE (1=1) " & vbCrLf
                ' As in Select_All, Where_ is appended after "WHERE (1=1)" and must begin with AND
                ' when it is not empty.
                Complete_Sql_Stmt_ &= "" & Where_ & vbCrLf
                Complete_Sql_Stmt_ &= "" & vbCrLf

                Connection_.Open()

                With Sql_Command_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = Complete_Sql_Stmt_
                    With Sql_Command_
                        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .Parameters.AddWithValue("@TR_ChequeBook_ID", TR_ChequeBook_ID_)
                        .Parameters.AddWithValue("@TR_ChequePayH_ID", TR_ChequePayH_ID_)
                    End With
                End With

                Data_Adapter_.SelectCommand = Sql_Command_
                Data_Adapter_.Fill(Data_Set_)

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_.Dispose()
                Data_Adapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            If Data_Set_.Tables.Count = 0 Then Return New DataTable
            Return Data_Set_.Tables(0)
        End Function

#End Region

#Region "Sql_Command_IsExist_In_TR_ChequePayH"

        ''' <summary>
        ''' Reports whether any payment header of the current company refers to the given page. The
        ''' result is True when the count is above zero. A SqlException yields False, which callers
        ''' cannot tell apart from "not used".
        ''' </summary>
        Public Function IsExist_In_TR_ChequePayH(ByVal RowID_ As Long _
                           ) As Boolean
            Dim flag_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try
                Dim CurrentCompanyID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim CurrentFinancialYearID_ As Integer = CInt(CurrentFinancialYearInfo_.RowID)

                Dim Sql_Stmt_ As String = ""
                Sql_Stmt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_Stmt_ &= "SELECT COUNT(*) " & vbCrLf
                Sql_Stmt_ &= "FROM TR_ChequePayH A" & vbCrLf
                Sql_Stmt_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_Stmt_ &= "AND (A.TR_ChequeBookPage_ID = @TR_ChequeBookPage_ID)" & vbCrLf
                Sql_Stmt_ &= "" & vbCrLf

                Connection_.Open()
                With Sql_Command_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = Sql_Stmt_
                    With Sql_Command_
                        .Parameters.AddWithValue("@TR_ChequeBookPage_ID", RowID_)
                        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyID_)
                    End With
                End With

                ' ExecuteScalar returns the COUNT value. GetNumericValue converts it to a number,
                ' with 0 as the fallback, before the comparison.
                If CLng(GetNumericValue(Sql_Command_.ExecuteScalar, 0)) > 0 Then
                    flag_ = True
                Else
                    flag_ = False
                End If

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            Return flag_
        End Function

#End Region

#Region "Sql_Command_IsUniquec_"

        ''' <summary>
        ''' Checks that no other page in the same company and cheque book already has this serial,
        ''' skipping the row whose RowID is given so that an edit does not clash with itself.
        ''' Example: if serial 1005 is on row 7, checking row 7 gives a count of 0 and returns True,
        ''' while checking row 8 gives a count of 1 and returns False. To check a new row, pass a
        ''' RowID that matches no existing row.
        ''' </summary>
        Public Function IsUnique_Serial(ByVal Serial_ As Double _
                                       , ByVal TR_ChequeBook_ID_ As Long _
                                       , ByVal RowID_ As Long _
                                       ) As Boolean
            Dim flag_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command_ As New SqlClient.SqlCommand
            Try

                Dim Sql_Stmt_ As String = ""
                Sql_Stmt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_Stmt_ &= "SELECT COUNT(*) " & vbCrLf
                Sql_Stmt_ &= "FROM TR_ChequeBookPage A" & vbCrLf
                Sql_Stmt_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_Stmt_ &= "AND (A.TR_ChequeBook_ID = @TR_ChequeBook_ID)" & vbCrLf
                Sql_Stmt_ &= "AND (A.Serial = @Serial)" & vbCrLf
                Sql_Stmt_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                Sql_Stmt_ &= "" & vbCrLf

                Connection_.Open()
                With Sql_Command_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = Sql_Stmt_
                    With Sql_Command_
                        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .Parameters.AddWithValue("@TR_ChequeBook_ID", TR_ChequeBook_ID_)
                        .Parameters.AddWithValue("@Serial", Serial_)
                        .Parameters.AddWithValue("@RowID", RowID_)
                    End With
                End With

                ' The flag starts as False, so after a SqlException the serial is reported as not
                ' unique.
                If CLng(GetNumericValue(Sql_Command_.ExecuteScalar, 0)) = 0 Then
                    flag_ = True
                Else
                    flag_ = False
                End If

            Catch Sql_Exception As SqlClient.SqlException
                ErrSql(GetFarsiException(Sql_Exception))
            Finally
                Sql_Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            Return flag_
        End Function

#End Region

#Region "Sql_Command_Get_TR_ChequeBook_ID"

        ''' <summary>
        ''' Looks up which cheque book a page belongs to by reusing Select_By_RowID. Returns -1 when
        ''' no row is found or the read failed, because that path yields an empty table. Returns the
        ''' fallback -1 from GetNumericValue when the column cannot be read as a number.
        ''' </summary>
        Public Function Get_TR_ChequeBook_ID(ByVal RowID_ As Long _
                                             ) As Long
            Dim TR_ChequeBook_ID_ As Long = -1

            Dim Data_Table_ As DataTable = Select_By_RowID(RowID_)
            If Data_Table_.Rows.Count > 0 Then
                TR_ChequeBook_ID_ = CLng(GetNumericValue(Data_Table_.Rows(0).Item(TR_ChequeBook_ID), -1))
            End If

            Return TR_ChequeBook_ID_
        End Function

#End Region

    End Class
End Namespace
