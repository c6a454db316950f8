Option Explicit On
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Treasury
Public Class TR_ChequeRecH
    ''' <summary>
    ''' Prefix written to PublicVariables.Err_.ErrRutine in every catch block and followed by the
    ''' method name, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.Treasury.TR_ChequeRecH.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequeRecH."

#Region "WelmeviaSQL"
    ''' <summary>
    ''' Table name handed to the SQL builder for insert, update, delete and select-by-id. The
    ''' hand-written queries further down spell TR_ChequeRecH literally instead, so renaming the
    ''' table means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "TR_ChequeRecH"

    ''' <summary>
    ''' Column-name constants. Insert_ and Update_ pair them by position with their Values arrays,
    ''' and the Get_ helpers read DataRow items by them, so each string must match the database
    ''' column spelling exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
    Public Const TR_Fix_ChequeRecAction_ID As String = "TR_Fix_ChequeRecAction_ID"

    Public Const TR_Fix_ChequeType_ID As String = "TR_Fix_ChequeType_ID"
    ''' <summary>
    ''' GN_Person_ID, TR_GuarantyType_ID, TR_GuarantyTypeObverse_ID and the two payer ids are
    ''' written as NULL whenever Insert_ or Update_ receives -1 for them.
    ''' </summary>
    Public Const TR_GuarantyType_ID As String = "TR_GuarantyType_ID"
    Public Const TR_GuarantyTypeObverse_ID As String = "TR_GuarantyTypeObverse_ID"
    ''' <summary>
    ''' Tot is the amount column. It is stored from a Decimal argument, read back by Get_Tot and
    ''' summed by Get_SUM_Tot.
    ''' </summary>
    Public Const Tot As String = "Tot"
    Public Const Babat As String = "Babat"
    ''' <summary>
    ''' FDate1 and FDate2 are stored as the strings the caller passes. Select_All can compare either
    ''' one, or any other column named by FDate_FieldName_, with BETWEEN.
    ''' </summary>
    Public Const FDate1 As String = "FDate1"
    Public Const FDate2 As String = "FDate2"
    Public Const BankName As String = "BankName"
    Public Const ShobeName As String = "ShobeName"
    Public Const BankAccountNo As String = "BankAccountNo"
    Public Const Serial As String = "Serial"
    ''' <summary>
    ''' BN_Account_ID and BN_Loan_ID are written only by Insert_; the full Update_ leaves them out.
    ''' A value other than -1 from their Get_ helpers makes CanEdit and CanDelete refuse the row.
    ''' </summary>
    Public Const BN_Account_ID As String = "BN_Account_ID"
    Public Const BN_Loan_ID As String = "BN_Loan_ID"
    Public Const TR_Fix_ChequeRecFromType_ID As String = "TR_Fix_ChequeRecFromType_ID"
    Public Const AC_AccountTree_ID_Payer As String = "AC_AccountTree_ID_Payer"
    Public Const AC_AccountFloat_ID_Payer As String = "AC_AccountFloat_ID_Payer"

    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Both Update_ overloads
    ''' fill UpdatedBy, FDateUpdate, FTimeUpdate and UpdateServerDateTime. No method here writes
    ''' InsertServerDateTime.
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"

    ''' <summary>
    ''' Every update through this class raises RowUpdateVersion by one. UniqueIdentifierValue is
    ''' taken from the caller on insert and is not updated here.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


