Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.Enums
Namespace Accounting
	''' <summary>
	''' This class add Table of for `AC_FinancialYear`
	''' Created for you at 10/10/2011 3:53:21 PM
	''' </summary>
    Public Class AC_FinancialYear
        ''' <summary>
        ''' Prefix for ErrRutine in the error records that Select_All and IsExist_FDate write. The
        ''' method name is appended, e.g. the prefix followed by "Select_All".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_FinancialYear."
        'Class Members
        Public Const TableName_ As String = "AC_FinancialYear"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
        Public Const FDateStart As String = "FDateStart"
        Public Const FDateEnd As String = "FDateEnd"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Insert_, Update_ and Delete_ run on this connection and transaction. The parameterless
        ''' constructor leaves both as Nothing, so set them through the properties first. Every
        ''' select and check method instead opens its own connection from PublicVariables.CnString.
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
        'Constractores
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()

        End Sub

        Public Function Insert_(ByVal RowName_ As String, _
        ByVal RowDesc_ As String, _
        ByVal GN_Company_ID_ As Int64, _
        ByVal FDateStart_ As String, _
        ByVal FDateEnd_ As String) As Boolean
            Dim Res As Boolean = False
            Dim Command As New SqlClient.SqlCommand
            Try
                ' IsActive is not in this column list. Of the methods here, only Update_ writes
                ' it.
                Dim ColumnNames() As Object = {RowName, RowDesc, GN_Company_ID, FDateStart, FDateEnd}
                ' Values are matched to ColumnNames by position. FDateStart_ and FDateEnd_ are
                ' sent as strings, the same form that IsExist_FDate compares.
                Dim Parameters() As Object = {RowName_, RowDesc_, GN_Company_ID_, FDateStart_, FDateEnd_}
                Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, Parameters)
                Command.Connection = Connection_

                Command.Transaction = Transaction_
                If Command.ExecuteNonQuery > 0 Then
                    Res = True
                End If
            Catch Ex As SqlException
                ' The SqlException is reported and swallowed, so a failed insert returns False
                ' rather than throwing.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Command.Dispose()
            End Try
            Return Res
        End Function
        Public Function Update_(ByVal RowID_ As Int64, ByVal RowName_ As String, _
        ByVal RowDesc_ As String, _
        ByVal FDateStart_ As String, _
        ByVal FDateEnd_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim Res As Boolean = False
            Dim Command As New SqlClient.SqlCommand

            Try


                ' GN_Company_ID is not in the updated column list, so a year keeps its company
                ' once inserted. The dates and IsActive can change here.
                Dim ColumnNames() As Object = {RowName, RowDesc, IsActive, FDateStart, FDateEnd}
                Dim Parameters() As Object = {RowName_, RowDesc_, IsActive_, FDateStart_, FDateEnd_}
                ' The builder receives the WHERE text "(RowID = @RowID)" but no value for it. The
                ' parameter is added on the next lines and must be present before ExecuteNonQuery
                ' runs.
                Command = SQL_Builder.Build_Update_Command(TableName_, ColumnNames, Parameters, "(RowID = @RowID)")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.Parameters.AddWithValue("@RowID", RowID_)
                ' A count of 0, meaning no row had that RowID, returns False in the same way as a
                ' caught SQL error.
                If Command.ExecuteNonQuery > 0 Then
                    Res = True
                End If
            Catch Ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Command.Dispose()
            End Try
            Return Res
        End Function

        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim Res As Boolean = False
            Dim Command As New SqlClient.SqlCommand
            Try

                Dim ColumnNames() As Object = {RowID}
                Dim Parameters() As Object = {RowID_}
                ' Deletes by RowID only, with no company filter, so the RowID alone decides which
                ' row goes.
                Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, Parameters)
                Command.Connection = Connection_

                Command.Transaction = Transaction_
                If Command.ExecuteNonQuery > 0 Then
                    Res = True
                End If
            Catch Ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Command.Dispose()
            End Try
            Return Res
        End Function
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Cn.Open()
                Cm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cm.Connection = Cn
                Cm.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch Ex As SqlException
                ' Unlike the first file's Select_By_RowID, the error is reported and swallowed.
                ' The Return below then yields an empty DataTable instead of throwing.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' Returns the given company's years, filtered by IsActive_ and the extra Where_ text,
        ''' sorted by FDateStart. On any error it records the details in PublicVariables.Err_ and
        ''' returns an empty DataTable.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_Company_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim WIsActive As String = ""
                ' All adds no condition. A value other than the three listed cases also leaves
                ' WIsActive empty and so behaves like All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WIsActive = ""
                    Case Enums.IsActive.Active
                        WIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.NotActive
                        WIsActive = "and (A.IsActive=0)"
                End Select

                Dim Sql_1 As String = ""
                Sql_1 += "SELECT A.*" & ControlChars.NewLine
                Sql_1 += "FROM AC_FinancialYear A " & ControlChars.NewLine
                Sql_1 += "WHERE (1=1)" & ControlChars.NewLine
                ' The company ID goes in as a parameter. The WHERE (1=1) above lets every later
                ' condition begin with "and", whether or not the IsActive condition is present.
                Sql_1 += ControlChars.NewLine & " and (A.GN_Company_ID = @GN_Company_ID) " & ControlChars.NewLine
                Sql_1 += WIsActive & ControlChars.NewLine
                Sql_1 += ControlChars.NewLine


                Dim Sql_2 As String = ""
                ' READ UNCOMMITTED lets this read see rows from other transactions that are not
                ' yet committed and avoids waiting on their locks.
                Sql_2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_2 += "SELECT * FROM " & ControlChars.NewLine
                ' The inner query is wrapped as derived table Q, so Where_ can use the table's
                ' column names without the A alias.
                Sql_2 += "(" & Sql_1 & ")Q" & ControlChars.NewLine
                Sql_2 += "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ is appended verbatim after (1=1). It must be empty or begin with "and",
                ' e.g. "and RowName like N'%x%'".
                Sql_2 += Where_ & ControlChars.NewLine
                Sql_2 += "ORDER BY FDateStart ASC" & ControlChars.NewLine
                Sql_2 += ControlChars.NewLine


                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = Sql_2
                Cm.Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch xsql As SqlException
                ' Neither catch shows a message. Both write into the shared PublicVariables.Err_
                ' object, and the caller gets an empty table. Only the last error's details remain
                ' there, since every call writes into the same object.
                Dim Err_ As AppErrors = PublicVariables.Err_
                Err_.ErrDesc = xsql.Message
                ' ErrNumber joins the VB Err.Number and the SqlException.ErrorCode with a slash.
                Err_.ErrNumber = Err.Number & "/" & xsql.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                Dim Err_ As AppErrors = PublicVariables.Err_
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' Builds the same company and IsActive filter as a plain WHERE condition for
        ''' SQL_Builder.Build_SelectAll_Command. It has no alias, no READ UNCOMMITTED and no
        ''' ordering, and it reports SQL errors through Msg instead of Err_.
        ''' </summary>
        Public Function ____Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_Company_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try
                Dim Sql_ As String = "(1=1)"
                Select Case IsActive_
                    Case Enums.IsActive.All
                        Sql_ = "(1=1)"
                    Case Enums.IsActive.Active
                        Sql_ = "(IsActive=1)"
                    Case Enums.IsActive.NotActive
                        Sql_ = "(IsActive=0)"
                End Select


                ' The IsActive condition stands first without a leading "and", so the company
                ' condition and any Where_ text must each start with "and".
                Sql_ += ControlChars.NewLine & " and (GN_Company_ID = @GN_Company_ID) " & ControlChars.NewLine
                Sql_ += Where_ & ControlChars.NewLine
                Sql_ += ControlChars.NewLine

                Cn.Open()
                Cm = SQL_Builder.Build_SelectAll_Command(TableName_, Sql_)
                Cm.Connection = Cn
                Cm.Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch Ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try


            ' Protects against a failed Fill, which leaves the DataSet without any table.
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function
        '--------------------------------------------------------------------------
        '--------------------------------------------------------------------------
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal GN_Company_ID_ As Integer, ByVal RowID_ As Int64) As Boolean
            Dim Res As Boolean = False
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim Sql_ As String = ""
                Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_ += "SELECT COUNT(*) " & ControlChars.NewLine
                Sql_ += "FROM AC_FinancialYear A" & ControlChars.NewLine
                Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                Sql_ += "AND ((A.RowName = @RowName)" & ControlChars.NewLine
                ' The name matches if a stored RowName equals the input as given or either
                ' converted form from GetFarsi or GetArabic. Names that differ only in the way
                ' those conversions change them therefore count as duplicates.
                Sql_ += "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
                Sql_ += "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
                Sql_ += "AND (A.RowID <> @RowID)" & ControlChars.NewLine
                Sql_ += ControlChars.NewLine

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = Sql_
                With Cm
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' A NULL or non-numeric scalar falls back to 0 and would count as unique. A
                    ' count of 2 gives False.
                    Dim CountOfResult As Int64 = WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0)
                    If CountOfResult = 0 Then
                        Res = True
                    Else
                        Res = False
                    End If
                End With

            Catch Ex As SqlException
                ' On an SQL error Res keeps its initial False, so a failed check reports the name
                ' as not unique.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Cm = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Res
        End Function
        '---------------------------------------------------------------------------------------
        '---------------------------------------------------------------------------------------
        Public Function Select_All_2(ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim Sql_1 As String = ""
                ' UNION ALL takes its column names from this first SELECT, so the real rows also
                ' appear as RowID and RowName.
                Sql_1 += "SELECT -2 AS RowID" & ControlChars.NewLine
                Sql_1 += ",N'بدون دوره مالی' AS RowName" & ControlChars.NewLine
                Sql_1 += "UNION ALL" & ControlChars.NewLine
                Sql_1 += "SELECT -1 AS RowID" & ControlChars.NewLine
                Sql_1 += ",N'همه دورهای مالی' AS RowName" & ControlChars.NewLine
                Sql_1 += "UNION ALL" & ControlChars.NewLine
                Sql_1 += "SELECT A.RowID" & ControlChars.NewLine
                Sql_1 += ",A.RowName" & ControlChars.NewLine
                Sql_1 += "FROM AC_FinancialYear A" & ControlChars.NewLine
                Sql_1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                Sql_1 += "AND (A.IsActive = @IsActive)" & ControlChars.NewLine
                Sql_1 += ControlChars.NewLine

                Dim Sql_2 As String = ""
                Sql_2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_2 += "SELECT * FROM " & ControlChars.NewLine
                Sql_2 += "(" & Sql_1 & ")Q" & ControlChars.NewLine
                Sql_2 += "WHERE (1=1) " & ControlChars.NewLine
                Sql_2 += Where_ & ControlChars.NewLine
                Sql_2 += ControlChars.NewLine

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = Sql_2
                With Cm
                    ' The company comes from PublicVariables.CurrentCompanyInfo_ rather than from
                    ' a parameter, and only years with IsActive = 1 are listed.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@IsActive", True)
                End With
                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch Ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function
        '---------------------------------------------------------------------------------------
        '---------------------------------------------------------------------------------------
        'بررسي وجود تاريخ در دوره مالي
        Public Function IsExist_FDate(ByVal GN_Company_ID_ As Int64, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal RowID_ As Int64) As Boolean
            Dim Res As Boolean = False
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim Sql_2 As String = ""
                Sql_2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_2 += "SELECT COUNT(*) " & ControlChars.NewLine
                Sql_2 += "FROM AC_FinancialYear A" & ControlChars.NewLine
                Sql_2 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                ' Three tests catch an overlap: FDate1 lies inside a stored range, FDate2 lies
                ' inside one, or the new range spans one completely. Example: a stored year runs
                ' 1390/01/01 to 1390/12/29. A new range from 1389/07/01 to 1390/06/31 hits the
                ' second test, so the count is 1 and the method returns True. The comparisons are
                ' on the string values, so dates order correctly only in one fixed-width
                ' year/month/day format.
                Sql_2 += "AND ( (@FDate1 >= A.FDateStart AND @FDate1 <= A.FDateEnd) OR (@FDate2 >= A.FDateStart AND @FDate2 <=  A.FDateEnd) OR (@FDate1 < A.FDateStart AND @FDate2 > A.FDateEnd) )" & ControlChars.NewLine
                Sql_2 += "AND (A.RowID <> @RowID)" & ControlChars.NewLine
                Sql_2 += ControlChars.NewLine

                Cn.Open()
                Cm.Connection = Cn
                ' Sets a 2000-second timeout for this count query. The other commands keep the
                ' default.
                Cm.CommandTimeout = 2000
                Cm.CommandType = CommandType.Text
                Cm.CommandText = Sql_2
                With Cm
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@FDate1", FDate1_)
                    .Parameters.AddWithValue("@FDate2", FDate2_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' A NULL or non-numeric result falls back to 0, which means no overlap.
                    Dim CountRows As Int64 = WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0)
                    If CountRows > 0 Then Res = True
                End With
            Catch Ex As SqlException
                ' On any error the method returns False, meaning no overlap was found. The details
                ' go only into PublicVariables.Err_, so a caller that needs certainty must check
                ' Err_.
                Dim Err_ As AppErrors = PublicVariables.Err_
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsExist_FDate"
            Catch Ex As Exception
                Dim Err_ As AppErrors = PublicVariables.Err_
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsExist_FDate"
            Finally
                Cm = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Res
        End Function
        '---------------------------------------------------------------------------------------
        '---------------------------------------------------------------------------------------

        Public Function Get_RowName(ByVal RowID_ As Int64) As String
            Dim Res As String = ""
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim Sql_2 As String = ""
                Sql_2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_2 += "SELECT RowName " & ControlChars.NewLine
                Sql_2 += "FROM AC_FinancialYear A" & ControlChars.NewLine
                Sql_2 += "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                Sql_2 += ControlChars.NewLine

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = Sql_2
                Cm.Parameters.AddWithValue("@RowID", RowID_)
                ' Returns "" when no row has this RowID, when RowName is NULL, or when an SQL
                ' error was caught.
                Res = WelmeviaValidation.Validating.GetStringValue(Cm.ExecuteScalar, "")
            Catch Ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                Cm = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Res
        End Function

    End Class

End Namespace
