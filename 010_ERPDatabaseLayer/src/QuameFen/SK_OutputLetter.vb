Namespace QuameFen

    ''' <summary>
    ''' Data-access class for the SK_OutputLetter table. Insert_, Update_ and Delete_ run on the
    ''' connection and transaction the caller supplies. The Select, uniqueness and numbering methods
    ''' each open and close their own connection from ERP_Common.PublicVariables.CnString. Every
    ''' method records failures in the shared ERP_Common.PublicVariables.Err_ object.
    ''' </summary>
    Public Class SK_OutputLetter

#Region "Base Methodes"

        ''' <summary>
        ''' Prefix joined to the method name to fill Err_.ErrRutine, so a recorded error names the
        ''' class and routine it came from, for example "...SK_OutputLetter.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_OutputLetter."

#Region "رشته های مربوط به جدول و فیلدهای جدول"

        ''' <summary>
        ''' Table name handed to the SQL_Builder calls; the Select_All and numbering queries spell
        ''' the table name out literally, so a rename must touch both places.
        ''' </summary>
        Public Const TableName_ As String = "SK_OutputLetter"

        ''' <summary>
        ''' Column-name constants, used as the field lists for the builder calls, where each name is
        ''' paired by array position with its value.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
        Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
        Public Const LetterSubject As String = "LetterSubject"
        Public Const FDate As String = "FDate"
        Public Const LetterNo As String = "LetterNo"
        Public Const ReferenceNo As String = "ReferenceNo"
        Public Const LetterSummary As String = "LetterSummary"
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

#Region "Transactions"

        ''' <summary>
        ''' Transaction used by Insert_, Update_ and Delete_; it stays Nothing unless set through
        ''' the two-argument constructor or this property.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Connection used by Insert_, Update_ and Delete_; it is never opened or closed here, so
        ''' it must already be open and must own the Transaction above.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Binds this instance to an open connection and its transaction so several writes can
        ''' commit or roll back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, which suits only the Select, uniqueness,
        ''' numbering and CanEdit/CanDelete methods, since they build their own connections.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#End Region

#Region "Command Methodes"

#Region "مواردی که به ساختار جداول بستگی دارند"