#End Region

    ''' <summary>
    ''' Only Insert_, both Update_ overloads and Delete_ use this transaction. Every select method
    ''' opens its own connection from PublicVariables.CnString and ignores both Transaction_ and
    ''' Connection_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Write commands are attached to this connection, but nothing in this class opens or closes
    ''' it. The caller owns its lifetime and must have it open before a write.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Constructor for write work: the caller supplies the transaction and its connection. This
    ''' class never commits or rolls back, so its writes succeed or fail together with the caller's
    ''' other work in that transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing. That is enough for the select, Get_ and Can*
    ''' methods, but a write with no connection fails inside ExecuteNonQuery and comes back as False
    ''' through the catch blocks.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Inserts one cheque header from the arguments plus the company, user, date and time taken
    ''' from the session. Returns True when the statement affects at least one row. Returns False on
    ''' zero rows or on any exception; the details go to PublicVariables.Err_ and the exception is
    ''' not rethrown.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_ChequeType_ID_ As Integer _
     , ByVal TR_GuarantyType_ID_ As Object _
    , ByVal TR_GuarantyTypeObverse_ID_ As Object _
     , ByVal GN_Person_ID_ As Object _
     , ByVal TR_Coffer_ID_ As Long _
     , ByVal TR_Fix_ChequeRecAction_ID_ As ERP_Common.Enums.TR_Fix_ChequeRecAction _
     , ByVal Tot_ As Decimal _
 , ByVal Babat_ As String _
      , ByVal FDate1_ As String _
      , ByVal FDate2_ As String _
      , ByVal BankName_ As String _
      , ByVal ShobeName_ As String _
      , ByVal BankAccountNo_ As String _
      , ByVal Serial_ As String _
        , ByVal BN_Account_ID_ As Object _
         , ByVal BN_Loan_ID_ As Object _
         , ByVal RowDesc_ As String _
        , ByVal TR_Fix_ChequeRecFromType_ID_ As Integer _
          , ByVal AC_AccountTree_ID_Payer_ As Object _
           , ByVal AC_AccountFloat_ID_Payer_ As Object _
    , ByVal UniqueIdentifierValue_ As String _
      ) As Boolean

        ' Default result, kept when ExecuteNonQuery affects no rows or an exception is caught.
        Insert_ = False
        Dim Sqlcmd As New SqlCommand

        Try


            ' The optional foreign keys arrive as Object so that -1 can mean "none" and be
            ' replaced by DBNull.Value, which writes NULL. For example, GN_Person_ID_ = -1 stores
            ' NULL, while 42 is stored as 42. TR_Coffer_ID_ and the Integer ids have no such
            ' sentinel and are written as given.
            If TR_GuarantyType_ID_ = -1 Then
                TR_GuarantyType_ID_ = DBNull.Value
            End If
            If TR_GuarantyTypeObverse_ID_ = -1 Then
                TR_GuarantyTypeObverse_ID_ = DBNull.Value
            End If
            If GN_Person_ID_ = -1 Then
                GN_Person_ID_ = DBNull.Value
            End If
            If BN_Account_ID_ = -1 Then
                BN_Account_ID_ = DBNull.Value
            End If
            If BN_Loan_ID_ = -1 Then
                BN_Loan_ID_ = DBNull.Value
            End If
            If AC_AccountTree_ID_Payer_ = -1 Then
                AC_AccountTree_ID_Payer_ = DBNull.Value
            End If
            If AC_AccountFloat_ID_Payer_ = -1 Then
                AC_AccountFloat_ID_Payer_ = DBNull.Value
            End If


            ' Company and inserting user come from the session in PublicVariables, not from the
            ' caller, so a new row is always filed under the current company and user.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' The date string from FarsiDate and the time string from MyFormatTime are produced on
            ' the client at call time and stored in FDateInsert and FTimeInsert.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Cols_Name and Values are matched index by index, with 25 entries each. Changing one
            ' array without the other shifts every later value into the wrong column. RowID is not
            ' supplied here.
            Dim Cols_Name() As Object = { _
            GN_Company_ID _
            , GN_Person_ID _
            , TR_Coffer_ID _
            , TR_Fix_ChequeRecAction_ID _
            , Tot _
            , Babat _
            , FDate1 _
            , FDate2 _
            , TR_Fix_ChequeType_ID _
            , TR_GuarantyType_ID _
            , TR_GuarantyTypeObverse_ID _
            , TR_Fix_ChequeRecFromType_ID _
            , AC_AccountTree_ID_Payer _
            , AC_AccountFloat_ID_Payer _
              , BankName _
     , ShobeName _
              , BankAccountNo _
            , Serial _
            , BN_Account_ID _
             , BN_Loan_ID _
            , RowDesc _
            , UniqueIdentifierValue _
            , InsertedBy _
            , FDateInsert _
            , FTimeInsert _
            }

            Dim Values() As Object = { _
            GN_Company_ID_ _
            , GN_Person_ID_ _
            , TR_Coffer_ID_ _
            , TR_Fix_ChequeRecAction_ID_ _
            , Tot_ _
            , Babat_ _
            , FDate1_ _
            , FDate2_ _
            , TR_Fix_ChequeType_ID_ _
            , TR_GuarantyType_ID_ _
            , TR_GuarantyTypeObverse_ID_ _
            , TR_Fix_ChequeRecFromType_ID_ _
            , AC_AccountTree_ID_Payer_ _
            , AC_AccountFloat_ID_Payer_ _
            , BankName_ _
            , ShobeName_ _
            , BankAccountNo_ _
            , Serial_ _
            , BN_Account_ID_ _
            , BN_Loan_ID_ _
            , RowDesc_ _
            , UniqueIdentifierValue_ _
            , UserID_ _
            , FDateInsert_ _
            , FTimeInsert_ _
        }

            ' The builder returns the command holding the insert text. Connection and transaction
            ' are assigned after it returns, so both must stay after this line.
            Sqlcmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Cols_Name, Values)
            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            ' ExecuteNonQuery reports the affected row count. Exit Function inside Try still runs
            ' Finally, so the command is disposed on success as well.
            Dim RowEffected As Integer = Sqlcmd.ExecuteNonQuery
            If RowEffected > 0 Then

                Insert_ = True
                Exit Function
            End If

        Catch ex As SqlException
            ' SQL errors record the message and a number of the form "<Err number>/<ErrorCode>".
            ' The function then falls through and returns False.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' Other exceptions are recorded through the VB Err object rather than through ex, and
            ' the result stays False.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on every path, including the early Exit Function on success.
            Sqlcmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Overwrites every editable column of the row whose id is RowID_ and stamps the update audit
    ''' columns. GN_Company_ID, BN_Account_ID, BN_Loan_ID, UniqueIdentifierValue and the insert
    ''' audit columns are not listed, so they keep their stored values. Returns True only when a row
    ''' with that id was changed.
    ''' </summary>
    Function Update_(ByVal RowID_ As Long _
     , ByVal TR_Fix_ChequeType_ID_ As Integer _
     , ByVal TR_GuarantyType_ID_ As Object _
    , ByVal TR_GuarantyTypeObverse_ID_ As Object _
     , ByVal GN_Person_ID_ As Object _
     , ByVal TR_Coffer_ID_ As Long _
     , ByVal TR_Fix_ChequeRecAction_ID_ As ERP_Common.Enums.TR_Fix_ChequeRecAction _
     , ByVal Tot_ As Decimal _
 , ByVal Babat_ As String _
      , ByVal FDate1_ As String _
      , ByVal FDate2_ As String _
      , ByVal BankName_ As String _
      , ByVal ShobeName_ As String _
      , ByVal BankAccountNo_ As String _
      , ByVal Serial_ As String _
         , ByVal RowDesc_ As String _
          , ByVal TR_Fix_ChequeRecFromType_ID_ As Integer _
          , ByVal AC_AccountTree_ID_Payer_ As Object _
           , ByVal AC_AccountFloat_ID_Payer_ As Object _
        ) As Boolean
        Update_ = False
        Dim Sqlcmd As New SqlCommand

        Try

            ' Same -1 to NULL rule as Insert_, applied only to the five Object parameters this
            ' overload takes.
            If TR_GuarantyType_ID_ = -1 Then
                TR_GuarantyType_ID_ = DBNull.Value
            End If
            If TR_GuarantyTypeObverse_ID_ = -1 Then
                TR_GuarantyTypeObverse_ID_ = DBNull.Value
            End If
            If GN_Person_ID_ = -1 Then
                GN_Person_ID_ = DBNull.Value
            End If
            If AC_AccountTree_ID_Payer_ = -1 Then
                AC_AccountTree_ID_Payer_ = DBNull.Value
            End If
            If AC_AccountFloat_ID_Payer_ = -1 Then
                AC_AccountFloat_ID_Payer_ = DBNull.Value
            End If
            Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two strings carry the <<Sql_Keyword>> marker and go to the builder alongside
            ' the ordinary values, paired with UpdateServerDateTime and RowUpdateVersion. Their
            ' text is the server clock GETDATE() and the stored version plus one, so a row at
            ' version 4 ends at version 5.
            Dim ControlDate As String = "<<Sql_Keyword>> GETDATE() "
            Dim ControlVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' 23 columns, paired by position with the 23 values below. The last two must stay
            ' aligned with ControlDate and ControlVersion.
            Dim Cols_Name() As Object = { _
              GN_Person_ID _
              , TR_Coffer_ID _
              , TR_Fix_ChequeRecAction_ID _
              , Tot _
              , Babat _
              , FDate1 _
              , FDate2 _
              , TR_Fix_ChequeType_ID _
              , TR_GuarantyType_ID _
              , TR_GuarantyTypeObverse_ID _
            , TR_Fix_ChequeRecFromType_ID _
            , AC_AccountTree_ID_Payer _
            , AC_AccountFloat_ID_Payer _
              , BankName _
     , ShobeName _
              , BankAccountNo _
            , Serial _
            , RowDesc _
            , UpdatedBy _
             , FDateUpdate _
             , FTimeUpdate _
             , UpdateServerDateTime _
           , RowUpdateVersion _
        }

            Dim Values() As Object = {
              GN_Person_ID_ _
              , TR_Coffer_ID_ _
              , TR_Fix_ChequeRecAction_ID_ _
              , Tot_ _
              , Babat_ _
              , FDate1_ _
              , FDate2_ _
              , TR_Fix_ChequeType_ID_ _
              , TR_GuarantyType_ID_ _
              , TR_GuarantyTypeObverse_ID_ _
            , TR_Fix_ChequeRecFromType_ID_ _
            , AC_AccountTree_ID_Payer_ _
            , AC_AccountFloat_ID_Payer_ _
              , BankName_ _
     , ShobeName_ _
              , BankAccountNo_ _
            , Serial_ _
            , RowDesc_ _
            , UserID_ _
             , FDateUpdate_ _
            , FTimeUpdate_ _
            , ControlDate _
            , ControlVersion _
        }

            ' The where text refers to @RowID. That parameter is supplied by the AddWithValue call
            ' below, so the two must keep the same name.
            Sqlcmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols_Name, Values _
                                    , "(RowID = @RowID)")

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            Sqlcmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Zero affected rows means no row had that id. The result then stays False and no
            ' error is recorded in Err_.
            Dim RowEffected As Integer = Sqlcmd.ExecuteNonQuery
            If RowEffected > 0 Then

                Update_ = True
                Exit Function

            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Sqlcmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Changes only the action status of one row, plus the update audit columns and the version,
    ''' leaving all cheque details untouched. It has the same True/False result and error recording
    ''' as the full overload.
    ''' </summary>
    Function Update_(ByVal RowID_ As Long _
     , ByVal TR_Fix_ChequeRecAction_ID_ As ERP_Common.Enums.TR_Fix_ChequeRecAction _
       ) As Boolean
        Update_ = False
        Dim Sqlcmd As New SqlCommand

        Try

            Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim ControlDate As String = "<<Sql_Keyword>> GETDATE() "
            ' Same marker expressions as the full overload: server time, and the stored version
            ' plus one.
            Dim ControlVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Six columns, paired by position with the six values below.
            Dim Cols_Name() As Object = { _
           TR_Fix_ChequeRecAction_ID _
            , UpdatedBy _
             , FDateUpdate _
             , FTimeUpdate _
             , UpdateServerDateTime _
           , RowUpdateVersion _
        }

            Dim Values() As Object = {
               TR_Fix_ChequeRecAction_ID_ _
            , UserID_ _
             , FDateUpdate_ _
        , FTimeUpdate_ _
            , ControlDate _
            , ControlVersion _
        }

            Sqlcmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols_Name, Values _
                                    , "(RowID = @RowID)")

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            Sqlcmd.Parameters.AddWithValue("@RowID", RowID_)

            ' True only when the row with RowID_ exists and was updated.
            Dim RowEffected As Integer = Sqlcmd.ExecuteNonQuery
            If RowEffected > 0 Then

                Update_ = True
                Exit Function

            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Sqlcmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the header row whose RowID equals RowID_ and returns True only when a row was
    ''' removed. The builder receives the where column and value as parallel arrays. Rows in other
    ''' tables that refer to this header are not touched here.
    ''' </summary>
    Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Sqlcmd As New SqlCommand

        Try

            ' RowID here is the column-name constant and RowID_ is the value. Both arrays must
            ' keep the same length and order.
            Dim Where_Fields() As Object = {RowID}
            Dim Where_Values() As Object = {RowID_}

            Sqlcmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Where_Fields, Where_Values)

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            Dim RowEffected As Integer = Sqlcmd.ExecuteNonQuery
            If RowEffected > 0 Then

                Delete_ = True
                Exit Function

            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sqlcmd.Dispose()
        End Try

    End Function

