Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation

Namespace General
''' <summary>
''' Stores and reads rows that link a person to a fixed person type, each link carrying its own
''' code, sort key, description and active flag within a company. Insert_, Update_ and Delete_ build
''' their statements with the shared SQL_Builder helpers and run them on the caller's Connection and
''' Transaction, so the caller must open, commit and close those; these methods report success as a
''' Boolean. The read methods open a private connection from PublicVariables.CnString and close it
''' in Finally, and every read except Select_By_RowID prepends READ UNCOMMITTED. Failures are
''' written to the shared PublicVariables.Err_ record with the method name; the two DataTable
''' selects then rethrow, while the rest return their starting value (False, an empty string or -1).
''' Company scoping comes from PublicVariables.CurrentCompanyInfo_: Insert_ stamps it and the
''' filtered reads match on it, whereas Update_, Delete_ and the lookups by RowID pass only RowID.
''' </summary>
Public Class GN_Person_GN_Fix_PersonType

#Region "Class Variables"

    ''' <summary>
    ''' Prefix written to Err_.ErrRutine so that a recorded failure names its method, e.g.
    ''' ClassFullName_ &amp; "Insert_" yields the class path ending in ".Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = _
      "ERP_DatabaseLayer.General.GN_Person_GN_Fix_PersonType."

#End Region

#Region "Table Fields"

   ''' <summary>
   ''' Table name handed to the builder helpers; the hand-written queries below spell
   ''' GN_Person_GN_Fix_PersonType literally, so renaming the table means changing both places.
   ''' </summary>
   Public Const TableName_ As String = "GN_Person_GN_Fix_PersonType"

   Public Const RowID As String = "RowID" 
   Public Const GN_Company_ID As String = "GN_Company_ID" 
   Public Const GN_Person_ID As String = "GN_Person_ID" 
   Public Const GN_Fix_PersonType_ID As String = "GN_Fix_PersonType_ID" 
   Public Const RowCode As String = "RowCode" 
   Public Const RowCodeSort As String = "RowCodeSort" 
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

   Private Transaction_ As SqlClient.SqlTransaction
   ''' <summary>
   ''' Read only by Insert_, Update_ and Delete_; the class never begins, commits or rolls it back,
   ''' so the caller owns the transaction and its outcome.
   ''' </summary>
   Public Property Transaction() As SqlClient.SqlTransaction
      Get
         Return Transaction_
      End Get
      Set(ByVal Value As SqlClient.SqlTransaction)
         Transaction_ = Value
      End Set
   End Property

   Private Connection_ As SqlClient.SqlConnection
   ''' <summary>
   ''' Connection for the three write methods, expected to be open already; the read methods ignore
   ''' it and open their own from PublicVariables.CnString.
   ''' </summary>
   Public Property Connection() As SqlClient.SqlConnection
      Get
         Return Connection_
      End Get
      Set(ByVal Value As SqlClient.SqlConnection)
         Connection_ = Value
      End Set
   End Property

#End Region

#Region "Public Enums"
   



#End Region

#Region "Constructors"

   ''' <summary>
   ''' Use this overload before calling Insert_, Update_ or Delete_ so that their commands join the
   ''' caller's transaction.
   ''' </summary>
   Public Sub New(ByVal _Transaction As SqlTransaction, _
                   ByVal _Connection As SqlConnection)


      Transaction_ = _Transaction
      Connection_ = _Connection

   End Sub

   ''' <summary>
   ''' Leaves Transaction and Connection as Nothing, which is enough for the read methods; set both
   ''' properties before any write.
   ''' </summary>
   Public Sub New()


   End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds one person/type link for the current company and user and returns True once the INSERT
    ''' has run; on any exception it records the error in PublicVariables.Err_ and returns False
    ''' instead of throwing. Columns not listed here, such as RowID, IsActive and the server
    ''' timestamps, are left to the database.
    ''' </summary>
    Public Function Insert_( _
                        ByVal GN_Person_ID_ As Long, _
                        ByVal GN_Fix_PersonType_ID_ As Integer, _
                        ByVal RowCode_ As String, _
                        ByVal RowDesc_ As String, _
                        ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean

        Dim InsertState_ As Boolean = False
        ' Created up front so that the Finally block has a command to dispose even if the builder
        ' call never runs.
        Dim Command_ As New SqlCommand

        Try

            ' The sort key is derived from the code by a shared helper rather than supplied by the
            ' caller; Update_ derives it the same way, so RowCodeSort stays in step with RowCode.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            ' Company and user come from process-wide state, not from parameters, so the row
            ' belongs to whoever is logged in when this runs.
            Dim CurrentCompanyID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Names and values are matched by position: the nth entry here is written with the nth
            ' entry of FieldsValue_, so any column that is added or removed must change at the
            ' same index in both arrays.
            Dim Fileds_ As Object() = {GN_Company_ID, _
                                     GN_Person_ID, _
                                     GN_Fix_PersonType_ID, _
                                     RowCode, _
                                     RowCodeSort, _
                                     RowDesc, _
                                     UniqueIdentifierValue, _
                                     InsertedBy, _
                                     FDateInsert, _
                                     FTimeInsert _
                                      }

            Dim FieldsValue_ As Object() = {CurrentCompanyID_, _
                                          GN_Person_ID_, _
                                          GN_Fix_PersonType_ID_, _
                                          RowCode_, _
                                          RowCodeSort_, _
                                          RowDesc_, _
                                          UniqueIdentifierValue_, _
                                          CurrentUserID_, _
                                          FDateInsert_, _
                                          FTimeInsert_ _
                                          }

            ' The builder's command replaces the placeholder and then receives the caller's
            ' connection and transaction; without an open Connection, ExecuteNonQuery throws and
            ' the method returns False.
            Command_ = Build_Insert_Command(TableName_, Fileds_, FieldsValue_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' Writes allow 300 seconds, against 2000 for most of the read queries.
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()
            ' Reached only if ExecuteNonQuery did not throw; the affected row count is not
            ' checked.
            InsertState_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            ' Joins the VB Err number and the SqlException ErrorCode into a single "number/code"
            ' string.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' Failures that are not SQL errors take the VB Err object's description and number
            ' instead of the exception's own message.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally

            Command_.Dispose()

        End Try

        Return InsertState_

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose RowID equals RowID_ and stamps the current
    ''' user, leaving GN_Company_ID, GN_Person_ID and GN_Fix_PersonType_ID untouched. Returns True
    ''' whenever the statement runs, including when no row matches, and False after recording any
    ''' exception.
    ''' </summary>
    Public Function Update_( _
                        ByVal RowID_ As Long, _
                        ByVal RowCode_ As String, _
                        ByVal RowDesc_ As String, _
                        ByVal IsActive_ As Boolean _
                        ) As Boolean

        Dim UpdateState_ As Boolean = False

        Dim Command_ As New SqlCommand

        Try

            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

            ' These two values fill FDateUpdate and FTimeUpdate, which sit at position six and
            ' seven in both arrays below.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These hold SQL expressions tagged with the <<Sql_Keyword>> prefix rather than plain
            ' data: the server's GETDATE() and the stored RowUpdateVersion plus one (a stored 4
            ' would become 5), paired with UpdateServerDateTime and RowUpdateVersion below.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fileds_ As Object() = {RowCode, _
                                     RowCodeSort, _
                                     IsActive, _
                                     RowDesc, _
                                     UpdatedBy, _
                                     FDateUpdate, _
                                     FTimeUpdate, _
                                     UpdateServerDateTime, _
                                     RowUpdateVersion _
                                     }

            Dim FieldsValue_ As Object() = {RowCode_, _
                                          RowCodeSort_, _
                                          IsActive_, _
                                          RowDesc_, _
                                          CurrentUserID_, _
                                          FDateInsert_, _
                                          FTimeInsert_, _
                                          UpdateServerDateTime_, _
                                          RowUpdateVersion_ _
            }

            ' The filter text passed here is "(RowID = @RowID)"; the matching parameter is added
            ' only after the builder has returned the command.
            Command_ = Build_Update_Command(TableName_, Fileds_, _
                                                FieldsValue_, _
                                                "(" & RowID & " = @" & RowID & ")")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300
            ' The parameter must be added under the same name as the marker in the WHERE text;
            ' otherwise SQL Server rejects the undeclared variable and Update_ returns False.
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            Command_.ExecuteNonQuery()
            UpdateState_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally

            Command_.Dispose()

        End Try

        Return UpdateState_

    End Function

    ''' <summary>
    ''' Removes the row identified by RowID_ through Build_Delete_Command, pairing the RowID column
    ''' with its value by position as Insert_ does. Returns True when the statement runs, even if
    ''' nothing matched, and False after recording an exception.
    ''' </summary>
    Public Function Delete_( _
                        ByVal RowID_ As Long _
                        ) As Boolean

        Dim DeleteState_ As Boolean = False

        Dim Command_ As New SqlCommand

        Try

            Dim Fileds_ As Object() = {RowID}
            Dim FieldsValue_ As Object() = {RowID_}

            Command_ = Build_Delete_Command(TableName_, Fileds_, FieldsValue_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()
            DeleteState_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally

            Command_.Dispose()

        End Try

        Return DeleteState_

    End Function

    ''' <summary>
    ''' Returns every column of one row as a DataTable, using its own connection and no company
    ''' filter. Failures are recorded in Err_ and then rethrown, so callers must handle the
    ''' exception; when no row matches, the fill still produces an empty table.
    ''' </summary>
    Public Function Select_By_RowID( _
                        ByVal RowID_ As Long _
                        ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            cn.Open()
            ' Only the filter text and its parameter are supplied here; the builder forms the
            ' SELECT over TableName_.
            cmd = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd

            da.Fill(ds)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            ' Runs whether the fill succeeded or threw, so the private connection is closed before
            ' any exception leaves the method.
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the links of one person type for the current company, joined to the person's details
    ''' and lookup names. The list can be narrowed by active state, can carry one category's code
    ''' and name, and is then filtered by the caller's Where_ text. Errors are recorded and
    ''' rethrown.
    ''' </summary>
    Public Function Select_All( _
                        ByVal GN_Fix_PersonType_ID_ As ERP_Common.Enums.GN_Fix_PersonType, _
                        ByVal GN_PersonCategoryType_ID_ As Long, _
                        ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                        ByVal Where_ As String _
                        ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            ' All adds no condition, while Active and Deactive append an AND on A.IsActive; for
            ' example, Active yields "and (A.IsActive=1)". Any other enum value also adds nothing.
            Dim Where_IsActive_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    Where_IsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active
                    Where_IsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Deactive
                    Where_IsActive_ = "and (A.IsActive=0)"
            End Select

            Dim Query_ As String = ""
            ' Person columns whose names clash with A's columns are aliased (P.RowCode becomes
            ' GN_Person_ID_C) because the whole query becomes the derived table Q below, and a
            ' derived table may not expose duplicate column names.
            Query_ &= "SELECT A.*" & vbCrLf
            Query_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            Query_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            Query_ &= ",P.IdNumber" & vbCrLf
            Query_ &= ",P.IdSerial" & vbCrLf
            Query_ &= ",P.IdSeri" & vbCrLf
            Query_ &= ",P.FatherName" & vbCrLf
            Query_ &= ",P.DateOfBirth" & vbCrLf
            Query_ &= ",P.PlaceOfBirth" & vbCrLf
            Query_ &= ",P.NationalNumber" & vbCrLf
            Query_ &= ",P.EmailAddress" & vbCrLf
            Query_ &= ",P.WebSiteAddress" & vbCrLf
            Query_ &= ",P.BlogAddress" & vbCrLf
            Query_ &= ",P.HomePhoneNumber" & vbCrLf
            Query_ &= ",P.WorkPhoneNumber" & vbCrLf
            Query_ &= ",P.FaxNumber" & vbCrLf
            Query_ &= ",P.HomeAddress" & vbCrLf
            Query_ &= ",P.WorkAddress" & vbCrLf
            Query_ &= ",P.HomeMobileNumber" & vbCrLf
            Query_ &= ",P.WorkMobileNumber" & vbCrLf
            Query_ &= ",P.InLatinName" & vbCrLf
            Query_ &= ",P.HomePostalCode" & vbCrLf
            Query_ &= ",P.EconomicNumber" & vbCrLf
            Query_ &= ",P.NationalIdLegal" & vbCrLf
            Query_ &= ",P.RegistrationNumber" & vbCrLf
            Query_ &= ",PR.RowName AS GN_Province_ID_N" & vbCrLf
            Query_ &= ",CI.RowName AS GN_City_ID_N" & vbCrLf
            Query_ &= ",ED.RowName AS GN_Education_ID_N" & vbCrLf
            Query_ &= ",FMS.RowName AS GN_Fix_MaritalStatus_ID_N" & vbCrLf
            Query_ &= ",FS.RowName AS GN_Fix_Sex_ID_N" & vbCrLf
            Query_ &= ",FMIS.RowName AS GN_Fix_MilitaryStatus_ID_N" & vbCrLf

            ' A value of -1 means no category type: the empty-string columns keep the same column
            ' names in the result, so callers and Where_ can refer to GN_PersonCategory_ID_C and
            ' _N either way.
            If GN_PersonCategoryType_ID_ = -1 Then
                Query_ &= ",N'' AS GN_PersonCategory_ID_C" & vbCrLf
                Query_ &= ",N'' AS GN_PersonCategory_ID_N" & vbCrLf
            Else
                ' This correlated subquery searches GN_PFPT_PC for categories linked to this row
                ' (A.RowID) whose type matches the parameter and returns one code. It gives NULL
                ' when none matches, and with no ORDER BY the query does not fix which code comes
                ' back when several match.
                Query_ &= ",(SELECT TOP(1) PC.FullRowCode FROM GN_PFPT_PC PFPTPC  " & vbCrLf
                Query_ &= vbTab & "LEFT JOIN GN_PersonCategory PC ON PFPTPC.GN_PersonCategory_ID = PC.RowID" & vbCrLf
                Query_ &= vbTab & "WHERE (PFPTPC.GN_Person_GN_Fix_PersonType_ID = A.RowID) " & vbCrLf
                Query_ &= vbTab & "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID) ) AS GN_PersonCategory_ID_C" & vbCrLf

                ' The same lookup returns FullRowName, so the code and the name come from separate
                ' subqueries and are only bound to describe the same category when at most one
                ' matches.
                Query_ &= ",(SELECT TOP(1) PC.FullRowName FROM GN_PFPT_PC PFPTPC  " & vbCrLf
                Query_ &= vbTab & "LEFT JOIN GN_PersonCategory PC ON PFPTPC.GN_PersonCategory_ID = PC.RowID" & vbCrLf
                Query_ &= vbTab & "WHERE (PFPTPC.GN_Person_GN_Fix_PersonType_ID = A.RowID) " & vbCrLf
                Query_ &= vbTab & "AND (PC.GN_PersonCategoryType_ID = @GN_PersonCategoryType_ID) ) AS GN_PersonCategory_ID_N" & vbCrLf

            End If

            Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            Query_ &= "FROM GN_Person_GN_Fix_PersonType A " & vbCrLf

            ' The INNER JOIN drops links whose person row is missing; the lookup tables use LEFT
            ' JOIN, so a person without a province, city and so on still appears, with NULL names.
            Query_ &= "INNER JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_Province PR ON P.GN_Province_ID = PR.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_City CI ON P.GN_City_ID = CI.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_Education ED ON P.GN_Education_ID = ED.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_Fix_MaritalStatus FMS ON P.GN_Fix_MaritalStatus_ID = FMS.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbCrLf
            Query_ &= "LEFT JOIN GN_Fix_MilitaryStatus FMIS ON P.GN_Fix_MilitaryStatus_ID = FMIS.RowID" & vbCrLf

            ' SC_UserInfo is joined twice under different aliases so that both the inserting and
            ' the updating user are named.
            Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID) " & vbCrLf
            ' Empty when IsActive_ is All; otherwise it starts with "and" and continues the WHERE
            ' above.
            Query_ &= Where_IsActive_ & vbCrLf
            Query_ &= "" & vbCrLf

            Dim WhereByParam_ As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on other transactions'
            ' locks, at the cost of possibly seeing their uncommitted rows.
            WhereByParam_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            WhereByParam_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ filter on computed and aliased columns such as
            ' GN_Person_ID_N, which a WHERE inside the query could not reference.
            WhereByParam_ &= "(" & Query_ & ")Q" & vbCrLf
            ' (1=1) gives Where_ something to follow, so Where_ must be empty or begin with
            ' AND/OR, e.g. "AND (GN_Person_ID_N LIKE N'A%')", and it is placed into the SQL text
            ' exactly as given.
            WhereByParam_ &= "WHERE (1=1) " & vbCrLf
            WhereByParam_ &= Where_ & vbCrLf
            WhereByParam_ &= "" & vbCrLf


            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = WhereByParam_

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
                ' Added even when GN_PersonCategoryType_ID_ is -1; SQL Server accepts a declared
                ' parameter that the text never uses.
                .Parameters.AddWithValue("@GN_PersonCategoryType_ID", GN_PersonCategoryType_ID_)
            End With

            da.SelectCommand = cmd

            ' The SET statement returns no result set, so the single table filled here is the
            ' SELECT's output.
            da.Fill(ds)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try


        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company links the same person to the same
    ''' type. RowID_ excludes one row from the count: pass the edited row's ID when updating, so the
    ''' row is not compared with itself, or an ID that no row has when inserting. Any failure leaves
    ''' the result False, which callers will read as not unique.
    ''' </summary>
    Public Function IsUnique_GN_Person_ID( _
            ByVal GN_Person_ID_ As Long, _
            ByVal GN_Fix_PersonType_ID_ As ERP_Common.Enums.GN_Fix_PersonType, _
            ByVal RowID_ As Long _
            ) As Boolean

        Dim IsUnique_ As Boolean = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' A COUNT of 0 means there is no conflicting row; any positive count makes the pairing
            ' a duplicate.
            If (CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), 0)) = 0) Then
                IsUnique_ = True
            Else
                IsUnique_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_GN_Person_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_GN_Person_ID"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return IsUnique_

    End Function

    ''' <summary>
    ''' Checks that a code is free among the current company's rows of the same person type, again
    ''' excluding RowID_. A stored code that equals the input, Validating.GetFarsi of it or
    ''' Validating.GetArabic of it counts as taken. Errors leave the answer False.
    ''' </summary>
    Public Function IsUnique_RowCode( _
            ByVal RowCode_ As String, _
            ByVal GN_Fix_PersonType_ID_ As ERP_Common.Enums.GN_Fix_PersonType, _
            ByVal RowID_ As Long _
            ) As Boolean

        Dim IsUnique_ As Boolean = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            ' The three alternatives are grouped in parentheses so the ORs stay inside the AND
            ' chain; without the grouping, AND would bind first and a match on the Farsi or Arabic
            ' form would escape the company and type conditions.
            Query_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies
            ' instead of the 2000 used by the other reads.
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            If (CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), 0)) = 0) Then
                IsUnique_ = True
            Else
                IsUnique_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return IsUnique_

    End Function

    ''' <summary>
    ''' Returns the stored code of one row, looked up by RowID alone; when the call fails it returns
    ''' an empty string and records the error in Err_.
    ''' </summary>
    Public Function Get_RowCode( _
            ByVal RowID_ As Long _
            ) As String

        Dim RowCode_ As String = ""

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT A.RowCode " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            RowCode_ = Validating.GetStringValue(cmd.ExecuteScalar(), "")

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return RowCode_

    End Function

    ''' <summary>
    ''' Proposes the next numeric code for the current company and the given person type: one more
    ''' than the largest all-digit code, or 1 when there is none. On failure it records the error
    ''' and returns an empty string.
    ''' </summary>
    Public Function Get_New_RowCode( _
            ByVal GN_Fix_PersonType_ID_ As Integer _
            ) As String

        Dim NewRowCode_ As String = ""

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Worked example: for the codes 7, 12, 3.5 and A5, ISNUMERIC keeps 7, 12 and 3.5, and
            ' the CASE then nulls 3.5 because it contains a non-digit, so MAX is 12 and the result
            ' is 13. Without the CASE, casting 3.5 to BIGINT would raise a conversion error. With
            ' no qualifying rows MAX is NULL, ISNULL turns it into 0, and the result is 1.
            Query_ &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
            Query_ &= "FROM" & vbCrLf
            Query_ &= "(" & vbCrLf
            Query_ &= "SELECT A.RowCode" & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
            Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            Query_ &= ")V" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
            End With

            ' The scalar is converted to text; -1 is the fallback value given to GetNumericValue.
            NewRowCode_ = CStr(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return NewRowCode_

    End Function

    ''' <summary>
    ''' Returns the RowName of the person linked to the given row, found through the INNER JOIN with
    ''' GN_Person; a failure returns an empty string.
    ''' </summary>
    Public Function Get_GN_Person_ID_N( _
            ByVal RowID_ As Long _
            ) As String

        Dim GN_Person_ID_N As String = ""

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT P.RowName " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "INNER JOIN GN_Person P ON A.GN_Person_ID = P.RowID " & vbCrLf
            Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            GN_Person_ID_N = Validating.GetStringValue(cmd.ExecuteScalar(), "")

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_ID_N"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_ID_N"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return GN_Person_ID_N

    End Function

    ''' <summary>
    ''' Returns the person ID stored on the given row, or -1 after a recorded failure.
    ''' </summary>
    Public Function Get_GN_Person_ID( _
            ByVal RowID_ As Long _
            ) As Long

        Dim GN_Person_ID_ As Long = -1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT A.GN_Person_ID " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' The scalar is converted to a string and then to Long by CLng; if that string is not
            ' numeric, CLng throws, the catch block records the error, and -1 is returned.
            GN_Person_ID_ = CLng(Validating.GetStringValue(cmd.ExecuteScalar(), ""))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_ID"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return GN_Person_ID_

    End Function


    ''' <summary>
    ''' Finds the link row for a person and type within the current company and returns -1 when the
    ''' lookup fails. ExecuteScalar reads the first column of the first row, so if several rows
    ''' match, only one ID comes back.
    ''' </summary>
    Public Function Get_RowID_By_Person_ID( _
            ByVal GN_Person_ID_ As Long, _
            ByVal GN_Fix_PersonType_ID_ As Integer _
            ) As Long

        Dim RowID_ As Long = -1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT A.RowID " & vbCrLf
            Query_ &= "FROM GN_Person_GN_Fix_PersonType A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            Query_ &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            Query_ &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query_

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
            End With

            RowID_ = CLng(Validating.GetStringValue(cmd.ExecuteScalar(), ""))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_Person_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_Person_ID"
        Finally

            cmd = Nothing

            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        Return RowID_

    End Function
#End Region

End Class
End Namespace
