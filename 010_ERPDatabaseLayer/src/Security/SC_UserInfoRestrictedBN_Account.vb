Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace Security
''' <summary>
''' Stores and queries rows that pair a user with a bank account, where the presence of a row makes
''' IsAccess_ deny that user the account. Insert_ and Delete_ run on the caller-supplied Connection
''' and Transaction, so those must be set, either through the constructor or the properties, before
''' either is called. The read and check methods each open and close their own connection built from
''' CnString and do not use those fields. Most failures are recorded in the shared Err_ object and
''' turned into a False or empty result; only Select_By_RowID rethrows.
''' </summary>
Public Class SC_UserInfoRestrictedBN_Account

    ''' <summary>
    ''' Concatenated with a method name into Err_.ErrRutine, so a recorded error names its routine,
    ''' e.g. the prefix plus "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfoRestrictedBN_Account."
    ''' <summary>
    ''' The table and column-name constants feed the SQL builder calls; this class writes only the
    ''' account, user, inserted-by and insert date/time columns.
    ''' </summary>
    Public Const TableName_ As String = "SC_UserInfoRestrictedBN_Account"
    Public Const RowID As String = "RowID"
    Public Const BN_Account_ID As String = "BN_Account_ID"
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

    ''' <summary>
    ''' Neither field is opened, closed or disposed here, so the caller owns their lifetime and must
    ''' have the connection open before Insert_ or Delete_.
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
    ''' Leaves both fields Nothing, which suits the read methods; Insert_ and Delete_ then need the
    ''' properties assigned first.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when ExecuteNonQuery completes without an exception; any failure is logged
    ''' to Err_ and reported as False rather than thrown.
    ''' </summary>
    Public Function Insert_(ByVal BN_Account_ID_ As Int64 _
                            , ByVal SC_UserInfo_ID_ As Int64 _
                           ) As Boolean

        Dim IsAccess As Boolean = False
        Dim cm As New SqlCommand

        Try
            ' Each inserted row is stamped with the current user's RowID and with date and time
            ' strings from the shared library helpers.
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' ParamName and ParamValue are matched by position, so both arrays must keep the same
            ' length and order, e.g. index 2 pairs the InsertedBy column with InsertedBy_.
            Dim ParamName() As Object = {BN_Account_ID _
                                         , SC_UserInfo_ID _
                                         , InsertedBy _
                                         , FDateInsert _
                                         , FTimeInsert}
            Dim ParamValue() As Object = {BN_Account_ID_ _
                                         , SC_UserInfo_ID_ _
                                         , InsertedBy_ _
                                         , FDateInsert_ _
                                         , FTimeInsert_}

            ' cm is reassigned to the builder's command, so the Finally block disposes that
            ' command.
            cm = Build_Insert_Command(TableName_, ParamName, ParamValue)
            ' 5 * 60 gives a 300-second timeout for the insert.
            cm.CommandTimeout = 5 * 60
            cm.Connection = Connection_
            cm.Transaction = Transaction_

            cm.ExecuteNonQuery()
            IsAccess = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' For SQL errors the number is recorded as the Err number and the exception's
            ' ErrorCode joined by a slash.
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cm.Dispose()
        End Try

        Return IsAccess
    End Function

    ''' <summary>
    ''' Returns True only if at least one row with this RowID was removed; a RowID that matches
    ''' nothing yields False without any entry in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim IsAccess As Boolean = False
        Dim cm As New SqlCommand

        Try
            Dim ParamName() As Object = {RowID}
            Dim ParamValue() As Object = {RowID_}

            ' No CommandTimeout is set here, so the command keeps whatever timeout the builder
            ' gives it.
            cm = Build_Delete_Command(TableName_, ParamName, ParamValue)

            cm.Connection = Connection_
            cm.Transaction = Transaction_

            If (cm.ExecuteNonQuery > 0) Then
                IsAccess = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cm.Dispose()
        End Try

        Return IsAccess
    End Function

    ''' <summary>
    ''' Unlike the other readers, this one records the error and then rethrows, so callers must
    ''' handle the exception themselves.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cnn As New SqlConnection(CnString)
        Dim cm As New SqlCommand

        Try

            Cnn.Open()

            ' The filter text refers to @RowID, and the matching parameter is added to the command
            ' below.
            cm = Build_SelectAll_Command(TableName_, "RowID = @RowID")

            cm.Connection = Cnn

            cm.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cm

            da.Fill(ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            ' The Finally block still closes the private connection when the exception is
            ' rethrown.
            cm.Dispose()
            da.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True only when no row links this account to this user; a matching row or any query
    ''' failure returns False. Example: if the pair (5, 12) is stored, COUNT is 1 and the result is
    ''' False.
    ''' </summary>
    Public Function IsAccess_(ByVal BN_Account_ID_ As Int64, ByVal SC_UserInfo_ID_ As Int64, Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
        Dim IsAccess As Boolean = True
        Dim Cnn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try

            Dim Temp As String = ""
            ' READ UNCOMMITTED keeps the check from waiting on locks, but it can also count rows
            ' that another open transaction has not yet committed.
            Temp &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Temp &= "SELECT COUNT(*) " & vbCrLf
            Temp &= "FROM SC_UserInfoRestrictedBN_Account A" & vbCrLf
            Temp &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            Temp &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            Temp &= "" & vbCrLf

            Cnn.Open()
            Cm.Connection = Cnn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Temp
            With Cm
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            End With
            ' The scalar is passed through the numeric helper with a default of 0 and cast to
            ' Int64 before the comparison.
            If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0D), Int64) > 0 Then
                IsAccess = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsAccess_"
            ' A failed check denies access rather than granting it.
            IsAccess = False
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsAccess_"
            IsAccess = False
        Finally
            Cm = Nothing
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        ' The message box appears only when the caller asks for it, and it also appears when the
        ' denial came from an error.
        If IsShowMessage_ AndAlso IsAccess = False Then
            WelmeviaLibrary.Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
        End If

        Return IsAccess
    End Function

    ''' <summary>
    ''' Returns True when no other row, one with a different RowID, holds the same user and account
    ''' pair. When editing, pass the edited row's RowID so it excludes itself; for a new row, pass a
    ''' RowID that matches no row. It also returns False on error, because that is its starting
    ''' value.
    ''' </summary>
    Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Int64, ByVal BN_Account_ID_ As Int64, ByVal SC_UserInfo_ID_ As Int64) As Boolean
        Dim IsAccess As Boolean = False
        Dim Cnn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try

            Dim Temp As String = ""
            Temp &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Temp &= "SELECT COUNT(*) " & vbCrLf
            Temp &= "FROM SC_UserInfoRestrictedBN_Account A" & vbCrLf
            Temp &= "WHERE (A.RowID <> @RowID)" & vbCrLf
            Temp &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            Temp &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            Temp &= "" & vbCrLf

            Cnn.Open()
            Cm.Connection = Cnn
            Cm.CommandType = CommandType.Text
            ' The timeout here is 2000 seconds.
            Cm.CommandTimeout = 2000
            Cm.CommandText = Temp
            With Cm
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0D), Int64) = 0 Then
                IsAccess = True
            Else
                IsAccess = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Finally
            Cm.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try
        Return IsAccess
    End Function

    ''' <summary>
    ''' Lists one user's rows with the account number and the default owner's person name. The LEFT
    ''' JOINs keep each link row even when the account, owner or person is missing, and those
    ''' columns then come back null.
    ''' </summary>
    Public Function Select_All(ByVal SC_UserInfo_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim Res As New DataTable
        Dim da As New SqlDataAdapter
        Dim Cnn As New SqlConnection(CnString)
        Dim cm As New SqlCommand
        Try
            Dim Temp As String
            Temp = ""
            Temp &= "SELECT A.RowID" & vbCrLf
            Temp &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
            Temp &= ",BA.AccountNo" & vbCrLf
            Temp &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Temp &= "FROM SC_UserInfoRestrictedBN_Account A" & vbCrLf
            Temp &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
            Temp &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            ' Only owner rows flagged as default are joined; an account with several such rows
            ' would repeat the link row once per owner.
            Temp &= "LEFT JOIN BN_AccountOwner BAO ON A.BN_Account_ID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            Temp &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID " & vbCrLf
            Temp &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            Temp &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            Temp &= "" & vbCrLf

            ' Wrapping the query as derived table Q lets Where_ and the ORDER BY refer to alias
            ' columns such as GN_Person_ID_N and AccountNo.
            Dim Temp2 As String = ""
            Temp2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Temp2 &= "SELECT * FROM " & vbCrLf
            Temp2 &= "(" & Temp & ")Q" & vbCrLf
            Temp2 &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start with
            ' AND/OR, e.g. "AND AccountNo LIKE '12%'".
            Temp2 &= "" & Where_ & "" & vbCrLf
            Temp2 &= "ORDER BY AccountNo ASC" & vbCrLf

            Cnn.Open()

            cm.Connection = Cnn
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 2000
            cm.CommandText = Temp2
            cm.Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

            da.SelectCommand = cm

            da.Fill(ds)
            ' On failure Res stays the empty DataTable it was initialised with, so callers get no
            ' rows instead of an exception.
            Res = ds.Tables(0)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            cm.Dispose()
            da.Dispose()
            ds.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Lists every account that appears in the table for any user, with RowID carrying the account
    ''' id rather than the link row's id.
    ''' </summary>
    Public Function Select_All_2(ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim Res As New DataTable
        Dim da As New SqlDataAdapter
        Dim Cnn As New SqlConnection(CnString)
        Dim cm As New SqlCommand
        Try
            Dim Temp As String
            Temp = ""
            Temp &= "SELECT A.BN_Account_ID AS RowID" & vbCrLf
            Temp &= ",BA.AccountNo" & vbCrLf
            Temp &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Temp &= "FROM SC_UserInfoRestrictedBN_Account A" & vbCrLf
            Temp &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
            Temp &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            Temp &= "LEFT JOIN BN_AccountOwner BAO ON A.BN_Account_ID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            Temp &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID " & vbCrLf
            Temp &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            Temp &= "WHERE (1 = 1)" & vbCrLf
            ' GROUP BY collapses accounts restricted for several users into one row each.
            Temp &= "GROUP BY A.BN_Account_ID, BA.AccountNo, P.RowName " & vbCrLf
            Temp &= "" & vbCrLf

            Dim Temp2 As String = ""
            Temp2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Temp2 &= "SELECT * FROM " & vbCrLf
            Temp2 &= "(" & Temp & ")Q" & vbCrLf
            Temp2 &= "WHERE (1=1) " & vbCrLf
            Temp2 &= "" & Where_ & "" & vbCrLf
            Temp2 &= "ORDER BY AccountNo ASC" & vbCrLf

            Cnn.Open()

            cm.Connection = Cnn
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 2000
            cm.CommandText = Temp2
            ' No parameters are added, so any Where_ text passed here cannot refer to @
            ' parameters.
            da.SelectCommand = cm

            da.Fill(ds)
            ' As in Select_All, a failure leaves Res as an empty table.
            Res = ds.Tables(0)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            cm.Dispose()
            da.Dispose()
            ds.Dispose()
            If (Cnn.State = ConnectionState.Open) Then
                Cnn.Close()
            End If
        End Try

        Return Res
    End Function

End Class
End Namespace
