Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient

Namespace Security


#Region "SC_UserInfo_AC_AcceptDocLevel"
    ''' <summary>
    ''' Maps the link table that grants a user an accept-document level within a company. Insert_
    ''' and Delete_ run on the caller's connection and transaction. The lookup methods open and
    ''' close their own connection from the shared connection string, and the count queries read
    ''' uncommitted data.
    ''' </summary>
    Public Class SC_UserInfo_AC_AcceptDocLevel
        ''' <summary>
        ''' Joined with a method name into ErrRutine so a recorded error names the routine that
        ''' raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfo_AC_AcceptDocLevel."

        Public Const TableName_ As String = "SC_UserInfo_AC_AcceptDocLevel"

#Region "Table Fields Defination"

        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' These constants serve as parameter names and as the field lists passed to SQL_Builder;
        ''' the value of each equals its name.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"

        Public Const AC_AcceptDocLevel_ID As String = "AC_AcceptDocLevel_ID"

        Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"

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
        ''' Only Insert_ and Delete_ use these fields. With the parameterless constructor they stay
        ''' Nothing until the properties are set, and until then both methods fail, record the error
        ''' and return False.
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
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one link row for the current company, stamped with the current user, date and
        ''' time. It returns True when no exception occurs; otherwise it records the error in the
        ''' shared Err_, returns False and does not rethrow. It does not check for a duplicate pair;
        ''' IsUnique_UserInfo_ID performs that check.
        ''' </summary>
        Public Function Insert_(ByVal AC_AcceptDocLevel_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
            Dim Ret_ = False
            Dim Com_ As New SqlCommand

            Try

                ' Company and inserting user come from session-wide public variables rather than
                ' parameters, so the row belongs to the company active when Insert_ runs. CInt
                ' throws for an id outside the Integer range, and that ends in a False return.
                Dim GN_Company_ID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = Common.Common.MyFormatTime

                ' The n-th field receives the n-th value, so both arrays must change together.
                Dim Fields_() As Object = {GN_Company_ID, AC_AcceptDocLevel_ID, SC_UserInfo_ID, InsertedBy, FDateInsert, FTimeInsert}
                Dim Values_() As Object = {GN_Company_ID_, AC_AcceptDocLevel_ID_, SC_UserInfo_ID_, InsertedBy_, FDateInsert_, FTimeInsert_}

                Com_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                ' Allows up to 300 seconds instead of the SqlCommand default of 30.
                Com_.CommandTimeout = 300
                Com_.Connection = Connection_
                Com_.Transaction = Transaction_

                Com_.ExecuteNonQuery()

                Ret_ = True

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Com_.Dispose()
            End Try

            Return Ret_
        End Function

        ''' <summary>
        ''' Deletes the row with the given RowID and returns True only when at least one row was
        ''' affected. A RowID that no longer exists gives False with no error recorded, while a
        ''' failure gives False with Err_ filled.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Ret_ = False
            Dim Com_ As New SqlCommand
            Try

                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Com_ = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Com_.Connection = Connection_
                Com_.Transaction = Transaction_

                If Com_.ExecuteNonQuery > 0 Then Ret_ = True

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Com_.Dispose()
            End Try
            Return Ret_
        End Function


        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand

            Try
                Cn_.Open()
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

            Return Ds_.Tables(0)

        End Function
        ''' <summary>
        ''' Returns True when at least one link row exists for the current company, the given level
        ''' and the given user. A query error also yields False, so with IsShowMessage_ set the user
        ''' sees the access-denied box after a failure as well as after a real denial.
        ''' </summary>
        Public Function IsAccess_(ByVal AC_AcceptDocLevel_ID_ As Integer, ByVal SC_UserInfo_ID_ As Long, Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
            Dim Ret_ = False
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As SqlCommand = New SqlCommand

            Try

                Dim SqlStr_ As String = ""

                ' Placed in the same batch so that COUNT reads without waiting on locks, at the
                ' cost of possibly counting rows from transactions not yet committed.
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*) " & vbCrLf
                SqlStr_ &= "FROM SC_UserInfo_AC_AcceptDocLevel A" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (A.AC_AcceptDocLevel_ID = @AC_AcceptDocLevel_ID)" & vbCrLf
                SqlStr_ &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                Cn_.Open()
                Com_.Connection = Cn_

                Com_.CommandType = CommandType.Text
                Com_.CommandText = SqlStr_

                With Com_
                    ' The company comes from the session, so the check only covers links of the
                    ' currently selected company.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_AcceptDocLevel_ID", AC_AcceptDocLevel_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                End With

                ' The scalar passes through GetNumericValue with 0 as fallback. Any count above
                ' zero grants access, so two duplicate link rows still give True.
                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Com_.ExecuteScalar(), 0)) > 0 Then
                    Ret_ = True
                End If

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsAccess_"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsAccess_"
            Finally
                Com_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' This runs after Finally, so the connection is already closed while the message box
            ' is open.
            If IsShowMessage_ Then
                If Ret_ = False Then
                    Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
                End If
            End If

            Return Ret_
        End Function

        ''' <summary>
        ''' Returns True when no row other than RowID_ links the same user and level in the current
        ''' company. Example: row 5 links user 7 to level 2. While editing row 5, checking (5, 2, 7)
        ''' counts 0 and gives True; for a new row with a RowID no row has, it counts 1 and gives
        ''' False. Errors leave the result False.
        ''' </summary>
        Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Long, ByVal AC_AcceptDocLevel_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
            Dim Ret_ = False
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand
            Try

                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*) " & vbCrLf
                SqlStr_ &= "FROM SC_UserInfo_AC_AcceptDocLevel A" & vbCrLf
                ' Excluding the row's own RowID lets an unchanged record pass its own check during
                ' an edit.
                SqlStr_ &= "WHERE (A.RowID <> @RowID)" & vbCrLf
                SqlStr_ &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "AND (A.AC_AcceptDocLevel_ID = @AC_AcceptDocLevel_ID)" & vbCrLf
                SqlStr_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                Cn_.Open()
                Com_.Connection = Cn_
                Com_.CommandType = CommandType.Text
                Com_.CommandTimeout = 2000
                Com_.CommandText = SqlStr_

                With Com_
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_AcceptDocLevel_ID", AC_AcceptDocLevel_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With


                ' The count is read through GetNumericValue with 0 as fallback, and only exactly
                ' zero means unique.
                Dim Cnt_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Com_.ExecuteScalar(), 0)
                If Cnt_ = 0 Then
                    Ret_ = True
                Else
                    Ret_ = False
                End If

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
            Finally
                Com_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Ret_
        End Function

        ''' <summary>
        ''' Lists a user's links with the user and level names. The joined query is wrapped as
        ''' subquery Q so Where_ can filter on its output columns RowID, SC_UserInfo_ID_N and
        ''' AC_AcceptDocLevel_ID_N. Errors are recorded, not rethrown, and yield an empty table with
        ''' no columns.
        ''' </summary>
        Public Function Select_All(ByVal SC_UserInfo_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Dt As New DataTable
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com As New SqlCommand

            Try
                Dim SqlStr_ As String = ""

                SqlStr_ &= "SELECT A.RowID" & vbCrLf
                SqlStr_ &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
                SqlStr_ &= ",ADL.RowName AS AC_AcceptDocLevel_ID_N" & vbCrLf
                SqlStr_ &= "FROM SC_UserInfo_AC_AcceptDocLevel A" & vbCrLf
                ' Inner joins drop any link whose user or level row is missing, so such links
                ' never appear in this list.
                SqlStr_ &= "INNER JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
                SqlStr_ &= "INNER JOIN AC_AcceptDocLevel ADL ON A.AC_AcceptDocLevel_ID = ADL.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                Dim SqlQ_ As String = ""
                SqlQ_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlQ_ &= "SELECT * FROM " & vbCrLf
                SqlQ_ &= "(" & SqlStr_ & ")Q" & vbCrLf
                ' The always-true "(1=1)" lets Where_ be appended as text, either empty or
                ' starting with AND.
                SqlQ_ &= "WHERE (1=1) " & vbCrLf
                SqlQ_ &= Where_ & vbCrLf
                SqlQ_ &= "" & vbCrLf

                Cn.Open()
                Com.Connection = Cn
                Com.CommandType = CommandType.Text
                Com.CommandTimeout = 2000
                Com.CommandText = SqlQ_

                Com.Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

                Da.SelectCommand = Com
                Da.Fill(Ds)
                ' Dt is assigned only after Fill succeeds; on failure it remains the DataTable
                ' created at the start.
                Dt = Ds.Tables(0)

            Catch ex As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"

            Finally
                Com.Dispose()
                Da.Dispose()
                Ds.Dispose()

                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Dt
        End Function

    End Class
#End Region
End Namespace
