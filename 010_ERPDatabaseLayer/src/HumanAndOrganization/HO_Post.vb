Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.HumanAndOrganization

Namespace HumanAndOrganization
Public Class HO_Post
#Region "Constants"
    ''' <summary>
    ''' Prefix joined with each method's name to fill Err_.ErrRutine, so a recorded error shows
    ''' which routine in this class failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.HumanAndOrganization.HO_Post."
#End Region

#Region "TableInfo"
    'TableInfo-Begin
    Public Const TableName_ As String = "HO_Post"
    ''' <summary>
    ''' The column-name constants serve both as SQL identifiers and, with "@" in front, as parameter
    ''' names; FieldName_ arrays and query text in this class are built only from them.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const DutiesOfPost As String = "DutiesOfPost"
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
    'TableInfo-End
#End Region

#Region "Transaction"
    ''' <summary>
    ''' Shared by Insert_, Update_ and Delete_, which run on this transaction; the caller opens the
    ''' connection, and commits or rolls back.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Used only by the write methods; the select and uniqueness methods ignore it and open their
    ''' own connection from CnString.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this overload before calling Insert_, Update_ or Delete_ so their commands join the
    ''' caller's connection and transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; with it, ExecuteNonQuery in the write
    ''' methods throws, the catch records the error, and they return False. The read methods still
    ''' work.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "MainSelect"
    ''' <summary>
    ''' Returns True once the insert has run and False on any exception, whose message, number and
    ''' routine go to Err_ rather than being thrown. The company, creating user, date and time come
    ''' from shared state, not from the arguments.
    ''' </summary>
    Public Function Insert_(ByVal HO_OrganizationChart_ID_ As Int64, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal DutiesOfPost_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        Dim Res As Boolean = False
        Dim Command As New SqlClient.SqlCommand
        Try
            ' CurrentCompanyInfo_ and CurrentUserInfo_ must be set before the call; their RowID
            ' values stamp the row with its company and creator.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            ' The sort key is derived from RowCode_ with 10 as the second argument, and Update_
            ' recomputes it the same way so the two stay in step with RowCode.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' FieldName_ and FieldValue are parallel arrays: the value at each index is written to
            ' the column at the same index. Adding or reordering a column means changing both
            ' arrays together.
            Dim FieldName_() As Object = {GN_Company_ID, HO_OrganizationChart_ID, RowCode, RowCodeSort, RowName, DutiesOfPost, UniqueIdentifierValue, RowDesc _
                                          , InsertedBy, FDateInsert, FTimeInsert}

            Dim FieldValue() As Object = {GN_Company_ID_, HO_OrganizationChart_ID_, RowCode_, RowCodeSort_, RowName_, DutiesOfPost_, UniqueIdentifierValue_, RowDesc_ _
                                          , InsertedBy_, FDateInsert_, FTimeInsert_}
            Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldName_, FieldValue)

            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' CommandTimeout is in seconds; the write methods allow 300, the read methods 2000.
            Command.CommandTimeout = 300
            Command.ExecuteNonQuery()

            Res = True
        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Command.Dispose()
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose RowID equals RowID_, stamps the updating
    ''' user, date and time, and increments RowUpdateVersion. It returns False and fills Err_ on
    ''' failure, just as Insert_ does.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal HO_OrganizationChart_ID_ As Int64, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal DutiesOfPost_ As String _
                            , ByVal RowDesc_ As String, ByVal IsActive_ As Boolean _
                            ) As Boolean
        Dim Res As Boolean = False
        Dim Command As New SqlClient.SqlCommand
        Try

            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are Sql_Keyword followed by a SQL expression rather than a literal.
            ' They ask for the server clock and for the stored version plus one, so a row at
            ' version 4 becomes 5.
            Dim UpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
            Dim RowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "

            Dim FieldName_() As Object = {HO_OrganizationChart_ID, RowCode, RowCodeSort, RowName _
                                          , DutiesOfPost, IsActive, RowDesc, UpdatedBy, FDateUpdate _
                                          , FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldValue() As Object = {HO_OrganizationChart_ID_, RowCode_, RowCodeSort_, RowName_ _
                                          , DutiesOfPost_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_ _
                                          , FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The filter names the @RowID parameter; its value is added only after the builder
            ' returns. That works because the parameter only has to exist before ExecuteNonQuery.
            Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_, FieldValue, "(" & RowID & " = @" & RowID & ")")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300
            Command.Parameters.AddWithValue("@" & RowID, RowID_)
            Command.ExecuteNonQuery()

            Res = True
        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Command.Dispose()
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Hands the RowID column and value to Build_Delete_Command, which forms the match condition.
    ''' It returns True when the command runs even if no row matched, and False with Err_ filled on
    ''' an exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Res As Boolean = False
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim FieldName_() As Object = {RowID}
            Dim FieldValue() As Object = {RowID_}
            Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldName_, FieldValue)

            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300
            Command.ExecuteNonQuery()

            Res = True
        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Command.Dispose()
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Unlike the write methods, this one opens its own connection and records errors in Err_ and
    ''' then rethrows them. When no row matches, it returns an empty DataTable rather than Nothing.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter

        Dim Cn_ As New SqlConnection(CnString)
        Dim Com_ As New SqlCommand
        Try
            Cn_.Open()

            Com_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)

            Com_.Connection = Cn_
            Com_.CommandTimeout = 2000
            Com_.Parameters.AddWithValue("@" & RowID, RowID_)
            DA_.SelectCommand = Com_
            DA_.Fill(DS_)

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Com_.Dispose()
            DA_.Dispose()
            ' Closes only a connection that actually opened, so a failed Open does not raise a
            ' second error from the Finally block.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's posts together with their chart code and name and the names of
    ''' the inserting and updating users. The list can be narrowed by active state, by a chart
    ''' subtree, and by the caller's extra Where_ text.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As Enums.IsActive, ByVal HO_OrganizationChart_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Com_ As New SqlCommand
        Try
            Dim IsActive_Condition_ As String = ""
            ' Each non-empty condition begins with "and" because it is appended after the inner
            ' WHERE on the company. All adds no condition, so both active and inactive rows are
            ' returned.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_Condition_ = ""
                Case Enums.IsActive.Yes
                    IsActive_Condition_ = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActive_Condition_ = "and (A.IsActive=0)"
            End Select

            Dim _SqlQ As String = ""
            _SqlQ &= "SELECT A.*" & vbNewLine
            ' The joined values get aliases made of the source column name plus _C or _N, such as
            ' HO_OrganizationChart_ID_N, and these names appear as columns of the returned table.
            _SqlQ &= ",OC.FullRowCode AS " & HO_OrganizationChart_ID & "_C" & vbNewLine
            _SqlQ &= ",OC.FullRowName AS " & HO_OrganizationChart_ID & "_N" & vbNewLine
            _SqlQ &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
            _SqlQ &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine
            _SqlQ &= "FROM " & TableName_ & " A" & vbNewLine
            ' The inner join drops any post whose chart row is missing. The user joins are left
            ' joins, so a missing user only leaves the _N column null.
            _SqlQ &= "INNER JOIN HO_OrganizationChart OC ON A." & HO_OrganizationChart_ID & " = OC." & RowID & vbNewLine
            _SqlQ &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1." & RowID & vbNewLine
            _SqlQ &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2." & RowID & vbNewLine
            _SqlQ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            ' -1 means no chart filter. Any other value looks up that chart's FullRowCode and
            ' keeps posts under it and its descendants.
            If Not HO_OrganizationChart_ID_ = -1 Then
                Dim OC_ As New HO_OrganizationChart
                Dim DT_ As DataTable = OC_.Select_By_RowID(HO_OrganizationChart_ID_)
                Dim FullRowCode_ As String = ""
                If DT_.Rows.Count > 0 Then
                    ' Passes "" as the fallback value, so a chart ID that finds no row leaves
                    ' FullRowCode_ empty.
                    FullRowCode_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT_.Rows(0)("FullRowCode"), "")
                End If
                ' Appending "-" on both sides matches whole segments. With FullRowCode "1-2",
                ' chart "1-2" gives "1-2-" and chart "1-2-5" gives "1-2-5-", and both match
                ' "1-2-%". Chart "1-20" gives "1-20-", which does not. An empty FullRowCode_ gives
                ' the pattern "-%".
                _SqlQ &= "AND (OC.FullRowCode + '-' LIKE @FullRowCode + '-%')" & vbNewLine
                Com_.Parameters.AddWithValue("@FullRowCode", FullRowCode_.Trim())
            End If
            _SqlQ &= IsActive_Condition_ & vbNewLine

            Dim _SqlQSelect As String = ""
            _SqlQSelect &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' The inner query is wrapped as Q, so Where_ filters on Q's columns, including the _C
            ' and _N aliases. "WHERE (1=1)" lets Where_ be empty or begin with AND.
            _SqlQSelect &= "SELECT * FROM " & vbNewLine
            _SqlQSelect &= "(" & _SqlQ & ")Q" & vbNewLine
            _SqlQSelect &= "WHERE (1=1) " & vbNewLine
            _SqlQSelect &= Where_ & vbNewLine
            _SqlQSelect &= "" & vbNewLine
            Cn_.Open()
            With Com_
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SqlQSelect
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                ' Every parameter must be added to Com_ before DA_.Fill. The @FullRowCode
                ' parameter was added earlier, while the query text was still being built.
                .Parameters.AddWithValue("@" & HO_OrganizationChart_ID, HO_OrganizationChart_ID_)
                DA_.SelectCommand = Com_
                DA_.Fill(DS_)
            End With

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
        Finally
            Com_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return DS_.Tables(0)
    End Function
#End Region


#Region "ExtraMethods"
    ''' <summary>
    ''' Returns True when no other post in the current company has this code. It compares the code
    ''' as given and also its GetFarsi and GetArabic forms, so variants that differ only in those
    ''' forms count as the same code.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64) As Boolean
        Dim Flag As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Com As New SqlClient.SqlCommand
        Try
            Dim _SqlQ As String = ""
            _SqlQ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SqlQ &= "SELECT COUNT(*) " & vbNewLine
            _SqlQ &= "FROM " & TableName_ & " A" & vbNewLine
            _SqlQ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            _SqlQ &= "AND ((A." & RowCode & " = @" & RowCode & ")" & vbNewLine
            _SqlQ &= "OR (A." & RowCode & " = @" & RowCode & "_Farsi" & ")" & vbNewLine
            _SqlQ &= "OR (A." & RowCode & " = @" & RowCode & "_Arabic" & "))" & vbNewLine
            ' Excludes RowID_ so that an update of a post does not collide with its own stored
            ' code. For an insert, pass a RowID that no row has, so that every row is checked.
            _SqlQ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
            _SqlQ &= "" & vbNewLine

            Cn.Open()
            With Com
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SqlQ
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowCode, RowCode_)
                .Parameters.AddWithValue("@" & RowCode & "_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@" & RowCode & "_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@" & RowID, RowID_)

                ' COUNT(*) always returns one value, and GetNumericValue turns it into a number
                ' with 0 as the fallback. Any nonzero count means the code is taken.
                Dim Count_ As Int64 = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0D)

                If Count_ = 0 Then
                    Flag = True
                Else
                    Flag = False
                End If
            End With
        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return Flag
    End Function

    ''' <summary>
    ''' Works like IsUnique_RowCode but checks RowName: the name as given and its GetFarsi and
    ''' GetArabic forms, within the current company, ignoring RowID_.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Dim Flag As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Com As New SqlClient.SqlCommand
        Try
            Dim _SqlQ As String = ""
            _SqlQ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SqlQ &= "SELECT COUNT(*) " & vbNewLine
            _SqlQ &= "FROM " & TableName_ & " A" & vbNewLine
            _SqlQ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            _SqlQ &= "AND ((A." & RowName & " = @" & RowName & ")" & vbNewLine
            _SqlQ &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbNewLine
            _SqlQ &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & vbNewLine
            _SqlQ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
            _SqlQ &= "" & vbNewLine

            Cn.Open()
            With Com
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SqlQ
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowID, RowID_)

                ' A result of zero sets Flag to True. Any exception leaves Flag False, and Err_
                ' holds the details.
                Dim Count_ As Int64 = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0D)

                If Count_ = 0 Then
                    Flag = True
                Else
                    Flag = False
                End If
            End With
        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExp.ErrorCode())
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return Flag
    End Function
#End Region

End Class
End Namespace