#Region "SELECT"
    ''' <summary>
    ''' Reads one row by id into a DataTable on a connection of its own, independent of any
    ''' transaction set on this object. Unlike the write methods, it records the error and then
    ''' rethrows, so callers see exceptions.
    ''' </summary>
    Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        ' A new connection is opened per call and closed in Finally. Each Get_ helper below calls
        ' this method, so every helper call costs one round trip.
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand

        Try

            Sqlconn.Open()

            Sqlcmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Sqlcmd.Connection = Sqlconn

            Sqlcmd.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Sqlcmd
            DA.Fill(DS)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Throw with no operand rethrows the same exception with its original stack trace,
            ' after Err_ has been filled.
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Sqlcmd.Dispose()
            DA.Dispose()
            ' The state check lets Finally run even when Open itself failed.
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        ' Reached only when Fill succeeded. An id that matches nothing yields a table with zero
        ' rows, which callers test with Rows.Count.
        Return DS.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's cheque headers of one cheque type, with names joined from
    ''' coffer, person, action, type, guaranty, bank account, loan and users. Rows are filtered by a
    ''' date range on a caller-chosen column and by optional action, person and bank filters.
    ''' </summary>
    Function Select_All(ByVal TR_Fix_ChequeType_ID_ As ERP_Common.Enums.TR_Fix_ChequeType _
                              , ByVal GN_Person_ID_ As Long _
                               , ByVal TR_Fix_ChequeRecAction_IDs_ As String _
                 , ByVal FDate_FieldName_ As String _
                 , ByVal FDate1_ As String _
                 , ByVal FDate2_ As String _
                 , ByVal OnlyShow_With_BN_Account_ID_ As Boolean _
                 , ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand

        Try

            ' Inner query. Its aliases, such as GN_Person_ID_N, become ordinary columns of Q, so
            ' the caller's Where_ can filter on them.
            Dim Sql_Str As String = ""
            Sql_Str += "SELECT A.*" & vbCrLf
            Sql_Str += ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            Sql_Str += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            Sql_Str += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Sql_Str += ",FCRA.StatusName" & vbCrLf

            Sql_Str += ",FCT.RowName AS TR_Fix_ChequeType_ID_N " & vbCrLf
            Sql_Str += ",FGT.RowName AS TR_GuarantyType_ID_N " & vbCrLf
            Sql_Str += ",FGTO.RowName AS TR_GuarantyTypeObverse_ID_N " & vbCrLf & vbCrLf

            Sql_Str += ",BNA.AccountNo AS BN_Account_AccountNo" & vbCrLf
            Sql_Str += ",BNL.LoanNo AS BN_Loan_LoanNo" & vbCrLf

            Sql_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Str += "FROM TR_ChequeRecH A " & vbCrLf
            Sql_Str += "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_Fix_ChequeType FCT ON A.TR_Fix_ChequeType_ID = FCT.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_GuarantyType FGT ON A.TR_GuarantyType_ID = FGT.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_GuarantyTypeObverse FGTO ON A.TR_GuarantyTypeObverse_ID = FGTO.RowID" & vbCrLf

            Sql_Str += "LEFT JOIN BN_Account BNA ON A.BN_Account_ID = BNA.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN BN_Loan BNL ON A.BN_Loan_ID = BNL.RowID" & vbCrLf

            Sql_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str += "AND (A.TR_Fix_ChequeType_ID = @TR_Fix_ChequeType_ID)" & vbCrLf
            ' FDate_FieldName_ is placed into the text as a column name of A, so it must be an
            ' existing column such as FDate1 or FDate2. BETWEEN includes both ends of the range.
            Sql_Str += "AND (A." & FDate_FieldName_ & " BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' The id list goes inside IN( ) exactly as written, so it must already be
            ' comma-separated numbers such as "1,3,4". A blank or whitespace-only string skips
            ' this filter.
            If TR_Fix_ChequeRecAction_IDs_.Trim.Length > 0 Then
                Sql_Str += "AND (A.TR_Fix_ChequeRecAction_ID IN(" & TR_Fix_ChequeRecAction_IDs_ & ") )" & vbCrLf
            End If
            ' -1 means every person, and any id from 0 upward adds the person filter.
            ' @GN_Person_ID is added to the command below in both cases.
            If GN_Person_ID_ > -1 Then
                Sql_Str += "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            End If

            ' Keeps only rows linked either to a bank account or to a loan.
            If OnlyShow_With_BN_Account_ID_ Then
                Sql_Str += "AND ((A.BN_Account_ID IS NOT NULL) OR (A.BN_Loan_ID IS NOT NULL) ) " & vbCrLf
            End If

            Sql_Str += vbCrLf

            Dim Str As String = ""
            ' The batch first switches to READ UNCOMMITTED. The select then does not wait on rows
            ' locked by open transactions and may include their uncommitted changes.
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT * FROM " & vbCrLf
            Str += "(" & Sql_Str & ")Q" & vbCrLf
            ' WHERE (1=1) gives Where_ something to attach to. Where_ must be empty or begin with
            ' AND or OR, and it filters on the columns of Q.
            Str += "WHERE (1=1) " & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                ' The company parameter always comes from the session's current company.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)
                .Parameters.AddWithValue("@TR_Fix_ChequeType_ID", TR_Fix_ChequeType_ID_)
            End With

            DA.SelectCommand = Sqlcmd
            DA.Fill(DS)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Sqlcmd.Dispose()
            DA.Dispose()
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        ' DS holds a single table because the SET statement at the start of the batch returns no
        ' result set.
        Return DS.Tables(0)

    End Function
    ''' <summary>
    ''' Same shape as Select_All, without the date, person and bank filters and with fewer joins.
    ''' Three constant columns are added so that the result carries BN_Account__AccountNo,
    ''' BN_Customer__PersonRowName and BN_Loan__LoanNo.
    ''' </summary>
    Function Select_For_Operation(ByVal TR_Fix_ChequeType_ID_ As ERP_Common.Enums.TR_Fix_ChequeType _
                                     , ByVal TR_Fix_ChequeRecAction_IDs_ As String _
                                             , ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand

        Try

            Dim Sql_Str As String = ""
            Sql_Str += "SELECT A.*" & vbCrLf
            Sql_Str += ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            Sql_Str += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            Sql_Str += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Sql_Str += ",FCRA.StatusName" & vbCrLf

            ' These are constant empty strings, not lookups, so every row gets N'' in all three
            ' columns.
            Sql_Str += ",N'' as BN_Account__AccountNo" & vbCrLf
            Sql_Str += ",N'' as BN_Customer__PersonRowName" & vbCrLf
            Sql_Str += ",N'' as BN_Loan__LoanNo" & vbCrLf

            Sql_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Str += "FROM TR_ChequeRecH A " & vbCrLf
            Sql_Str += "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf

            Sql_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str += "AND (A.TR_Fix_ChequeType_ID = @TR_Fix_ChequeType_ID)" & vbCrLf

            ' Same verbatim IN-list rule as Select_All: comma-separated numbers, or blank to skip
            ' the filter.
            If TR_Fix_ChequeRecAction_IDs_.Trim.Length > 0 Then
                Sql_Str += "AND (A.TR_Fix_ChequeRecAction_ID IN(" & TR_Fix_ChequeRecAction_IDs_ & ") )" & vbCrLf
            End If

            Sql_Str += vbCrLf

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT * FROM " & vbCrLf
            Str += "(" & Sql_Str & ")Q" & vbCrLf
            Str += "WHERE (1=1) " & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                ' Only company and cheque type are bound. Every other condition comes from the id
                ' list or from Where_.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_ChequeType_ID", TR_Fix_ChequeType_ID_)
            End With

            DA.SelectCommand = Sqlcmd
            DA.Fill(DS)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_Operation"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_Operation"
            Throw
        Finally
            Sqlcmd.Dispose()
            DA.Dispose()
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        Return DS.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's cheque headers that have no bank account and no matching
    ''' accounting document line, with person, action, detail and document columns joined. Where_
    ''' narrows the result further on the outer Q.
    ''' </summary>
    Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand

        Try

            Dim Sql_Str As String = ""
            Sql_Str += "SELECT A.*" & vbCrLf
            Sql_Str += ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            Sql_Str += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            Sql_Str += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Sql_Str += ",FCRA.StatusName" & vbCrLf & vbCrLf

            Sql_Str += ",DD.AC_DocH_ID " & vbCrLf
            Sql_Str += ",DH.DocNo" & vbCrLf
            Sql_Str += ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            Sql_Str += ",DH.AC_FinancialYear_ID" & vbCrLf

            Sql_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Str += "FROM TR_ChequeRecH A " & vbCrLf
            Sql_Str += "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf
            ' Joins only detail rows whose action id is 1. A header with several such rows appears
            ' once for each of them.
            Sql_Str += "LEFT JOIN TR_ChequeRecD CRD ON A.RowID = CRD.TR_ChequeRecH_ID AND CRD.TR_Fix_ChequeRecAction_ID = 1" & vbCrLf

            Sql_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Document lines are matched on AutoDocID = header RowID, with the fixed values
            ' AC_Fix_AutoDoc_ID 3 and AutoDoc_Recognition 1.
            Sql_Str += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 3 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            Sql_Str += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' Keeping only rows where the document-line join found nothing turns the LEFT JOIN
            ' into a "has no such line" test.
            Sql_Str += "WHERE (DD.RowID IS NULL)" & vbCrLf

            Sql_Str += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Lets through headers with no action-1 detail row, as well as headers whose action-1
            ' row has no TR_RecPayH_ID.
            Sql_Str += "AND (CRD.TR_RecPayH_ID IS NULL)" & vbCrLf
            ' Excludes headers tied to a bank account. Loan-linked headers are not excluded by
            ' this condition.
            Sql_Str += "AND (A.BN_Account_ID IS NULL)" & vbCrLf

            Sql_Str += vbCrLf

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT * FROM " & vbCrLf
            Str += "(" & Sql_Str & ")Q" & vbCrLf
            Str += "WHERE (1=1) " & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DA.SelectCommand = Sqlcmd
            DA.Fill(DS)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Finally
            Sqlcmd.Dispose()
            DA.Dispose()
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        Return DS.Tables(0)

    End Function

    ''' <summary>
    ''' Lists every header tied to one loan, with action and user names. The loan id is the only
    ''' built-in condition, with no company filter, and Where_ is appended after WHERE (1=1) on Q.
    ''' </summary>
    Function Select_With_BN_Loan_ID(ByVal BN_Loan_ID_ As Long _
        , ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand

        Try

            Dim Sql_Str As String = ""
            Sql_Str += "SELECT A.*" & vbCrLf
            Sql_Str += ",FCRA.RowName AS TR_Fix_ChequeRecAction_ID_N" & vbCrLf
            Sql_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Str += "FROM TR_ChequeRecH A " & vbCrLf
            Sql_Str += "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Sql_Str += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf

            Sql_Str += vbCrLf

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT * FROM " & vbCrLf
            Str += "(" & Sql_Str & ")Q" & vbCrLf
            Str += "WHERE (1=1) " & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With

            DA.SelectCommand = Sqlcmd
            DA.Fill(DS)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_With_BN_Loan_ID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_With_BN_Loan_ID"
            Throw
        Finally
            Sqlcmd.Dispose()
            DA.Dispose()
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        Return DS.Tables(0)

    End Function


    ''' <summary>
    ''' Returns TR_RecPayH_ID from the detail row picked by TR_ChequeRecD.Get_Min_RowID for this
    ''' header. Returns -1 when no row comes back or when -1 is the value GetNumericValue falls back
    ''' to.
    ''' </summary>
    Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim TR_ChequeRecD As New TR_ChequeRecD
        Dim DT As DataTable
        ' Two calls on the detail class: the first finds the detail row id, the second reads that
        ' row.
        DT = TR_ChequeRecD.Select_By_RowID(TR_ChequeRecD.Get_Min_RowID(RowID_))
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("TR_RecPayH_ID"), -1))
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Reads the Tot amount of one header and returns 0 when the id is not found. Costs one
    ''' Select_By_RowID round trip.
    ''' </summary>
    Function Get_Tot(ByVal RowID_ As Long) As Decimal

        Dim Retval As Decimal = 0
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(Tot), 0)
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Returns the linked bank account id, with -1 as the fallback for a missing row or a
    ''' non-numeric column. CanEdit and CanDelete treat any value other than -1 as a bank-generated
    ''' row.
    ''' </summary>
    Function Get_BN_Account_ID(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(BN_Account_ID), -1))
        End If
        Return Retval

    End Function
    ''' <summary>
    ''' Same as Get_BN_Account_ID but for the loan column, again with -1 as the fallback.
    ''' </summary>
    Function Get_BN_Loan_ID(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(BN_Loan_ID), -1))
        End If
        Return Retval

    End Function


    ''' <summary>
    ''' Counts the current company's headers that match Where_. Where_ is appended after the company
    ''' condition, so it must begin with AND and use alias A, for example "AND A.TR_Coffer_ID = 5".
    ''' On any error it records the error in Err_ and returns 0 instead of throwing.
    ''' </summary>
    Public Overloads Function Get_COUNT(ByVal Where_ As String) As Integer

        Dim Retval As Integer = 0
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand
        Try

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT COUNT(*) " & vbCrLf
            Str += "FROM TR_ChequeRecH A" & vbCrLf
            Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            ' CommandTimeout is measured in seconds, so this count may run for up to 2000 seconds
            ' before the client stops waiting.
            Sqlcmd.CommandTimeout = 2000 'Estefade Shod ta Team Server Baray Manage kardane System khatayi Iterface za Nashe
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' ExecuteScalar returns the single COUNT value, with 0 as the fallback passed to
            ' GetNumericValue.
            Retval = WelmeviaValidation.Validating.GetNumericValue(Sqlcmd.ExecuteScalar, 0)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT"
        Finally
            Sqlcmd = Nothing
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        Return Retval

    End Function

    ''' <summary>
    ''' Sums Tot over the current company's headers that match Where_, under the same AND-prefixed,
    ''' alias-A rule as Get_COUNT. Errors are recorded in Err_ and the method returns 0.
    ''' </summary>
    Public Overloads Function Get_SUM_Tot(ByVal Where_ As String) As Decimal

        Dim Retval As Decimal = 0
        Dim Sqlconn As New SqlConnection(PublicVariables.CnString)
        Dim Sqlcmd As New SqlCommand
        Try

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str += "SELECT SUM(A.Tot) " & vbCrLf
            Str += "FROM TR_ChequeRecH A" & vbCrLf
            Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str += Where_ & vbCrLf
            Str += "" & vbCrLf

            Sqlconn.Open()

            Sqlcmd.Connection = Sqlconn
            Sqlcmd.CommandTimeout = 2000 'Estefade Shod ta Team Server Baray Manage kardane System khatayi Iterface za Nashe
            Sqlcmd.CommandType = CommandType.Text
            Sqlcmd.CommandText = Str
            With Sqlcmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' SUM over no matching rows is NULL, which ExecuteScalar returns as DBNull. 0 is the
            ' fallback passed for that case.
            Retval = WelmeviaValidation.Validating.GetNumericValue(Sqlcmd.ExecuteScalar, 0)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SUM_Tot"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err().Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SUM_Tot"
        Finally
            Sqlcmd = Nothing
            If Sqlconn.State = ConnectionState.Open Then Sqlconn.Close()
        End Try

        Return Retval

    End Function
    ''' <summary>
    ''' Returns the payer account-tree id of one header, with -1 as the fallback for a missing row
    ''' or NULL. Costs one round trip.
    ''' </summary>
    Function Get_AC_AccountTree_ID_Payer(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(AC_AccountTree_ID_Payer), -1))
        End If
        Return Retval

    End Function
    ''' <summary>
    ''' Returns the payer float-account id, with the same -1 fallback and one round trip as the
    ''' helper above.
    ''' </summary>
    Function Get_AC_AccountFloat_ID_Payer(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(AC_AccountFloat_ID_Payer), -1))
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Returns TR_Fix_ChequeRecFromType_ID of one header, or -1 when the row is missing or the
    ''' value is not numeric.
    ''' </summary>
    Function Get_TR_Fix_ChequeRecFromType_ID(ByVal RowID_ As Long) As Long

        Dim Retval As Long = -1
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(TR_Fix_ChequeRecFromType_ID), -1))
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Returns the cheque serial text, with an empty string as the fallback for a missing row or
    ''' NULL.
    ''' </summary>
    Function Get_Serial(ByVal RowID_ As Long) As String

        Dim Retval As String = ""
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item(Serial), "")
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Returns the stored bank name, falling back to an empty string as Get_Serial does.
    ''' </summary>
    Function Get_BankName(ByVal RowID_ As Long) As String

        Dim Retval As String = ""
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item(BankName), "")
        End If
        Return Retval

    End Function

    ''' <summary>
    ''' Returns ShobeName, falling back to an empty string as the other string helpers do.
    ''' </summary>
    Public Function Get_ShobeName(ByVal RowID_ As Long) As String
        Dim Retval As String = ""
        Dim DT As DataTable
        DT = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            Retval = WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item(ShobeName), "")
        End If
        Return Retval
    End Function

