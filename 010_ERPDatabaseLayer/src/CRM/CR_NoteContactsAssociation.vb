Imports ERP_Common
Imports WelmeviaLibrary

Namespace CRM
    ''' <summary>
    ''' Data access for CR_NoteContactsAssociation rows, each linking a contact (CR_Contact_ID) to a
    ''' note (CR_Note_ID) within a company, with SortIndex giving the order of notes under one
    ''' contact. Insert_, Update_, Update_SortIndex and Delete_ run on the caller's Connection and
    ''' Transaction. The Select and Get methods open their own connection from
    ''' PublicVariables.CnString. Every failure is recorded in PublicVariables.Err_.
    ''' </summary>
    Public Class CR_NoteContactsAssociation

#Region "Class Information"
        ''' <summary>
        ''' Prefix for the ErrRutine value in PublicVariables.Err_; each handler appends its method
        ''' name, giving for example "ERP_DatabaseLayer.CRM.CR_NoteContactsAssociation.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_NoteContactsAssociation."
#End Region

#Region "Fields"
        ''' <summary>
        ''' The constants below are column names. They are spliced into SQL text, and with "@"
        ''' prepended they become parameter names, so renaming one changes both the column and its
        ''' parameter.
        ''' </summary>
        Public Const TableName_ As String = "CR_NoteContactsAssociation"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Contact_ID As String = "CR_Contact_ID"
        Public Const CR_Note_ID As String = "CR_Note_ID"
        Public Const SortIndex As String = "SortIndex"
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

#Region "Properties"
        ''' <summary>
        ''' These backing fields are shared by the four write methods. ExecuteNonQuery needs the
        ''' connection to be open, and the transaction must belong to that connection.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "Class OverLoad"
        ''' <summary>
        ''' Use this constructor for writes. Both values are stored as given and are not checked
        ''' here.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. Writes then fail inside their Try and
        ''' return False until the properties are set, while the read methods still work.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Insert"
        ''' <summary>
        ''' Inserts one association row and returns True once the command has executed. On any
        ''' exception it returns False, with the details in PublicVariables.Err_. GN_Company_ID,
        ''' InsertedBy and the insert date and time are taken from the session, not from the
        ''' parameters.
        ''' </summary>
        Public Function Insert_(ByVal CR_Contact_ID_ As Long, _
        ByVal CR_Note_ID_ As Long, _
        ByVal SortIndex_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String) As Boolean

            Insert_ = False

            Dim Sql As New SqlClient.SqlCommand

            Try
                ' CInt throws OverflowException if a session RowID is beyond the Integer range.
                ' The general handler catches it, so the result is False.
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The insert date and time are stored as formatted strings produced on the client,
                ' not as server time.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Field_Names and Field_Values are paired by position, so the two arrays must keep
                ' the same order and length when a column is added or removed.
                Dim Field_Names() As Object = {GN_Company_ID, _
                CR_Contact_ID, _
                CR_Note_ID, _
                SortIndex, _
                RowDesc, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert, _
                UniqueIdentifierValue}

                Dim Field_Values() As Object = {GN_Company_ID_, _
                CR_Contact_ID_, _
                CR_Note_ID_, _
                SortIndex_, _
                RowDesc_, _
                InsertedBy_, _
                FDateInsert_, _
                FTimeInsert_, _
                UniqueIdentifierValue_}

                ' The command returned by the builder replaces the one created above, and that
                ' returned command is the one disposed in Finally.
                Sql = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Field_Names, Field_Values)
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_
                ' The affected-row count is not checked. Any execution that does not throw counts
                ' as success.
                Sql.ExecuteNonQuery()
                Insert_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Sql.Dispose()

            End Try

        End Function
#End Region

#Region "Update"
        ''' <summary>
        ''' Updates the editable fields of one row, found by RowID, and stamps the updater, date,
        ''' time and server time. Returns True only if at least one row changed. A missing RowID
        ''' gives False without any entry in Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
        ByVal SortIndex_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal IsActive_ As Boolean) As Boolean

            Update_ = False

            Dim Sql As New SqlClient.SqlCommand

            Try
                Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are marker-prefixed SQL expression text rather than data:
                ' GETDATE() for the server clock, and (RowUpdateVersion + 1). When evaluated as
                ' SQL, the second turns a stored version of 3 into 4.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

                Dim Field_Names() As Object = {IsActive, _
                SortIndex, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}

                Dim Field_Values() As Object = {IsActive_, _
                SortIndex_, _
                RowDesc_, _
                UpdatedBy_, _
                FDateUpdate_, _
                FTimeUpdate_, _
                UpdateServerDateTime_, _
                RowUpdateVersion_}

                ' The WHERE text names the parameter @RowID. The parameter itself is only added
                ' after the command is built, so the two names must match.
                Sql = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Field_Names, Field_Values, "(" & RowID & " = @" & RowID & ")")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_
                Sql.Parameters.AddWithValue("@" & RowID, RowID_)
                If Sql.ExecuteNonQuery > 0 Then
                    Update_ = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Sql.Dispose()

            End Try

        End Function
