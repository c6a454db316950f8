Option Explicit On
Option Infer On
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data.SqlClient
Namespace Treasury

''' <summary>
''' Reads and writes rows of the TR_Draft table and decides whether a row may still be edited or
''' deleted. Insert_, Update_ and Delete_ run on the Connection and Transaction held by the
''' instance, set through the two-argument constructor or the properties, so the caller opens,
''' commits and closes. The write methods report failure by returning False and filling the shared
''' Err_ object. The Select and lookup methods open their own connection from CnString and ignore
''' the instance connection; the Select methods rethrow after filling Err_. CanEdit and CanDelete
''' chain those lookups, and company, user and financial year come from the shared session values
''' rather than from parameters.
''' </summary>
Public Class TR_Draft
	''' <summary>
	''' Prefix for Err_.ErrRutine; each method appends its own name, e.g.
	''' "ERP_DatabaseLayer.Treasury.TR_Draft.Insert_".
	''' </summary>
	Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Draft."
    Public Const TableName_ As String = "TR_Draft"
    ''' <summary>
    ''' Column-name constants are used both as builder parameter names and as DataRow item keys, so
    ''' a renamed column must be changed here to keep both uses working.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const Tot As String = "Tot"
    Public Const Serial As String = "Serial"
    Public Const FDate1 As String = "FDate1"
    Public Const FDate2 As String = "FDate2"
    Public Const Babat As String = "Babat"
    Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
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
    ''' <summary>
    ''' Copied onto every write command; SqlClient requires it to belong to Connection, or to be
    ''' Nothing when that connection has no open transaction.
    ''' </summary>
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property : Dim Transaction_ As System.Data.SqlClient.SqlTransaction

    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_, which never open it, so it must already be open
    ''' before they are called.
    ''' </summary>
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property : Dim Connection_ As System.Data.SqlClient.SqlConnection

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Enough for the Select, lookup and Can methods; the write methods need Connection, and
    ''' possibly Transaction, assigned first.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns True only when the insert affects a row; any exception yields False with Err_
    ''' filled. Company and InsertedBy are taken from the session, not from the arguments.
    ''' </summary>
    Public Function Insert_(ByVal TR_BankAccount_ID_ As Long, ByVal GN_Person_ID_ As Long, ByVal Tot_ As Decimal _
                            , ByVal Babat_ As String, ByVal FDate1_ As String, ByVal FDate2_ As String _
                            , ByVal Serial_ As String, ByVal RowDesc_ As String, ByVal BN_AccountTransaction_ID_ As Object _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result_ = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' -1 is the "no bank transaction" sentinel and is stored as NULL, which is what
            ' Select_For_AutoDoc filters on and what Get_BN_AccountTransaction_ID turns back into
            ' -1.
            If BN_AccountTransaction_ID_ = -1 Then
                BN_AccountTransaction_ID_ = DBNull.Value
            End If
            Dim NowCompanyRowID_ As Integer = CurrentCompanyInfo_.RowID
            Dim NowUserInfoRowID_ As Integer = CurrentUserInfo_.RowID
            ' Insert date and time are client-side strings from the library helpers;
            ' InsertServerDateTime, RowUpdateVersion and UpdatedBy are left out of the insert
            ' list.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Names and values pair by position, so a new column must go in at the same index in
            ' both arrays; e.g. index 7 is BN_AccountTransaction_ID in each.
            Dim ParameterName_() As Object = {GN_Company_ID, TR_BankAccount_ID, GN_Person_ID, Tot, Babat, FDate1, FDate2 _
                                            , BN_AccountTransaction_ID, Serial, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim ParameterValue_() As Object = {NowCompanyRowID_, TR_BankAccount_ID_, GN_Person_ID_, Tot_, Babat_, FDate1_, FDate2_ _
                                           , BN_AccountTransaction_ID_, Serial_, RowDesc_, UniqueIdentifierValue_, NowUserInfoRowID_, FDateInsert_, FTimeInsert_}
            Command_ = SQL_Builder.Build_Insert_Command(TableName_, ParameterName_, ParameterValue_)
            ' The builder's command carries no connection, so the caller's connection and
            ' transaction are attached before execution.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            ' Combines the VB error number and the SqlException ErrorCode, separated by a slash.
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs whether or not the insert succeeded.
            Command_.Dispose()
        End Try
        Return Result_
    End Function
    ''' <summary>
    ''' Overwrites the editable columns of the row with RowID_; company, BN_AccountTransaction_ID,
    ''' UniqueIdentifierValue and the insert audit columns are not in the list and keep their stored
    ''' values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal TR_BankAccount_ID_ As Long, ByVal GN_Person_ID_ As Long _
                            , ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate1_ As String _
                            , ByVal FDate2_ As String, ByVal Serial_ As String, ByVal RowDesc_ As String) As Boolean

        Dim Result_ = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim NowUserInfoRowID_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Server time and the version step are passed as SQL expressions behind the marker
            ' prefix instead of client values, so the version grows from the stored value, e.g. a
            ' stored 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim ParameterName_() As Object = {TR_BankAccount_ID, GN_Person_ID, Tot, Babat, FDate1, FDate2, Serial, RowDesc, UpdatedBy, FDateUpdate _
                                            , FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ParameterValue_() As Object = {TR_BankAccount_ID_, GN_Person_ID_, Tot_, Babat_, FDate1_, FDate2_, Serial_, RowDesc_, NowUserInfoRowID_ _
                                            , FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The filter is plain text naming @RowID; that parameter is not in the builder arrays,
            ' so it is added separately before execution.
            Command_ = SQL_Builder.Build_Update_Command(TableName_, ParameterName_, ParameterValue_, "(RowID = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' A RowID that matches nothing affects 0 rows and returns False without setting Err_,
            ' so callers cannot tell it from a failure by the result alone.
            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Deletes by RowID through a single name/value pair. It does not call CanDelete, so callers
    ''' are expected to check first; 0 affected rows returns False.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim ParameterName_() As Object = {RowID}
            Dim ParameterValue_() As Object = {RowID_}
            Command_ = SQL_Builder.Build_Delete_Command(TableName_, ParameterName_, ParameterValue_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function
    ''' <summary>
    ''' Uses its own connection from CnString, independent of Connection and Transaction. An unknown
    ''' RowID yields an empty table rather than an error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Cn_.Open()
            Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Comm_.Connection = Cn_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, errors are recorded in Err_ and then rethrown to the
            ' caller.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Comm_.Dispose()
            ' Close only when Open succeeded; if Open threw, the connection is still closed.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
            Da_.Dispose()
        End Try
        ' The single SELECT fills exactly one table, so index 0 is the result.
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Filters by the current company and a date range on a chosen column, optionally by bank
    ''' account and person, then applies caller-supplied extra conditions on the outer query. Joins
    ''' add codes and names of the bank account and person, the inserting and updating users, and
    ''' the linked accounting document with its financial year.
    ''' </summary>
    Public Function Select_All(ByVal TR_BankAccount_ID_ As Long, ByVal GN_Person_ID_ As Long _
                               , ByVal FDate_FieldName_ As String, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal Where_ As String) As System.Data.DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim SqlTextSub_ As String = ""
            SqlTextSub_ &= "SELECT A.*" & vbCrLf
            SqlTextSub_ &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            SqlTextSub_ &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SqlTextSub_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlTextSub_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlTextSub_ &= vbCrLf
            SqlTextSub_ &= ",DD.AC_DocH_ID " & vbCrLf
            SqlTextSub_ &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            SqlTextSub_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            SqlTextSub_ &= ",DH.AC_FinancialYear_ID" & vbCrLf
            SqlTextSub_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlTextSub_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlTextSub_ &= "FROM TR_Draft A " & vbCrLf
            SqlTextSub_ &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' Matches document lines whose AutoDocID is this draft's RowID, with the fixed
            ' auto-doc code and recognition flag 1. Without a match, the document columns are
            ' NULL. With several matches, the draft appears once per line.
            SqlTextSub_ &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 27 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            SqlTextSub_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' FDate_FieldName_ becomes a column of A, e.g. "FDate1" gives A.FDate1 BETWEEN @FDate1
            ' AND @FDate2, with both bounds inclusive.
            SqlTextSub_ &= "AND (A." & FDate_FieldName_ & " BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' Negative IDs mean "no filter": with TR_BankAccount_ID_ = -1 the condition is
            ' omitted, though the parameter is still added below and simply unused.
            If TR_BankAccount_ID_ > -1 Then SqlTextSub_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            If GN_Person_ID_ > -1 Then SqlTextSub_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlTextSub_ &= vbCrLf
            Dim SqlText_ As String = ""
            ' READ UNCOMMITTED lets this read see other transactions' uncommitted rows and not
            ' wait on their locks.
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ refer to computed aliases such as
            ' TR_BankAccount_ID_N or DocH_DocNo. Where_ follows "WHERE (1=1)", so it must begin
            ' with AND or OR; an empty string adds no filter.
            SqlText_ &= "(" & SqlTextSub_ & ")Q" & vbCrLf
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            SqlText_ &= Where_ & vbCrLf
            SqlText_ &= vbCrLf

            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlText_
            With Comm_
                ' All five parameters are added regardless of which conditions were appended;
                ' unused ones do no harm to SQL Server.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)
            End With
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns drafts of the current company that have no matching accounting document line and
    ''' were not produced from a bank transaction, narrowed further by Where_ under the same rules
    ''' as Select_All.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As System.Data.DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim SqlTextSub_ As String = ""
            SqlTextSub_ &= "SELECT A.*" & vbCrLf
            SqlTextSub_ &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            SqlTextSub_ &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SqlTextSub_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlTextSub_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlTextSub_ &= vbCrLf
            SqlTextSub_ &= ",DD.AC_DocH_ID " & vbCrLf
            SqlTextSub_ &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            SqlTextSub_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            SqlTextSub_ &= ",DH.AC_FinancialYear_ID" & vbCrLf
            SqlTextSub_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlTextSub_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlTextSub_ &= "FROM TR_Draft A " & vbCrLf
            SqlTextSub_ &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 27 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            SqlTextSub_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            ' Because DD is left-joined, requiring DD.RowID IS NULL keeps only unmatched drafts,
            ' so the DD, DH and FY columns in this result are always NULL.
            SqlTextSub_ &= "WHERE (DD.RowID IS NULL)" & vbCrLf
            SqlTextSub_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTextSub_ &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlTextSub_ &= vbCrLf
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT * FROM " & vbCrLf
            SqlText_ &= "(" & SqlTextSub_ & ")Q" & vbCrLf
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            SqlText_ &= Where_ & vbCrLf
            SqlText_ &= vbCrLf

            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlText_
            Comm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns -1 when the row is missing or its column is NULL, mirroring Insert_'s -1 to NULL
    ''' mapping. Errors from Select_By_RowID propagate.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Temp_ As DataTable = Select_By_RowID(RowID_)
        If Temp_.Rows.Count > 0 Then
            Result_ = WelmeviaValidation.Validating.GetNumericValue(Temp_.Rows(0).Item(BN_AccountTransaction_ID), -1)
        End If
        Return Result_
    End Function
    ''' <summary>
    ''' Reverse lookup limited to the current company. TOP 1 without ORDER BY gives an arbitrary row
    ''' when several match. Returns -1 both when nothing matches and when an error is caught, since
    ''' this method does not rethrow.
    ''' </summary>
    Public Function Get_RowID_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Comm_ As New SqlCommand
        Try
            Dim SqlText_ As String
            SqlText_ = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT TOP 1 A.RowID" & vbCrLf
            SqlText_ &= "FROM TR_Draft A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= "AND (A.BN_AccountTransaction_ID = @BN_AccountTransaction_ID)" & vbCrLf
            SqlText_ &= "" & vbCrLf
            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlText_
            With Comm_
                .Parameters.AddWithValue("@BN_AccountTransaction_ID", BN_AccountTransaction_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Result_ = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1)
            End With
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
        Finally
            Comm_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Result_
    End Function
    ''' <summary>
    ''' Clears Err_ so ErrDesc holds only this call's reason, then runs checks in order and jumps to
    ''' EndProc at the first failure. The checks are: the row exists, it was not produced from a
    ''' bank transaction, and any linked accounting document is unlocked and in the current
    ''' financial year.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo EndProc
        End If
        If Me.Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            GoTo EndProc
        End If

        Dim DD_ As New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim DH_ As New ERP_DatabaseLayer.Accounting.AC_DocH
        Dim AC_DocH_ID_ As Long = -1
        ' Finds the document header produced for this draft; -1 means none, and then the draft
        ' passes without the lock and year checks.
        AC_DocH_ID_ = DD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Treasury_TR_Draft_DocRecordBack, RowID_)
        If AC_DocH_ID_ <> -1 Then
            Dim AC_DH_Temp As DataTable = DH_.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID_ As Long = -1
            If AC_DH_Temp.Rows.Count > 0 Then
                ' If the header row is missing, the year stays -1, which differs from any current
                ' year ID, so the year check below fails, e.g. header gone gives the year message.
                AC_FinancialYear_ID_ = Validating.GetNumericValue(AC_DH_Temp.Rows(0).Item("AC_FinancialYear_ID"), -1)
            End If
            ' The lock check runs before the year check, so a locked document from another year
            ' reports the lock message.
            If General.Functions.IsLocked(GN_Fix_LockedRecordsType.Accounting_AC_DocH, AC_DocH_ID_, False) = True Then
                Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo EndProc
            ElseIf AC_FinancialYear_ID_ <> CurrentFinancialYearInfo_.RowID Then
                Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo EndProc
            End If
        End If
        Result_ = True

EndProc:
        ' The message is shown only on failure when requested; otherwise ErrDesc is left in Err_
        ' for the caller to read.
        If Result_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If
        Return Result_
    End Function
    ''' <summary>
    ''' Applies the same checks, in the same order, as CanEdit, with deletion wording; the two must
    ''' be kept in step when a rule changes.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo EndProc
        End If
        If Me.Get_BN_AccountTransaction_ID(RowID_) <> -1 Then
            Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
            GoTo EndProc
        End If

        Dim DD_ As New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim DH_ As New ERP_DatabaseLayer.Accounting.AC_DocH
        Dim AC_DocH_ID_ As Long = -1
        ' Same auto-doc kind as CanEdit, so both methods judge the same linked document.
        AC_DocH_ID_ = DD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Treasury_TR_Draft_DocRecordBack, RowID_)
        If AC_DocH_ID_ <> -1 Then
            Dim AC_DH_Temp As DataTable = DH_.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID_ As Long = -1
            If AC_DH_Temp.Rows.Count > 0 Then
                AC_FinancialYear_ID_ = Validating.GetNumericValue(AC_DH_Temp.Rows(0).Item("AC_FinancialYear_ID"), -1)
            End If
            ' As in CanEdit, a missing header leaves the year at -1 and fails the year check
            ' unless the lock check fails first.
            If General.Functions.IsLocked(GN_Fix_LockedRecordsType.Accounting_AC_DocH, AC_DocH_ID_, False) = True Then
                Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo EndProc
            ElseIf AC_FinancialYear_ID_ <> CurrentFinancialYearInfo_.RowID Then
                Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo EndProc
            End If
        End If
        Result_ = True

EndProc:
        If Result_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If
        Return Result_
    End Function
End Class
End Namespace
