Imports ERP_Common

Namespace Security
    ''' <summary>
    ''' Data access for the SC_UserInfo table: login lookups, reads, uniqueness checks and writes.
    ''' The read methods open and close their own connection from PublicVariables.CnString. Insert_,
    ''' the Update_ methods and Delete_ run on the Connection and Transaction held by the instance
    ''' and never commit, so the caller decides whether several writes commit or roll back together.
    ''' </summary>
    Public Class SC_UserInfo
        ''' <summary>
        ''' Prefix written into PublicVariables.Err_.ErrRutine by the catch blocks, followed by the
        ''' method name, e.g. "ERP_DatabaseLayer.Security.SC_UserInfo.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfo" & "."

        ''' <summary>
        ''' Table name handed to the SQL_Builder calls; the hand-written queries below spell
        ''' SC_UserInfo literally, so a rename has to touch both.
        ''' </summary>
        Public Const TableName_ As String = "SC_UserInfo"

        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const RowNameEN As String = "RowNameEN"
        Public Const RowCode As String = "RowCode"
        Public Const UserLoginName As String = "UserLoginName"
        ''' <summary>
        ''' Get_RowID compares this column directly with its argument or that argument's
        ''' GetFarsi/GetArabic forms, so whatever Insert_ and Update_Password store is exactly what
        ''' a login must supply.
        ''' </summary>
        Public Const UserLoginPassword As String = "UserLoginPassword"
        ''' <summary>
        ''' Written only by Update_SecondPassword, since Insert_ leaves it out, and checked by
        ''' Get_RowID_By_SecondPassword, where a NULL value counts as an empty string.
        ''' </summary>
        Public Const SecondPassword As String = "SecondPassword"

        ''' <summary>
        ''' Stored as 1 or 0; the three login lookups accept only rows where it is 1. Insert_ omits
        ''' it, so a new row gets whatever the table supplies for an omitted column.
        ''' </summary>
        Public Const IsActive As String = "IsActive"
        Public Const IsAdmin As String = "IsAdmin"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Insert_ writes the Guid argument here in its string form.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Used only by the write methods; every read method builds its own SqlConnection from
        ''' PublicVariables.CnString on each call.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' The transaction every write method enlists in; nothing in this class commits or rolls it
        ''' back, so the caller owns its outcome.
        ''' </summary>
        Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Must already be open before a write method runs; this class never opens or closes it,
        ''' unlike the private connections of the read methods.
        ''' </summary>
        Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' For use before Insert_, Update_, Update_Password, Update_SecondPassword or Delete_.
        ''' SqlClient requires the connection to be open when ExecuteNonQuery runs, and a connection
        ''' with a pending local transaction needs that same transaction here or the command fails.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, but a
        ''' write method called before Connection is set throws inside its Try, records the error in
        ''' PublicVariables.Err_ and returns False.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Returns the RowID of the active user whose login name and password both match, or -1
        ''' when no row matches or a SqlException occurs; the exception is first shown through
        ''' Msg.ErrSql. Other exceptions are not caught and reach the caller, though the Finally
        ''' still closes the connection.
        ''' </summary>
        Function Get_RowID(ByVal UserLoginName_ As String, ByVal UserLoginPassword_ As String) As Long
            Dim RowID_ As Long = -1

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                ' There is no ORDER BY; ExecuteScalar keeps only the first column of the first
                ' row, so if several rows match, which RowID comes back is up to the server.
                SQL_ += "select RowID " & vbCrLf
                SQL_ += "from SC_UserInfo A" & vbCrLf
                SQL_ += "where (A.IsActive = 1)" & vbCrLf
                ' The VB literals join into the SQL text "(A.UserLoginName = N'' + @UserLoginName
                ' + '')", so the parameter stays bound as a value and is only concatenated with
                ' empty string literals on the server.
                SQL_ += "and ((A.UserLoginName = N''" & " + @UserLoginName + '') " & vbCrLf
                SQL_ += "or (A.UserLoginName = N''" & " + @UserLoginName_Farsi + '')" & vbCrLf
                SQL_ += "or (A.UserLoginName = N''" & " + @UserLoginName_Arabic + ''))" & vbCrLf
                ' The name and password tests are independent OR groups. With three name forms and
                ' three password forms, any of the nine pairings matches, e.g. the plain name
                ' together with the GetArabic form of the password.
                SQL_ += "and ((A.UserLoginPassword = N''" & " + @UserLoginPassword + '')" & vbCrLf
                SQL_ += "or (A.UserLoginPassword = N''" & " + @UserLoginPassword_Farsi + '')" & vbCrLf
                SQL_ += "or (A.UserLoginPassword = N''" & " + @UserLoginPassword_Arabic + ''))" & vbCrLf
                SQL_ += "" & vbCrLf

                ' Open comes before the command is configured; an Open failure raises a
                ' SqlException, which is caught below and leaves the result at -1.
                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = SQL_

                    With .Parameters
                        .AddWithValue("@UserLoginName", UserLoginName_)
                        ' The _Farsi and _Arabic parameters carry what GetFarsi and GetArabic
                        ' return for the same input, so the query matches a stored value equal to
                        ' any of the three forms.
                        .AddWithValue("@UserLoginName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(UserLoginName_))
                        .AddWithValue("@UserLoginName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(UserLoginName_))
                        .AddWithValue("@UserLoginPassword", UserLoginPassword_)
                        .AddWithValue("@UserLoginPassword_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(UserLoginPassword_))
                        .AddWithValue("@UserLoginPassword_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(UserLoginPassword_))
                    End With

                    ' ExecuteScalar returns Nothing when no row matches, and GetNumericValue is
                    ' given -1 as its fallback; that is also the initial value, so "not found" and
                    ' a SQL failure both come back as -1.
                    RowID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
                End With
            Catch SqlExc As SqlClient.SqlException
                ' The SQL error is shown through Msg.ErrSql, not recorded in PublicVariables.Err_
                ' or rethrown, and the method then returns -1.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Finally
                ' Runs whether or not the query succeeded; the State check skips Close for a
                ' connection whose Open failed.
                Cmd_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return RowID_
        End Function

        ''' <summary>
        ''' The same lookup as Get_RowID without any password test: it returns the RowID of an
        ''' active user whose login name equals the input or its GetFarsi or GetArabic form,
        ''' otherwise -1. A SqlException is shown through Msg.ErrSql and also yields -1.
        ''' </summary>
        Function Get_RowID_By_UserLoginName(ByVal UserLoginName_ As String) As Long
            Dim RowID_ As Long = -1

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                SQL_ += "select RowID " & vbCrLf
                SQL_ += "from SC_UserInfo A" & vbCrLf
                SQL_ += "where (A.IsActive = 1)" & vbCrLf
                ' Here the parameters are compared directly, without the N'' + ... + '' wrapping
                ' used in Get_RowID; both forms compare the column with the parameter's value.
                SQL_ += "and ((A.UserLoginName = @UserLoginName) " & vbCrLf
                SQL_ += "or (A.UserLoginName = @UserLoginName_Farsi)" & vbCrLf
                SQL_ += "or (A.UserLoginName = @UserLoginName_Arabic))" & vbCrLf
                SQL_ += "" & vbCrLf

                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = SQL_

                    With .Parameters
                        .AddWithValue("@UserLoginName", UserLoginName_)
                        .AddWithValue("@UserLoginName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(UserLoginName_))
                        .AddWithValue("@UserLoginName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(UserLoginName_))
                    End With

                    RowID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
                End With
            Catch SqlExc As SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Finally
                Cmd_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return RowID_
        End Function

        ''' <summary>
        ''' Looks up an active user by login name and second password instead of the main password.
        ''' It returns the RowID or -1, and a SqlException is shown through Msg.ErrSql.
        ''' </summary>
        Function Get_RowID_By_SecondPassword(ByVal UserLoginName_ As String, ByVal SecondPassword_ As String) As Long
            Dim RowID_ As Long = -1

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                SQL_ += "select RowID " & vbCrLf
                SQL_ += "from SC_UserInfo A" & vbCrLf
                SQL_ += "where (A.IsActive = 1)" & vbCrLf
                SQL_ += "and ((A.UserLoginName = N''" & " + @UserLoginName + '') " & vbCrLf
                SQL_ += "or (A.UserLoginName = N''" & " + @UserLoginName_Farsi + '')" & vbCrLf
                SQL_ += "or (A.UserLoginName = N''" & " + @UserLoginName_Arabic + ''))" & vbCrLf
                ' ISNULL maps a NULL SecondPassword to N'', so a user with no second password
                ' matches when SecondPassword_ is an empty string. Only this first branch does so;
                ' the _Farsi and _Arabic branches compare the raw column, where NULL never equals
                ' anything.
                SQL_ += "and ((ISNULL(A.SecondPassword,N'')" & " = @UserLoginPassword)" & vbCrLf
                SQL_ += "or (A.SecondPassword = N''" & " + @UserLoginPassword_Farsi + '')" & vbCrLf
                SQL_ += "or (A.SecondPassword = N''" & " + @UserLoginPassword_Arabic + ''))" & vbCrLf
                SQL_ += "" & vbCrLf

                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = SQL_

                    With .Parameters
                        .AddWithValue("@UserLoginName", UserLoginName_)
                        .AddWithValue("@UserLoginName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(UserLoginName_))
                        .AddWithValue("@UserLoginName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(UserLoginName_))

                        ' The parameter names reuse @UserLoginPassword but take their values from
                        ' SecondPassword_; renaming them means changing the SQL text above as
                        ' well.
                        .AddWithValue("@UserLoginPassword", SecondPassword_)
                        .AddWithValue("@UserLoginPassword_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(SecondPassword_))
                        .AddWithValue("@UserLoginPassword_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(SecondPassword_))
                    End With

                    RowID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
                End With
            Catch SqlExc As SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Finally
                Cmd_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return RowID_
        End Function

        ''' <summary>
        ''' Returns the SC_UserInfo rows whose RowID equals RowID_, in the shape produced by
        ''' Build_SelectAll_Command. It opens and closes its own connection, and a SqlException is
        ''' shown through Msg.ErrSql.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim MyDs As New DataSet
            Dim MyDa As New SqlClient.SqlDataAdapter
            Dim MyCn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim MyCmd As New SqlClient.SqlCommand

            Try
                MyCn.Open()
                ' The builder receives the filter "RowID = @RowID" only as text, so the matching
                ' parameter value is added to the returned command afterwards.
                MyCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                MyCmd.Connection = MyCn
                ' MyCmd now refers to the builder's command, which is why the connection is
                ' assigned after this call and not when MyCmd was declared.
                MyCmd.Parameters.AddWithValue("@" & RowID, RowID_)
                MyDa.SelectCommand = MyCmd
                MyDa.Fill(MyDs)
            Catch SqlExp As SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
            Finally
                MyCmd.Dispose()
                MyDa.Dispose()
                If MyCn.State = ConnectionState.Open Then
                    MyCn.Close()
                End If
            End Try

            ' After a SqlException, Fill may not have added a table, so an empty DataTable with no
            ' columns is returned instead of failing on Tables(0).
            If MyDs.Tables.Count = 0 Then Return New DataTable
            Return MyDs.Tables(0)
        End Function

        ''' <summary>
        ''' Inserts one user row on the instance's Connection and Transaction and returns True if
        ''' ExecuteNonQuery completes. Failures are neither shown nor rethrown; they go to
        ''' PublicVariables.Err_ with ErrRutine ending in "Insert_", and the method returns False.
        ''' </summary>
        Public Function Insert_( _
                        ByVal RowName_ As String, _
                        ByVal RowNameEN_ As String, _
                        ByVal RowCode_ As String, _
                        ByVal UserLoginName_ As String, _
                        ByVal UserLoginPassword_ As String, _
                        ByVal RowDesc_ As String, _
                        ByVal IsAdmin_ As Boolean, _
                        ByVal UniqueIdentifierValue_ As Guid) _
                As Boolean

            Dim Result_ As Boolean = False
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                ' FieldsArr_ and ValuesArr_ pair by position, so the n-th column name gets the
                ' n-th value and both arrays must be edited together; e.g. IsAdmin is sixth in
                ' each.
                Dim FieldsArr_ As Object() = {RowName, RowNameEN, RowCode, UserLoginName, UserLoginPassword, IsAdmin, RowDesc, _
                                              UniqueIdentifierValue}
                Dim ValuesArr_ As Object() = {RowName_, RowNameEN_, RowCode_, UserLoginName_, UserLoginPassword_, IsAdmin_, RowDesc_, _
                                              UniqueIdentifierValue_.ToString}
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsArr_, ValuesArr_)

                ' 300 seconds, instead of the SqlClient default of 30.
                Cmd_.CommandTimeout = 300
                ' Connection_ must be open and, if it has a pending transaction, Transaction_ must
                ' be that transaction; otherwise ExecuteNonQuery throws and a catch below records
                ' it.
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.ExecuteNonQuery()
                ' Reached only when no exception occurred; the number of affected rows is not
                ' checked.
                Result_ = True

            Catch SqlExc As SqlClient.SqlException
                ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode as
                ' "number/code", and ErrDesc takes the exception message.
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exc As Exception
                ' Non-SQL exceptions, such as a missing or closed Connection, are recorded in the
                ' same shared PublicVariables.Err_ object and overwrite whatever an earlier
                ' failure left there.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Rewrites the editable columns of the row with RowID_ inside the instance's transaction.
        ''' Neither password column is in the list; they change only through Update_Password and
        ''' Update_SecondPassword. The result is True even when no row has that RowID, because zero
        ''' affected rows raises no exception.
        ''' </summary>
        Public Function Update_( _
                        ByVal RowID_ As Long, _
                        ByVal RowName_ As String, _
                        ByVal RowNameEN_ As String, _
                        ByVal RowCode_ As String, _
                        ByVal UserLoginName_ As String, _
                        ByVal RowDesc_ As String, _
                        ByVal IsAdmin_ As Boolean, _
                        ByVal IsActive_ As Boolean) _
                As Boolean

            Dim Result_ As Boolean = False
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                ' Fields and values pair by position, as in Insert_. IsActive is in this list,
                ' which makes Update_ the only method here that writes it.
                Dim FieldsArr_ As Object() = {RowName, RowNameEN, RowCode, UserLoginName, IsAdmin, IsActive, RowDesc}
                Dim ValuesArr_ As Object() = {RowName_, RowNameEN_, RowCode_, UserLoginName_, IsAdmin_, IsActive_, RowDesc_}
                ' The builder gets only the WHERE text "(RowID = @RowID)" and not the RowID_
                ' value, so that value is supplied as a parameter below.
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArr_, ValuesArr_, "(" & RowID & " = @" & RowID & ")")

                Cmd_.CommandTimeout = 300
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                ' The name must stay "@" & RowID to match the WHERE text passed to the builder.
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)
                Cmd_.ExecuteNonQuery()
                ' As in Insert_, True means no exception occurred, not that a row changed.
                Result_ = True

            Catch SqlExc As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Sets only UserLoginPassword for the row with RowID_, on the instance's Connection and
        ''' Transaction. Get_RowID later compares logins against exactly the value stored here. On
        ''' failure it fills PublicVariables.Err_ and returns False.
        ''' </summary>
        Public Function Update_Password( _
                        ByVal RowID_ As Long, _
                        ByVal UserLoginPassword_ As String) _
                As Boolean

            Dim Result_ As Boolean = False
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                ' One-element arrays give an UPDATE of a single column; the row filter and the
                ' @RowID parameter follow the same pattern as Update_.
                Dim FieldsArr_ As Object() = {UserLoginPassword}
                Dim ValuesArr_ As Object() = {UserLoginPassword_}
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArr_, ValuesArr_, "(" & RowID & " = @" & RowID & ")")

                Cmd_.CommandTimeout = 300
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)
                Cmd_.ExecuteNonQuery()
                Result_ = True

            Catch SqlExc As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_Password"
                End With
            Catch Exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_Password"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Sets only SecondPassword for the row with RowID_, in the same way as Update_Password.
        ''' Storing an empty string lets Get_RowID_By_SecondPassword match an empty input, just as a
        ''' NULL value does.
        ''' </summary>
        Public Function Update_SecondPassword( _
                        ByVal RowID_ As Long, _
                        ByVal SecondPassword_ As String) _
                As Boolean

            Dim Result_ As Boolean = False
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim FieldsArr_ As Object() = {SecondPassword}
                Dim ValuesArr_ As Object() = {SecondPassword_}
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArr_, ValuesArr_, "(" & RowID & " = @" & RowID & ")")

                Cmd_.CommandTimeout = 300
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)
                Cmd_.ExecuteNonQuery()
                Result_ = True

            Catch SqlExc As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SecondPassword"
                End With
            Catch Exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SecondPassword"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Deletes the row with RowID_ inside the instance's transaction and returns True when
        ''' ExecuteNonQuery completes, including when no row had that RowID.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim Result_ As Boolean = False
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim FieldsArr_ As Object() = {RowID}
                Dim ValuesArr_ As Object() = {RowID_}
                ' The builder receives RowID together with its value RowID_, and unlike the
                ' Update_ methods no @RowID parameter is added to the command afterwards.
                Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsArr_, ValuesArr_)

                Cmd_.CommandTimeout = 300
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.ExecuteNonQuery()
                Result_ = True

            Catch SqlExc As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Lists users without the password columns. The inner query always leaves out the row with
        ''' RowID 1 and applies the IsActive filter, then the caller's Where_ filters that result. A
        ''' SqlException is shown through Msg.ErrSql and returns an empty table with no columns; any
        ''' other exception is rethrown.
        ''' </summary>
        Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim MyDs As New DataSet
            Dim Dt_All As New DataTable
            Dim MyDa As New SqlClient.SqlDataAdapter
            Dim MyCn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim MyCmd As New SqlClient.SqlCommand

            Try

                Dim Cond_ As String = ""
                ' Cond_ stays empty for All and for any value not listed, so both cases return
                ' active and inactive users alike.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        Cond_ = ""
                    Case Enums.IsActive.OnlyTrue
                        Cond_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyFalse
                        Cond_ = "and (A.IsActive=0)"
                End Select

                Dim Filtered_ As String = ""
                Filtered_ += "SELECT A.RowID" & vbCrLf
                Filtered_ += ",A.RowName" & vbCrLf
                Filtered_ += ",A.RowCode" & vbCrLf
                Filtered_ += ",A.UserLoginName" & vbCrLf
                Filtered_ += ",A.IsAdmin" & vbCrLf
                Filtered_ += ",A.IsActive" & vbCrLf
                Filtered_ += ",A.RowDesc" & vbCrLf
                Filtered_ += "FROM SC_UserInfo A" & vbCrLf
                ' RowID > 1 hides the row with RowID 1, as well as any zero or negative IDs;
                ' Select_All_For_SendingMessage uses (1 = 1) here and includes that row.
                Filtered_ += "WHERE (A.RowID > 1)" & vbCrLf
                Filtered_ += Cond_ & vbCrLf

                Dim SQL_ As String = ""
                ' READ UNCOMMITTED lets this read see rows from other sessions' uncommitted
                ' transactions instead of waiting on their locks; the setting applies to this
                ' connection's session.
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_ += "SELECT * FROM " & vbCrLf
                ' The inner query is aliased Q, so Where_ can refer only to its seven output
                ' columns and not to alias A or any other SC_UserInfo column.
                SQL_ += "(" & Filtered_ & ")Q" & vbCrLf

                SQL_ += "WHERE (1=1) " & vbCrLf
                ' Where_ is inserted as raw SQL text after "WHERE (1=1)", so it must be empty or
                ' begin with AND or OR; e.g. "and (Q.IsAdmin = 1)" produces "WHERE (1=1) and
                ' (Q.IsAdmin = 1)".
                SQL_ += Where_ & vbCrLf
                SQL_ += "" & vbCrLf

                MyCn.Open()
                MyCmd.Connection = MyCn
                MyCmd.CommandType = CommandType.Text
                ' 2000 seconds for the whole batch, much longer than the 300 used by the write
                ' methods.
                MyCmd.CommandTimeout = 2000
                MyCmd.CommandText = SQL_
                MyDa.SelectCommand = MyCmd
                MyDa.Fill(MyDs)
                ' The SET statement returns no result set, so the SELECT's rows arrive as the
                ' first table in the DataSet.
                Dt_All = MyDs.Tables(0)

            Catch SqlExp As SqlClient.SqlException
                ' Shown to the user and then swallowed; Dt_All is still the empty DataTable
                ' created at the start.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
            Catch UnknownExp As Exception
                ' Throw with no argument rethrows the original exception with its stack trace, and
                ' the Finally below still releases the command, adapter, DataSet and connection.
                Throw
            Finally
                MyCmd.Dispose()
                MyDa.Dispose()
                ' Dt_All is still read after this, through ToTable, which builds a separate copy.
                MyDs.Dispose()
                If MyCn.State = ConnectionState.Open Then
                    MyCn.Close()
                End If
            End Try

            ' ToTable copies the rows of the default view into a new DataTable. With no filter or
            ' sort on the view, every fetched row comes back in fetched order.
            Return Dt_All.DefaultView.ToTable
        End Function

        ''' <summary>
        ''' Same columns, IsActive filter and Where_ handling as Select_All, except that the inner
        ''' WHERE is (1 = 1), so the row with RowID 1 is included.
        ''' </summary>
        Function Select_All_For_SendingMessage(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim MyDs As New DataSet
            Dim Dt_All As New DataTable
            Dim MyDa As New SqlClient.SqlDataAdapter
            Dim MyCn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim MyCmd As New SqlClient.SqlCommand

            Try

                Dim Cond_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        Cond_ = ""
                    Case Enums.IsActive.OnlyTrue
                        Cond_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyFalse
                        Cond_ = "and (A.IsActive=0)"
                End Select

                Dim Filtered_ As String = ""
                Filtered_ += "SELECT A.RowID" & vbCrLf
                Filtered_ += ",A.RowName" & vbCrLf
                Filtered_ += ",A.RowCode" & vbCrLf
                Filtered_ += ",A.UserLoginName" & vbCrLf
                Filtered_ += ",A.IsAdmin" & vbCrLf
                Filtered_ += ",A.IsActive" & vbCrLf
                Filtered_ += ",A.RowDesc" & vbCrLf
                Filtered_ += "FROM SC_UserInfo A" & vbCrLf
                ' Replaces Select_All's RowID > 1; the IsActive condition appended next is the
                ' only inner filter.
                Filtered_ += "WHERE (1 = 1)" & vbCrLf
                Filtered_ += Cond_ & vbCrLf

                Dim SQL_ As String = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_ += "SELECT * FROM " & vbCrLf
                SQL_ += "(" & Filtered_ & ")Q" & vbCrLf

                SQL_ += "WHERE (1=1) " & vbCrLf
                SQL_ += Where_ & vbCrLf
                SQL_ += "" & vbCrLf

                MyCn.Open()
                MyCmd.Connection = MyCn
                MyCmd.CommandType = CommandType.Text
                MyCmd.CommandTimeout = 2000
                MyCmd.CommandText = SQL_
                MyDa.SelectCommand = MyCmd
                MyDa.Fill(MyDs)
                Dt_All = MyDs.Tables(0)

            Catch SqlExp As SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
            Catch UnknownExp As Exception
                Throw
            Finally
                MyCmd.Dispose()
                MyDa.Dispose()
                MyDs.Dispose()
                If MyCn.State = ConnectionState.Open Then
                    MyCn.Close()
                End If
            End Try

            Return Dt_All.DefaultView.ToTable
        End Function

        ''' <summary>
        ''' Returns True when no row other than RowID_ has a RowName equal to the input or to what
        ''' GetFarsi, GetFarsi2, GetFarsi3, GetArabic, GetArabic2 or GetArabic3 return for it. For a
        ''' new row, pass a RowID_ that no row has, such as -1, so that every row is compared. Any
        ''' error leaves the result False, which reads as "not unique".
        ''' </summary>
        Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_ += "SELECT COUNT(*) " & vbCrLf
                SQL_ += "FROM SC_UserInfo A" & vbCrLf
                ' Leaving out the row's own RowID lets an edited record keep its current name.
                ' Active and inactive rows both count, since there is no IsActive filter.
                SQL_ += "WHERE (A.RowID <> @RowID)" & vbCrLf
                ' Seven alternatives for a single input: e.g. input "X" is a duplicate if another
                ' row's RowName equals "X" or any of its six transformed values.
                SQL_ += "AND ((A.RowName = @RowName)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Farsi2)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Farsi3)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Arabic)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Arabic2)" & vbCrLf
                SQL_ += "OR (A.RowName = @RowName_Arabic3))" & vbCrLf
                SQL_ += "" & vbCrLf

                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = SQL_

                    With .Parameters
                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Farsi2", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi2(RowName_))
                        .AddWithValue("@RowName_Farsi3", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi3(RowName_))
                        .AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                        .AddWithValue("@RowName_Arabic2", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic2(RowName_))
                        .AddWithValue("@RowName_Arabic3", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic3(RowName_))
                        .AddWithValue("@RowID", RowID_)
                    End With

                    ' COUNT(*) always returns exactly one row, so ExecuteScalar yields a number; 0
                    ' means the name is unique.
                    If WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0) = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExc As SqlClient.SqlException
                ' SQL errors are shown through Msg.ErrSql and other exceptions are recorded in
                ' PublicVariables.Err_. Neither is rethrown, and Result_ stays False.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Catch UnknownExp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                Cmd_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' The same uniqueness check as IsUnique_RowName, applied to UserLoginName; the argument is
        ''' named RowName_ but holds the login name. Get_RowID matches only active rows, but this
        ''' check counts inactive rows too, so a deactivated user's login name stays taken. Errors
        ''' return False.
        ''' </summary>
        Function IsUnique_UserLoginName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_ += "SELECT COUNT(*) " & vbCrLf
                SQL_ += "FROM SC_UserInfo A" & vbCrLf
                SQL_ += "WHERE (A.RowID <> @RowID)" & vbCrLf
                ' The @RowName parameters here carry the login name; renaming them means changing
                ' both this SQL text and the AddWithValue calls below.
                SQL_ += "AND ((A.UserLoginName = @RowName)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Farsi)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Farsi2)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Farsi3)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Arabic)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Arabic2)" & vbCrLf
                SQL_ += "OR (A.UserLoginName = @RowName_Arabic3))" & vbCrLf
                SQL_ += "" & vbCrLf

                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = SQL_

                    With .Parameters
                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Farsi2", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi2(RowName_))
                        .AddWithValue("@RowName_Farsi3", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi3(RowName_))
                        .AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                        .AddWithValue("@RowName_Arabic2", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic2(RowName_))
                        .AddWithValue("@RowName_Arabic3", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic3(RowName_))
                        .AddWithValue("@RowID", RowID_)
                    End With

                    If WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0) = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExc As SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Catch UnknownExp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_UserLoginName"
                End With
            Finally
                Cmd_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Returns the RowName for RowID_, or an empty string when no row has that ID or any error
        ''' occurs. Errors are recorded in PublicVariables.Err_ and are neither shown nor rethrown.
        ''' Unlike the login lookups, it ignores IsActive.
        ''' </summary>
        Function Get_RowName(ByVal RowID_ As Long) As String
            Dim RowName_ As String = ""
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim SQL_ As String = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_ += "SELECT A.RowName " & vbCrLf
                SQL_ += "FROM SC_UserInfo A" & vbCrLf
                SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL_ += "" & vbCrLf

                Cn_.Open()
                With Cmd_
                    .Connection = Cn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SQL_
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' ExecuteScalar yields Nothing when no row matches; GetStringValue is given ""
                    ' as its fallback, which is also the initial value.
                    RowName_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar(), "")
                End With
            Catch SqlExc As SqlClient.SqlException
                ' Caught SQL errors are recorded the way the write methods record them, with
                ' ErrRutine ending in "Get_RowName", rather than shown through Msg.ErrSql like the
                ' other read methods.
                With PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch Exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            Return RowName_
        End Function

    End Class
End Namespace
