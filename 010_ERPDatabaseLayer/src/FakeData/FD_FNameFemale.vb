Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace FakeData
    Public Class FD_FNameFemale
        ''' <summary>
        ''' Joined with the method name into Err_.ErrRutine when an error is recorded.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FD_FNameFemale."

        ''' <summary>
        ''' Table and column name constants. Select_By_RowID uses TableName_ and RowID, while
        ''' Select_With_RowNumber writes the table and its columns literally in its SQL.
        ''' </summary>
        Public Const TableName_ As String = "FD_FNameFemale"
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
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

        ''' <summary>
        ''' Held for callers through the properties. Both query methods here ignore them and open
        ''' their own connection from CnString.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
        Public Property Transaction As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads the full row with RowID_ on a new connection from CnString. Errors are recorded in
        ''' Err_ and then rethrown to the caller, so Tables(0) is reached only after a successful
        ''' Fill. A RowID that does not exist gives a table with no rows.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim myDS_ As New DataSet
            Dim myDA_ As New SqlClient.SqlDataAdapter
            Dim myConn_ As New SqlClient.SqlConnection(CnString)
            Dim myCommand As New SqlClient.SqlCommand
            Try
                myConn_.Open()
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
                myCommand.Connection = myConn_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                myDA_.SelectCommand = myCommand
                myDA_.Fill(myDS_)
            Catch sqlExcp As SqlClient.SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                myCommand.Dispose()
                myDA_.Dispose()
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try
            Return myDS_.Tables(0)
        End Function


        ''' <summary>
        ''' Returns RowName values numbered 1, 2, 3 and so on in ascending name order. The rows can
        ''' be limited to active or inactive ones, and a caller-supplied filter is applied after
        ''' numbering.
        ''' </summary>
        Public Function Select_With_RowNumber(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim myDs_ As New DataSet
            Dim myDA_ As New SqlClient.SqlDataAdapter
            Dim myConn_ As New SqlClient.SqlConnection(CnString)
            Dim myCommand As New SqlClient.SqlCommand
            Try
                Dim IsActiveSTR_ As String = ""
                ' All adds no filter, and any other enum value also leaves the string empty.
                ' Active and NotActive add an IsActive condition, which joins WHERE (1=1) with
                ' AND.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveSTR_ = ""
                    Case Enums.IsActive.Active
                        IsActiveSTR_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.NotActive
                        IsActiveSTR_ = "and (A.IsActive=0)"
                End Select

                Dim SQLText_ As String = ""
                SQLText_ = ""
                ' Numbering happens inside the subquery, over rows already filtered by IsActive_,
                ' so RowNumber is consecutive within that set.
                SQLText_ &= "SELECT ROW_NUMBER() OVER(ORDER BY A.RowName ASC) AS RowNumber" & vbCrLf
                SQLText_ &= ", A.RowName " & vbCrLf
                SQLText_ &= "FROM FD_FNameFemale A " & vbCrLf
                SQLText_ &= "WHERE (1=1)" & vbCrLf
                SQLText_ &= IsActiveSTR_ & vbCrLf

                Dim SQLText2_ As String = ""
                SQLText2_ = ""
                SQLText2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQLText2_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the numbered query as Q lets Where_ filter on RowNumber, which cannot
                ' be referenced in the WHERE of the query that computes it. For example, Where_ =
                ' "AND RowNumber BETWEEN 11 AND 20" returns the second page of ten names.
                SQLText2_ &= "(" & SQLText_ & ")Q" & vbCrLf
                SQLText2_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as written after WHERE (1=1), so it must be empty or start
                ' with AND, and it can use only Q's RowNumber and RowName columns.
                SQLText2_ &= Where_ & vbCrLf
                SQLText2_ &= "ORDER BY RowNumber ASC" & vbCrLf

                myConn_.Open()
                myCommand.Connection = myConn_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = SQLText2_
                myDA_.SelectCommand = myCommand
                myDA_.Fill(myDs_)
            Catch sqlExcp As SqlClient.SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_With_RowNumber"
                ' Rethrown after recording, so the caller sees the exception, and Finally still
                ' disposes the command and closes the connection.
                Throw
            Catch excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_With_RowNumber"
                Throw
            Finally
                myCommand.Dispose()
                myDA_.Dispose()
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try
            Return myDs_.Tables(0)
        End Function

    End Class
End Namespace