#Region "Insert"
        ''' <summary>
        ''' Inserts one letter row and returns True only when at least one row was written. On any
        ''' exception it records the error in Err_ and returns False instead of throwing, so callers
        ''' must test the result and read Err_.
        ''' </summary>
        Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Object,
                                ByVal SC_UserInfo_ID_ As Object,
                                ByVal LetterSubject_ As String,
                                ByVal FDate_ As String,
                                ByVal LetterNo_ As String,
                                ByVal ReferenceNo_ As String,
                                ByVal LetterSummary_ As String,
                                ByVal RowDesc_ As String,
                                ByVal UniqueIdentifierValue_ As String) As Boolean


            Dim RetVal As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand

            Try


                ' -1 is the caller's sign for "no value"; it is swapped for DBNull so the column
                ' is stored as NULL rather than as -1.
                If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                    GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
                End If
                If SC_UserInfo_ID_ = -1 Then
                    SC_UserInfo_ID_ = DBNull.Value
                End If

                ' Company, inserting user, insert date and insert time come from the current
                ' session and library helpers, not from the caller, so every row is stamped with
                ' whoever is logged in.
                Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                'بدست آوردن دستور ثبت رکورد جدید در جدول مربوطه و افزودن پارامترها به آن 
                'به همراه مقادیر مورد نظر برای ثبت
                Dim FieldsNameDBNull() As Object = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID, SC_UserInfo_ID, LetterSubject, FDate, LetterNo, ReferenceNo, LetterSummary,
                RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                ' This array must stay in the same order and length as FieldsNameDBNull. A value
                ' shifted by one slot would be written into the neighbouring column.
                Dim FieldsValueDBNull() As Object = {GN_Company_ID_, GN_Person_GN_Fix_PersonType_ID_, SC_UserInfo_ID_, LetterSubject_, FDate_, LetterNo_, ReferenceNo_, LetterSummary_,
    RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsNameDBNull, FieldsValueDBNull)

                ' The builder's command carries no connection, so the instance connection and
                ' transaction are attached before execution; with Nothing set here, execution
                ' fails and lands in the Catch blocks.
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                ' Zero affected rows leaves RetVal False without recording any error in Err_.
                Dim effects As Integer = Command_.ExecuteNonQuery()
                If effects > 0 Then
                    RetVal = True
                End If

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    ' Combines the VB Err.Number with the SqlException's ErrorCode as
                    ' "number/code" text.
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                ' Runs on success and failure alike, disposing whichever command Command_ holds at
                ' that point.
                Command_.Dispose()

            End Try

            Insert_ = RetVal

        End Function

#End Region

#Region "Update"
        ''' <summary>
        ''' Updates the editable columns of the row with RowID_ and returns True only when a row was
        ''' changed. A RowID that matches nothing returns False with no error recorded. Company,
        ''' InsertedBy and the insert stamps are not in the field list and so are left untouched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long,
                        ByVal GN_Person_GN_Fix_PersonType_ID_ As Object,
                        ByVal SC_UserInfo_ID_ As Object,
                        ByVal LetterSubject_ As String,
                        ByVal FDate_ As String,
                        ByVal LetterNo_ As String,
                        ByVal ReferenceNo_ As String,
                        ByVal LetterSummary_ As String,
                        ByVal RowDesc_ As String) As Boolean

            Dim RetVal As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand

            Try


                ' Same -1-to-NULL rule as Insert_, so callers clear a link by passing -1.
                If GN_Person_GN_Fix_PersonType_ID_ = -1 Then
                    GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
                End If
                If SC_UserInfo_ID_ = -1 Then
                    SC_UserInfo_ID_ = DBNull.Value
                End If

                Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are strings holding a "<<Sql_Keyword>>" prefix followed by SQL
                ' text, not plain data. Each server write time comes from GETDATE(), and
                ' RowUpdateVersion grows by one from its stored value on every successful update,
                ' e.g. 3 becomes 4.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsName() As Object = {GN_Person_GN_Fix_PersonType_ID, SC_UserInfo_ID, LetterSubject, FDate, LetterNo, ReferenceNo, LetterSummary,
                    RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                ' Must line up position by position with FieldsName above.
                Dim FieldsValue() As Object = {GN_Person_GN_Fix_PersonType_ID_, SC_UserInfo_ID_, LetterSubject_, FDate_, LetterNo_, ReferenceNo_, LetterSummary_,
                        RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' The WHERE text names @RowID, which the builder does not supply; it is added
                ' after the command is built.
                Dim UpdateWhere_ As String = "(RowID = @RowID)"

                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, UpdateWhere_)

                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                ' Without this parameter the command fails, because the WHERE clause refers to
                ' @RowID.
                Command_.Parameters.AddWithValue("@RowID", RowID_)

                Dim effects As Integer = Command_.ExecuteNonQuery()
                If effects > 0 Then
                    RetVal = True
                End If

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                Command_.Dispose()

            End Try

            Update_ = RetVal

        End Function

#End Region
#Region "Delete"
        ''' <summary>
        ''' Deletes the row whose RowID equals RowID_, using the instance connection and
        ''' transaction. It returns True if at least one row went, and False when nothing matched or
        ''' when an error was recorded in Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim RetVal As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand

            Try

                ' A one-entry name/value pair that the delete builder receives as its match
                ' condition.
                Dim FieldsName() As Object = {RowID}
                Dim FieldsValue() As Object = {RowID_}

                ' بدست آوردن دستور حذف رکورد و افزودن پارامترهای مورد نظر برای آن
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)

                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                Dim effects As Integer = Command_.ExecuteNonQuery()

                If effects > 0 Then
                    RetVal = True
                End If

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Finally
                Command_.Dispose()

            End Try

            Delete_ = RetVal

        End Function
#End Region

#Region "Select"
        ''' <summary>
        ''' Reads the full row for RowID_ on a separate connection, outside the instance
        ''' transaction. It returns an empty table when nothing matches. Unlike the write methods,
        ''' it records the error and then rethrows, so callers see exceptions.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim ds As New DataSet
            Dim adp As New SqlClient.SqlDataAdapter
            Dim Conn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand

            Try
                Conn.Open()

                ' The filter is passed as text containing @RowID, and the value is bound as a
                ' parameter just after.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command_.Connection = Conn
                Command_.Parameters.AddWithValue("@RowID", RowID_)

                adp.SelectCommand = Command_
                adp.Fill(ds)

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw

            Finally
                Command_.Dispose()
                adp.Dispose()
                ' Closes the connection only if Open succeeded; a failure to open leaves it closed
                ' already.
                If Conn.State = ConnectionState.Open Then Conn.Close()

            End Try

            ' Reached only when no exception was thrown, since both Catch blocks rethrow; the
            ' adapter's first table holds the result.
            Return ds.Tables(0)

        End Function


        ''' <summary>
        ''' Lists letters for the current company with code and name columns from the joined tables,
        ''' applying optional filters. Person and user filters are skipped when their argument is
        ''' -1. SearchDocs_ chooses a date range, a LetterNo range or no range. Where_ is appended
        ''' as raw SQL after "WHERE (1=1)", so it must be empty or start with AND, and it may refer
        ''' to the alias columns such as InsertedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                   ByVal IsFilterTop100_ As Boolean,
                                   ByVal GN_Person_GN_Fix_PersonType_ID_ As Long,
                                   ByVal SC_UserInfo_ID_ As Long,
                                   ByVal FDate_1_ As String,
                                   ByVal FDate_2_ As String,
                                   ByVal DocNo_1_ As Long,
                                   ByVal DocNo_2_ As Long,
                                   ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs,
                                   ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim adp As New SqlClient.SqlDataAdapter
            Dim Conn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand

            Try

                ' Maps the IsActive choice to an extra AND clause. _All adds nothing, so both
                ' active and inactive rows are returned.
                Dim StrIsActive As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._All
                        StrIsActive = ""
                    Case ERP_Common.Enums.IsActive.IsActive
                        StrIsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.IsDeactive
                        StrIsActive = "and (A.IsActive=0)"
                End Select

                Dim str_Q1 As String = ""
                str_Q1 &= "SELECT " & vbCrLf
                ' With TOP, the ORDER BY is placed inside this inner query (see below), so the 100
                ' rows kept are those with the highest RowID.
                If IsFilterTop100_ = True Then
                    str_Q1 &= "TOP(100)" & vbCrLf
                End If
                str_Q1 &= "A.*" & vbCrLf
                str_Q1 &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                str_Q1 &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
                str_Q1 &= ",U3.RowName AS SC_UserInfo_ID_N" & vbCrLf

                str_Q1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                str_Q1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                str_Q1 &= "FROM SK_OutputLetter A " & vbCrLf
                ' LEFT JOINs keep letters whose person or user links are NULL; the related code
                ' and name columns simply come back NULL.
                str_Q1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                str_Q1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                str_Q1 &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID = U3.RowID" & vbCrLf

                str_Q1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                str_Q1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' "1=1" lets every later condition begin with AND, whether or not earlier ones
                ' were added.
                str_Q1 &= "WHERE (1=1)" & vbCrLf
                str_Q1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    str_Q1 &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                End If

                If SC_UserInfo_ID_ <> -1 Then
                    str_Q1 &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                End If

                ' BETWEEN includes both ends. For example, @FDate_1 and @FDate_2 set to the same
                ' value match exactly that date. SearchDocs_All, or any other value, adds no
                ' range.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_FDate
                        str_Q1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_DocNo
                        str_Q1 &= "AND (A.LetterNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_All
                End Select

                str_Q1 &= StrIsActive & vbCrLf
                ' SQL Server rejects ORDER BY inside a derived table unless TOP is present, so the
                ' ordering goes here only in the TOP case and otherwise on the outer query.
                If IsFilterTop100_ = True Then
                    str_Q1 &= "ORDER BY A.RowID DESC" & vbCrLf
                End If
                str_Q1 &= vbCrLf


                Dim str_Q_Final As String = ""
                ' READ UNCOMMITTED lets this read see rows other transactions have not yet
                ' committed and avoids waiting on their locks.
                str_Q_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str_Q_Final &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as derived table Q makes its aliased columns visible to
                ' the caller's Where_ filter.
                str_Q_Final &= "(" & str_Q1 & ")Q" & vbCrLf
                str_Q_Final &= "WHERE (1=1) " & vbCrLf

                str_Q_Final &= Where_ & vbCrLf

                If IsFilterTop100_ <> True Then
                    str_Q_Final &= "ORDER BY RowID DESC" & vbCrLf
                End If
                str_Q_Final &= vbCrLf


                Conn.Open()

                Command_.Connection = Conn

                Command_.CommandType = CommandType.Text
                Command_.CommandText = str_Q_Final
                With Command_
                    ' All seven parameters are bound every time, even when the matching clause was
                    ' not added; a parameter with no reference in the text is ignored by SQL
                    ' Server.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With

                adp.SelectCommand = Command_
                adp.Fill(ds)

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw

            Finally
                Command_.Dispose()
                adp.Dispose()
                If Conn.State = ConnectionState.Open Then Conn.Close()

            End Try

            Return ds.Tables(0)

        End Function

#End Region

#End Region

#Region "عدم تکرار کد و نام"

        ''' <summary>
        ''' Returns True when no other row in the current company has this letter number. The number
        ''' is compared as given and also in the forms returned by GetFarsi and GetArabic. The row
        ''' RowID_ is excluded so that a record being edited does not clash with itself. On an
        ''' error, RetVal stays False, so a failed check reads as "not unique".
        ''' </summary>
        Public Function IsUnique_LetterNo(ByVal LetterNo_ As String, ByVal RowID_ As Long) As Boolean

            Dim RetVal As Boolean = False

            Dim Conn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Comm As New SqlClient.SqlCommand

            Try

                Dim str_Q As String = ""

                str_Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str_Q &= "SELECT COUNT(*) " & vbCrLf
                str_Q &= "FROM SK_OutputLetter A" & vbCrLf
                str_Q &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The three ORs sit inside one bracket so that the RowID exclusion below applies
                ' to all of them.
                str_Q &= "AND ((A.LetterNo = @RowName)" & vbCrLf
                str_Q &= "OR (A.LetterNo = @RowName_Farsi)" & vbCrLf
                str_Q &= "OR (A.LetterNo = @RowName_Arabic))" & vbCrLf
                ' For example, when editing row 7 with its unchanged number, row 7 is skipped and
                ' the result is True unless some other row holds the same value.
                str_Q &= "AND (A.RowID <> @RowID)" & vbCrLf

                str_Q &= "" & vbCrLf


                Conn.Open()

                Comm.Connection = Conn
                Comm.CommandTimeout = 2000
                Comm.CommandType = CommandType.Text
                Comm.CommandText = str_Q
                With Comm
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", LetterNo_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(LetterNo_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(LetterNo_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Dim ExecuteScalar As Object = Comm.ExecuteScalar()
                ' COUNT(*) always yields one value; zero matching rows means the number is free.
                Dim Qty As Int64 = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ExecuteScalar, 0))
                If Qty = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_LetterNo"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_LetterNo"
                End With

            Finally
                Comm = Nothing
                If Conn.State = ConnectionState.Open Then Conn.Close()

            End Try

            Return RetVal

        End Function

#End Region

#Region "کد خودکار"

        ''' <summary>
        ''' Proposes the next letter number for the current company: two year characters followed by
        ''' a running counter. The first letter of a year gets the year part plus "0001". Later
        ''' letters get the largest stored number with that year prefix plus one, padded to six
        ''' digits. On an error it returns "1".
        ''' </summary>
        Public Function Get_New_LetterNo() As String


            Dim RetVal As String = "1"

            Dim Conn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Comm As New SqlClient.SqlCommand

            Try
                ' Takes the characters at index 2 and 3 of the server date string. For a date
                ' string starting "1403", that gives "03" and a first number of "030001".
                Dim currentYear As String = ERP_Common.PublicVariables.FDate_Server.Substring(2, 2)
                Dim inceperation As String = "0001"
                Dim initialValue As String = currentYear & inceperation
                Dim str_Q As String = ""

                str_Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns "no letters yet for this year" into 0, which selects the initial
                ' value below.
                str_Q &= "SELECT ISNULL(MAX(A.LetterNo),0)" & vbCrLf
                str_Q &= "FROM SK_OutputLetter A" & vbCrLf
                str_Q &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Only numbers whose first two characters equal the year part take part, so
                ' numbers from other years do not raise the counter.
                str_Q &= "AND (SUBSTRING(ISNULL(A.LetterNo,''),1,2) = @currentYear)" & vbCrLf

                str_Q &= "" & vbCrLf


                Conn.Open()

                Comm.Connection = Conn
                Comm.CommandTimeout = 2000
                Comm.CommandType = CommandType.Text
                Comm.CommandText = str_Q
                With Comm
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@currentYear", currentYear)
                End With

                Dim ExecuteScalar As Object = Comm.ExecuteScalar()

                Dim Qty As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ExecuteScalar, 0)

                If Qty = 0 Then
                    RetVal = initialValue
                Else
                    ' Adds one and pads to at least six digits. For example, a stored maximum of
                    ' "030041" is read as 30041, so the result is 30042, formatted "030042"; the
                    ' padding restores the leading zero of the year part.
                    RetVal = (Qty + 1).ToString("000000")
                End If

            Catch Ex As SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_LetterNo"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_LetterNo"
                End With

            Finally
                ' Drops the command reference and closes the connection if it was opened.
                Comm = Nothing
                If Conn.State = ConnectionState.Open Then Conn.Close()

            End Try

            Return RetVal

        End Function

#End Region

#End Region


        ''' <summary>
        ''' Allows editing only when the row still exists. It clears Err_ first, so a stale earlier
        ''' error cannot be shown. When the row is missing, it stores a not-found message in Err_
        ''' and shows it only if IsShowErrMsg_ is True. Database errors from Select_By_RowID are
        ''' rethrown there and pass out of this method.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False

            ERP_Common.PublicVariables.Err_.ClearErr()

            Dim Table_ As DataTable = Select_By_RowID(RowID_)

            If Table_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                RetVal = True
            End If

            ' "And" evaluates both sides; with Booleans this gives the same result as AndAlso.
            If RetVal = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If

            Return RetVal

        End Function

        ''' <summary>
        ''' The same existence check as CanEdit, with a not-found message worded for deletion. It
        ''' only confirms that the row exists and tests no other condition before a delete.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False

            ERP_Common.PublicVariables.Err_.ClearErr()

            Dim Table_ As DataTable = Select_By_RowID(RowID_)

            If Table_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                RetVal = True
            End If

            If RetVal = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If

            Return RetVal

        End Function

    End Class

End Namespace