#End Region

#Region "Update_SortIndex"
        ''' <summary>
        ''' Changes only SortIndex. Unlike Update_, it leaves UpdatedBy, the update stamps and
        ''' RowUpdateVersion untouched, which suits repeated reordering of rows, for example those
        ''' listed by Select_RowIDsFor_RenumberSortIndex.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, _
        ByVal SortIndex_ As Decimal) As Boolean

            Update_SortIndex = False

            Dim Sql As New SqlClient.SqlCommand

            Try
                Dim Field_Names() As Object = {SortIndex}

                Dim Field_Values() As Object = {SortIndex_}

                Sql = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Field_Names, Field_Values, "(" & RowID & " = @" & RowID & ")")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_
                Sql.Parameters.AddWithValue("@" & RowID, RowID_)
                If Sql.ExecuteNonQuery > 0 Then
                    Update_SortIndex = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Finally
                Sql.Dispose()

            End Try

        End Function
#End Region

#Region "Delete"
        ''' <summary>
        ''' Deletes one row by RowID on the caller's transaction. Returns True only when a row was
        ''' removed. An unknown RowID gives False without recording an error.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Delete_ = False

            Dim Sql As New SqlClient.SqlCommand

            Try

                Dim Field_Names() As Object = {RowID}

                Dim Field_Values() As Object = {RowID_}

                ' RowID is passed to the builder as its single name/value pair, with no WHERE text
                ' or parameter added here.
                Sql = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Field_Names, Field_Values)

                Sql.Connection = Connection_
                Sql.Transaction = Transaction_
                If Sql.ExecuteNonQuery > 0 Then Delete_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Sql.Dispose()

            End Try
        End Function
#End Region

#Region "Selects"

        ''' <summary>
        ''' Returns every column of the row with the given RowID. If nothing matches, the result is
        ''' an empty DataTable. It ignores Connection and Transaction, so it reads through its own
        ''' connection.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlClient.SqlDataAdapter
            ' Opened here and closed in Finally only if it reached the Open state, so a failed
            ' Open does not cause a second error there.
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try
                Cn.Open()

                Sql = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "(" & RowID & " = @" & RowID & ")")
                Sql.Connection = Cn
                Sql.Parameters.AddWithValue("@" & RowID, RowID_)

                da.SelectCommand = Sql
                da.Fill(ds)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Unlike the write methods, read failures are recorded and then rethrown, so
                ' callers such as CanEdit see the exception.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Sql.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try

            ' Fill always adds at least one table when it succeeds, so Tables(0) exists even for
            ' zero rows.
            Return (ds.Tables(0))
        End Function

        ''' <summary>
        ''' Lists one contact's associations for the current company, adding the note text, an
        ''' active-comment count and the names of the users who inserted and updated each row.
        ''' Where_ and SortFileds_ are raw SQL pieces applied to the wrapped result.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal CR_Contact_ID_ As Long, _
        ByVal Where_ As String, _
        ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet()
            Dim da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try
                Dim ActiveQuery_Of_A As String = ""
                ' All adds no filter. Is keeps IsActive = 1, and IsNo keeps IsActive = 0. Any
                ' other value falls through with no filter.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        ActiveQuery_Of_A = ""
                    Case ERP_Common.Enums.IsActive.Is
                        ActiveQuery_Of_A = "and (A." & IsActive & "=1)"
                    Case ERP_Common.Enums.IsActive.IsNo
                        ActiveQuery_Of_A = "and (A." & IsActive & "=0)"
                End Select

                Dim All_Query As String = ""
                All_Query &= "SELECT A.*" & ControlChars.NewLine
                All_Query &= ",N.Note" & ControlChars.NewLine
                ' This correlated subquery counts only active CR_CommentNoteAssociation rows for
                ' the same note. A note with no active comments gets 0 rather than NULL.
                All_Query &= ",CountComment = (SELECT COUNT(CNA.RowID) FROM CR_CommentNoteAssociation CNA WHERE (CNA.CR_Note_ID = A.CR_Note_ID) AND (CNA.IsActive = 1))" & ControlChars.NewLine
                All_Query &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                All_Query &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                All_Query &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                All_Query &= "LEFT JOIN CR_Note N ON A.CR_Note_ID = N.RowID" & ControlChars.NewLine
                ' LEFT JOINs keep the association row even when the note or a user row is missing.
                ' In that case the joined columns come back NULL.
                All_Query &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & ControlChars.NewLine
                All_Query &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & ControlChars.NewLine

                ' WHERE (1=1) lets every following condition, including the optional IsActive
                ' filter, start with AND.
                All_Query &= "WHERE (1=1)" & ControlChars.NewLine
                All_Query &= "AND (A." & GN_Company_ID & " = @GN_Company_ID)" & ControlChars.NewLine
                All_Query &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine

                All_Query &= ActiveQuery_Of_A & ControlChars.NewLine

                Dim Query As String = ""
                ' This sets the session isolation level before the SELECT. The read then takes no
                ' shared locks, so it can see rows not yet committed by other transactions.
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Query &= "SELECT * FROM " & ControlChars.NewLine
                ' Wrapping the query as Q exposes computed columns such as CountComment and
                ' InsertedBy_N. Where_ and SortFileds_ can therefore refer to them by name, for
                ' example Where_ = "AND (CountComment > 0)".
                Query &= "(" & All_Query & ")Q" & ControlChars.NewLine
                Query &= "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or begin with
                ' AND. A Nothing value concatenates as empty.
                Query &= Where_ & ControlChars.NewLine
                ' SortFileds_ must not be Nothing, because Trim would throw. Blank or whitespace
                ' falls back to SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    Query &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    Query &= "ORDER BY SortIndex ASC" & ControlChars.NewLine
                End If
                Query &= ControlChars.NewLine
                Cn.Open()

                Sql.Connection = Cn
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Query
                With Sql
                    ' The company filter always uses the session company and cannot be overridden
                    ' by a parameter.
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With

                da.SelectCommand = Sql
                da.Fill(ds)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Sql.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try

            Return (ds.Tables(0))
        End Function
#End Region

#Region "Select_RowIDs"
        ''' <summary>
        ''' Same filtering, Where_ and sort rules as Select_All, but Q exposes only RowID and
        ''' SortIndex. Where_ and SortFileds_ may therefore refer to those two columns only.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal CR_Contact_ID_ As Long, _
        ByVal Where_ As String, _
        ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet()
            Dim da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try
                Dim ActiveQuery_Of_A As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        ActiveQuery_Of_A = ""
                    Case ERP_Common.Enums.IsActive.Is
                        ActiveQuery_Of_A = "and (A." & IsActive & "=1)"
                    Case ERP_Common.Enums.IsActive.IsNo
                        ActiveQuery_Of_A = "and (A." & IsActive & "=0)"
                End Select

                Dim All_Query As String = ""
                All_Query &= "SELECT A.RowID, A.SortIndex " & ControlChars.NewLine
                All_Query &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                All_Query &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & ControlChars.NewLine
                All_Query &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & ControlChars.NewLine

                All_Query &= "WHERE (1=1)" & ControlChars.NewLine
                All_Query &= "AND (A." & GN_Company_ID & " = @GN_Company_ID)" & ControlChars.NewLine
                All_Query &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine

                All_Query &= ActiveQuery_Of_A & ControlChars.NewLine

                Dim Query As String = ""
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Query &= "SELECT * FROM " & ControlChars.NewLine
                Query &= "(" & All_Query & ")Q" & ControlChars.NewLine
                Query &= "WHERE (1=1) " & ControlChars.NewLine
                Query &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    Query &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    Query &= "ORDER BY SortIndex ASC" & ControlChars.NewLine
                End If
                Query &= ControlChars.NewLine
                Cn.Open()

                Sql.Connection = Cn
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Query
                With Sql
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With

                da.SelectCommand = Sql
                da.Fill(ds)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Errors from this method are recorded under the routine name "Select_RowIDs".
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Finally
                Sql.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try

            Return (ds.Tables(0))
        End Function