#End Region

#Region "CanEdit - CanDelete"
    ''' <summary>
    ''' Decides whether a header may be edited; when IsShowErrMsg_ is True and the answer is no, it
    ''' also shows the reason held in Err_. The checks run in order and the first failure wins: the
    ''' row exists, it has no bank account link, it has no loan link, it has at most one detail row,
    ''' and any accounting document generated for it is neither locked nor from another financial
    ''' year.
    ''' </summary>
    Function CanEdit(ByVal RowID_ As Long _
            , ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanEdit = False

        ' Cleared first, so ErrDesc afterwards holds only the reason from this check, or nothing
        ' when the result is True.
        PublicVariables.Err_.ClearErr()

        ' A fresh instance is enough because Select_By_RowID uses its own connection. The same row
        ' is read again by Get_BN_Account_ID and by Get_BN_Loan_ID, so this path makes three
        ' reads.
        Dim TR_ChequeRecH As New TR_ChequeRecH
        Dim DT As DataTable
        DT = TR_ChequeRecH.Select_By_RowID(RowID_)
        If DT.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "چک انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Get_BN_Account_ID(RowID_) <> -1 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
        ElseIf Get_BN_Loan_ID(RowID_) <> -1 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
        Else
            Dim TR_ChequeRecD As New TR_ChequeRecD
            Dim Count_TR_ChequeRecD As Long = TR_ChequeRecD.Get_Count_RowID(RowID_)
            ' A header with exactly one detail row passes. A count of 2 or more sets the message
            ' and jumps to lbl_Return.
            If Count_TR_ChequeRecD > 1 Then
                PublicVariables.Err_.ErrDesc = "بر روی این چک عملیات صورت پذیرفته است، امکان ویرایش وجود ندارد"
                GoTo lbl_Return
            End If
            Dim AC_DocD As New Accounting.AC_DocD
            Dim AC_DocH As New Accounting.AC_DocH

            ' -1 means no accounting document header was found for this cheque under the CheckRec
            ' auto-document type, and the document checks below are skipped.
            Dim AC_DocH_ID_RowID_ As Long = AC_DocD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.CheckRec, RowID_)

            If AC_DocH_ID_RowID_ <> -1 Then
                DT = AC_DocH.Select_By_RowID(AC_DocH_ID_RowID_)
                ' Stays -1 if the document header row cannot be read. The year comparison below
                ' then fails unless the current year's RowID is also -1.
                Dim AC_FinancialYear_ID As Long = -1
                If DT.Rows.Count > 0 Then
                    AC_FinancialYear_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("AC_FinancialYear_ID"), -1))
                End If
                ' The lock check comes before the year check, so a locked document reports the
                ' lock message even when it also belongs to another year.
                If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_RowID_, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo lbl_Return
                End If
                If AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo lbl_Return
                End If
            End If

            ' Reached only when no earlier check jumped to lbl_Return.
            CanEdit = True
        End If
' Every failing path arrives here with the result still False and ErrDesc set.
lbl_Return:

        If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()



    End Function
    ''' <summary>
    ''' Same checks, in the same order, as CanEdit, but with delete-specific messages. When a rule
    ''' changes in one of the two methods, the other needs the same change.
    ''' </summary>
    Function CanDelete(ByVal RowID_ As Long _
              , ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete = False


        PublicVariables.Err_.ClearErr()

        Dim TR_ChequeRecH As New TR_ChequeRecH
        Dim DT As DataTable
        DT = TR_ChequeRecH.Select_By_RowID(RowID_)
        If DT.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "چک انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Get_BN_Account_ID(RowID_) <> -1 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
        ElseIf Get_BN_Loan_ID(RowID_) <> -1 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
        Else
            Dim TR_ChequeRecD As New TR_ChequeRecD
            Dim Count_TR_ChequeRecD As Long = TR_ChequeRecD.Get_Count_RowID(RowID_)
            ' As in CanEdit, more than one detail row blocks the action and skips straight to
            ' lbl_Return.
            If Count_TR_ChequeRecD > 1 Then
                PublicVariables.Err_.ErrDesc = "بر روی این چک عملیات صورت پذیرفته است، امکان حذف وجود ندارد"
                GoTo lbl_Return
            End If
            Dim AC_DocD As New Accounting.AC_DocD
            Dim AC_DocH As New Accounting.AC_DocH

            Dim AC_DocH_ID_RowID_ As Long = AC_DocD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.CheckRec, RowID_)

            If AC_DocH_ID_RowID_ <> -1 Then
                DT = AC_DocH.Select_By_RowID(AC_DocH_ID_RowID_)
                Dim AC_FinancialYear_ID As Long = -1
                If DT.Rows.Count > 0 Then
                    AC_FinancialYear_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("AC_FinancialYear_ID"), -1))
                End If
                ' The lock check again precedes the financial-year check.
                If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_RowID_, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo lbl_Return
                End If
                If AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo lbl_Return
                End If
            End If

            CanDelete = True
        End If
lbl_Return:

        If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()



    End Function

    ''' <summary>
    ''' Delete check for headers created from the banking side. Unlike CanDelete, it does not reject
    ''' rows linked to a bank account or loan. Instead it uses those links to choose which
    ''' auto-document type to look up, then applies the same detail-count, lock and financial-year
    ''' checks.
    ''' </summary>
    Function CanDelete_With_BN_Account_ID(ByVal RowID_ As Long _
            , ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete_With_BN_Account_ID = False

        PublicVariables.Err_.ClearErr()

        Dim TR_ChequeRecH As New TR_ChequeRecH
        Dim DT As DataTable
        DT = TR_ChequeRecH.Select_By_RowID(RowID_)
        If DT.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "چک انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            ' Both helpers return -1 for a missing row or NULL, so the > 0 tests below treat those
            ' cases as having no link.
            Dim BN_Account_ID_ As Long = Get_BN_Account_ID(RowID_)
            Dim BN_Loan_ID_ As Long = Get_BN_Loan_ID(RowID_)
            Dim TR_ChequeRecD As New TR_ChequeRecD
            Dim Count_TR_ChequeRecD As Long = TR_ChequeRecD.Get_Count_RowID(RowID_)
            If Count_TR_ChequeRecD > 1 Then
                PublicVariables.Err_.ErrDesc = "بر روی این چک عملیات صورت پذیرفته است، امکان حذف وجود ندارد"
                GoTo lbl_Return
            End If
            ' The chosen type is None when there is no link, BN_BaracheNew_CheckRec with a bank
            ' account, and BN_Loan_Installment with a loan. The loan test runs second and wins, so
            ' a row with account 5 and loan 7 uses BN_Loan_Installment.
            Dim AC_Fix_AutoDoc As ERP_Common.Enums.AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc.None
            If BN_Account_ID_ > 0 Then AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc.BN_BaracheNew_CheckRec
            If BN_Loan_ID_ > 0 Then AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc.BN_Loan_Installment
            Dim AC_DocD As New Accounting.AC_DocD
            Dim AC_DocH As New Accounting.AC_DocH

            ' With None, the result of this lookup alone decides whether the document checks run;
            ' -1 skips them.
            Dim AC_DocH_ID_RowID_ As Long = AC_DocD.Get_AC_DocH_ID(AC_Fix_AutoDoc, RowID_)

            If AC_DocH_ID_RowID_ <> -1 Then
                DT = AC_DocH.Select_By_RowID(AC_DocH_ID_RowID_)
                Dim AC_FinancialYear_ID As Long = -1
                If DT.Rows.Count > 0 Then
                    AC_FinancialYear_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("AC_FinancialYear_ID"), -1))
                End If
                If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_RowID_, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo lbl_Return
                End If
                If AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo lbl_Return
                End If
            End If

            CanDelete_With_BN_Account_ID = True
        End If
lbl_Return:

        ' Shows the stored reason only when the check failed and messages were requested.
        If Not CanDelete_With_BN_Account_ID And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function


#End Region

End Class
End Namespace