#End Region

#Region "Get_New_SortIndex"

        ''' <summary>
        ''' Returns one more than the largest SortIndex among all of the contact's rows in the
        ''' current company, inactive rows included. Errors are recorded and the method returns 1.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal
            Dim NewValue As Long = 1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try

                Dim Query As String = ""
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                ' ISNULL covers a contact with no rows. MAX is then NULL, so the query yields 0 +
                ' 1 = 1. With existing SortIndex values 1, 2 and 7, it yields 8.
                Query &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & ControlChars.NewLine
                Query &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                Query &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                Query &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine
                Query &= "" & ControlChars.NewLine
                cn.Open()
                Sql.Connection = cn
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Query
                With Sql
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With
                ' The scalar goes through GetNumericValue with 1 as its fallback, then
                ' Convert.ToInt64. The Decimal result is therefore always a whole number.
                NewValue = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Sql.ExecuteScalar(), 1D))
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Finally
                Sql = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return (NewValue)
        End Function
#End Region

#Region "Get_CR_Contact_ID"

        ''' <summary>
        ''' Looks up the contact of one association by RowID, without a company filter. Returns -1
        ''' when no row is found, the value is non-numeric or an error is recorded.
        ''' </summary>
        Public Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long
            Dim RetValue As Long = -1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try

                Dim Query As String = ""
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Query &= "SELECT A." & CR_Contact_ID & " " & ControlChars.NewLine
                Query &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                Query &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                Query &= "" & ControlChars.NewLine
                cn.Open()
                Sql.Connection = cn
                ' CommandTimeout is in seconds, so 2000 allows about 33 minutes before a timeout
                ' SqlException.
                Sql.CommandTimeout = 2000
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Query
                Sql.Parameters.AddWithValue("@" & RowID, RowID_)
                ' ExecuteScalar yields Nothing when RowID matches no row. GetNumericValue is given
                ' -1 as its fallback for that case.
                RetValue = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Sql.ExecuteScalar(), -1D))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Finally
                Sql = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return (RetValue)
        End Function
#End Region

#Region "Get_CR_Note_ID"

        ''' <summary>
        ''' Same lookup as Get_CR_Contact_ID, but returns the note id. It yields -1 under the same
        ''' conditions.
        ''' </summary>
        Public Function Get_CR_Note_ID(ByVal RowID_ As Long) As Long
            Dim RetValue As Long = -1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlClient.SqlCommand

            Try

                Dim Query As String = ""
                Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Query &= "SELECT A." & CR_Note_ID & " " & ControlChars.NewLine
                Query &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                Query &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                Query &= "" & ControlChars.NewLine
                cn.Open()
                Sql.Connection = cn
                Sql.CommandTimeout = 2000
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Query
                Sql.Parameters.AddWithValue("@" & RowID, RowID_)
                RetValue = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Sql.ExecuteScalar(), -1D))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"
                End With
            Finally
                Sql = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return (RetValue)
        End Function
#End Region

#Region "CanEdit"
        ''' <summary>
        ''' Decides whether an association may be edited. The row must exist, and the linked note
        ''' must pass CR_Note.CanEdit. On refusal, and only if IsShowErrMsg_ is True, the message
        ''' collected in Err_ is shown.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetValue As Boolean = False
            ' Clearing first stops a message left over from an earlier call being shown for this
            ' check.
            PublicVariables.Err_.ClearErr()

            ' Do ... Loop While False runs once. Each Exit Do is an early rejection that skips to
            ' the message step with RetValue still False.
            Do
                Dim dt_ As DataTable
                ' Select_By_RowID rethrows database errors, so a failed read escapes CanEdit
                ' rather than returning False.
                dt_ = Select_By_RowID(RowID_)
                If dt_.Rows.Count = 0 Then
                    PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                    Exit Do
                End If

                ' This reads the row a second time to get its note id. If that read fails, -1 is
                ' passed on to the note check.
                Dim CR_Note_ID_ As Long = Get_CR_Note_ID(RowID_)
                Dim CR_Note_ As New CR_Note
                ' False is passed so the note check does not show its own message. Any text it
                ' leaves in Err_ is shown once by the line that displays the message below.
                If CR_Note_.CanEdit(CR_Note_ID_, False) = False Then
                    Exit Do
                End If
                RetValue = True

            Loop While False

            ' And evaluates both sides here. That is harmless, since both are plain Boolean
            ' values.
            If RetValue = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return (RetValue)
        End Function
#End Region

#Region "CanDelete"
        ''' <summary>
        ''' Mirrors CanEdit with the delete wording and CR_Note.CanDelete: the row must exist and
        ''' its note must be deletable. Database read errors escape as exceptions.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetValue As Boolean = False
            PublicVariables.Err_.ClearErr()

            Do
                Dim dt_ As DataTable
                dt_ = Select_By_RowID(RowID_)
                If dt_.Rows.Count = 0 Then
                    PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                    Exit Do
                End If

                Dim CR_Note_ID_ As Long = Get_CR_Note_ID(RowID_)
                Dim CR_Note_ As New CR_Note
                ' The association is deletable only when its linked note is deletable, so the
                ' note's rules govern this result.
                If CR_Note_.CanDelete(CR_Note_ID_, False) = False Then
                    Exit Do
                End If
                RetValue = True

            Loop While False

            If RetValue = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return (RetValue)
        End Function
#End Region

    End Class
End Namespace
