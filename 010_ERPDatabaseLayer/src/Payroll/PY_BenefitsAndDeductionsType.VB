#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports"


Imports ERP_Common
Imports ERP_Common.Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports System.Data.SqlClient

#End Region

Namespace Payroll
Public Class PY_BenefitsAndDeductionsType

#Region "Constants"

    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_BenefitsAndDeductionsType."

#End Region

    Public Const TableName_ As String = "PY_BenefitsAndDeductionsType"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PY_Fix_BenefitOrDeduction_ID As String = "PY_Fix_BenefitOrDeduction_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowName As String = "RowName"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const IsIncludeInsurance As String = "IsIncludeInsurance"
    Public Const IsIncludeTax As String = "IsIncludeTax"
    Public Const IsBeConsideredInOvertimeFormula As String = "IsBeConsideredInOvertimeFormula"
    Public Const SortIndex As String = "SortIndex"
    Public Const IsBasicPay As String = "IsBasicPay"
    Public Const IsOvertime As String = "IsOvertime"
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

#Region "Properties"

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

#End Region

#Region "Constructors"

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    Public Sub New()

    End Sub

#End Region

#Region "Write Method"

    Public Function Insert_(ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer, ByVal RowCode_ As String, _
                            ByVal RowName_ As String, ByVal IsIncludeInsurance_ As Boolean, _
                            ByVal IsIncludeTax_ As Boolean, ByVal IsBeConsideredInOvertimeFormula_ As Boolean, _
                            ByVal SortIndex_ As Long, ByVal IsBasicPay_ As Boolean, _
                            ByVal IsOvertime_ As Boolean, ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim SortCode_ As String = GetRowCodeSort(RowCode_, 10)

            Dim CompanyRowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim UserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)

            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            MyCom = Build_Insert_Command(TableName_, _
                                         New Object() {GN_Company_ID, _
                                                       PY_Fix_BenefitOrDeduction_ID, _
                                                       RowCode, _
                                                       RowCodeSort, _
                                                       RowName, _
                                                       IsIncludeInsurance, _
                                                       IsIncludeTax, _
                                                       SortIndex, _
                                                       IsBasicPay, _
                                                       IsBeConsideredInOvertimeFormula, _
                                                       IsOvertime, _
                                                       RowDesc, _
                                                       UniqueIdentifierValue, _
                                                       InsertedBy, _
                                                       FDateInsert, _
                                                       FTimeInsert}, _
                                         New Object() {CompanyRowID_, _
                                                       PY_Fix_BenefitOrDeduction_ID_, _
                                                       RowCode_, _
                                                       SortCode_, _
                                                       RowName_, _
                                                       IsIncludeInsurance_, _
                                                       IsIncludeTax_, _
                                                       SortIndex_, _
                                                       IsBasicPay_, _
                                                       IsBeConsideredInOvertimeFormula_, _
                                                       IsOvertime_, _
                                                       RowDesc_, _
                                                       UniqueIdentifierValue_, _
                                                       UserRowID_, _
                                                       FDateInsert_, _
                                                       FTimeInsert_})

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Insert_"

            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

    Public Function Update_(ByVal RowID_ As Long, ByVal RowCode_ As String, ByVal RowName_ As String, _
                            ByVal IsIncludeInsurance_ As Boolean, _
                            ByVal IsIncludeTax_ As Boolean, ByVal IsBeConsideredInOvertimeFormula_ As Boolean, _
                            ByVal IsBasicPay_ As Boolean, _
                            ByVal IsOvertime_ As Boolean, ByVal SortIndex_ As Long, ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim SortCode_ As String = GetRowCodeSort(RowCode_, 10)

            Dim UserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)

            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            MyCom = Build_Update_Command(TableName_, _
                                         New Object() {RowCode, _
                                                       RowCodeSort, _
                                                       RowName, _
                                                       IsIncludeInsurance, _
                                                       IsIncludeTax, _
                                                       IsBasicPay, _
                                                       SortIndex, _
                                                       IsBeConsideredInOvertimeFormula, _
                                                       IsOvertime, _
                                                       IsActive, _
                                                       RowDesc, _
                                                       UpdatedBy, _
                                                       FDateUpdate, _
                                                       FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion}, _
                                         New Object() {RowCode_, _
                                                       SortCode_, _
                                                       RowName_, _
                                                       IsIncludeInsurance_, _
                                                       IsIncludeTax_, _
                                                       IsBasicPay_, _
                                                       SortIndex_, _
                                                       IsBeConsideredInOvertimeFormula_, _
                                                       IsOvertime_, _
                                                       IsActive_, _
                                                       RowDesc_, _
                                                       UserRowID_, _
                                                       FDateUpdate_, _
                                                       FTimeUpdate_, _
                                                       UpdateServerDateTime_, _
                                                       RowUpdateVersion_}, _
                                         "(RowID = @RowID)")

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.Parameters.AddWithValue("@RowID", RowID_)

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

    Public Function Update_All_IsBasicPay_To_False() As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim IsBasicPay_ As Boolean = False
            Dim CompanyRowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)

            MyCom = Build_Update_Command(TableName_, _
                                         New Object() {IsBasicPay}, _
                                         New Object() {IsBasicPay_}, _
                                         "(GN_Company_ID = @GN_Company_ID)")

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.Parameters.AddWithValue("@GN_Company_ID", CompanyRowID_)

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Update_All_IsBasicPay_To_False"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Update_All_IsBasicPay_To_False"
            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

    Public Function Update_All_IsOvertime_To_False() As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim IsOvertime_ As Boolean = False
            Dim CompanyRowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)

            MyCom = Build_Update_Command(TableName_, _
                                         New Object() {IsOvertime}, _
                                         New Object() {IsOvertime_}, _
                                         "(GN_Company_ID = @GN_Company_ID)")

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.Parameters.AddWithValue("@GN_Company_ID", CompanyRowID_)

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Update_All_IsOvertime_To_False"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Update_All_IsOvertime_To_False"
            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Long) As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try


            MyCom = Build_Update_Command(TableName_, _
                                         New Object() {SortIndex}, _
                                         New Object() {SortIndex_}, _
                                         "(RowID = @RowID)")

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.Parameters.AddWithValue("@RowID", RowID_)

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim IsDone_ As Boolean = False
        Dim MyCom As New SqlClient.SqlCommand

        Try


            MyCom = Build_Delete_Command(TableName_, _
                                         New Object() {RowID}, _
                                         New Object() {RowID_})

            MyCom.Connection = Connection_
            MyCom.Transaction = Transaction_

            MyCom.ExecuteNonQuery()

            IsDone_ = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally

            MyCom.Dispose()

        End Try

        Return IsDone_

    End Function

#End Region

#Region "Read Method"

    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim myds As New DataSet
        Dim MySA As New SqlDataAdapter

        Dim MyConnection As New SqlConnection(CnString)

        Dim MyCom As New SqlClient.SqlCommand

        Try

            MyConnection.Open()

            MyCom = Build_SelectAll_Command(TableName_, "RowID = @RowID")

            MyCom.Connection = MyConnection

            MyCom.Parameters.AddWithValue("@RowID", RowID_)

            MySA.SelectCommand = MyCom

            MySA.Fill(myds)

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally

            MyCom.Dispose()
            MySA.Dispose()

            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If

        End Try

        Return myds.Tables(0)

    End Function

    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer, ByVal Where_ As String) As DataTable

        Dim myds As New DataSet
        Dim MySA As New SqlDataAdapter

        Dim MyConnection As New SqlConnection(CnString)

        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim sqlIsActive As String = ""

            Select Case IsActive_
                Case Enums.IsActive.All
                    sqlIsActive = ""
                Case Enums.IsActive.Yes
                    sqlIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    sqlIsActive = "and (A.IsActive=0)"
            End Select

            Dim sql1_ As String = ""

            sql1_ &= "SELECT A.*" & vbNewLine

            sql1_ &= ",FBOD.Caption AS PY_Fix_BenefitOrDeduction_ID_N" & vbNewLine

            sql1_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            sql1_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            sql1_ &= "FROM PY_BenefitsAndDeductionsType A " & vbNewLine
            sql1_ &= "LEFT JOIN PY_Fix_BenefitOrDeduction FBOD ON A.PY_Fix_BenefitOrDeduction_ID = FBOD.RowID" & vbNewLine

            sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            sql1_ &= "WHERE (1=1)" & vbNewLine

            sql1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            sql1_ &= "AND (A.PY_Fix_BenefitOrDeduction_ID = @PY_Fix_BenefitOrDeduction_ID)" & vbNewLine

            sql1_ &= sqlIsActive & vbNewLine

            Dim SQL2_ As String = ""

            SQL2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            SQL2_ &= "SELECT * FROM " & vbNewLine
            SQL2_ &= "(" & sql1_ & ")Q" & vbNewLine
            SQL2_ &= "WHERE (1=1) " & vbNewLine
            SQL2_ &= Where_ & vbNewLine

            SQL2_ &= "ORDER BY SortIndex ASC, RowID ASC " & vbNewLine

            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = SQL2_

            With MyCom
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)
            End With

            MySA.SelectCommand = MyCom

            MySA.Fill(myds)

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally

            MyCom.Dispose()
            MySA.Dispose()

            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If

        End Try

        Return myds.Tables(0)

    End Function

#End Region

#Region "CheckDataExist Method"

    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer, ByVal RowID_ As Long) As Boolean

        Dim IsUnique_ As Boolean = False
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT COUNT(*) " & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine

            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_ &= "AND (A.PY_Fix_BenefitOrDeduction_ID = @PY_Fix_BenefitOrDeduction_ID)" & vbNewLine

            Sql_ &= "AND ((A.RowCode LIKE N'' + @RowCode + '')" & vbNewLine
            Sql_ &= "OR (A.RowCode LIKE N'' + @RowCode_Farsi + '')" & vbNewLine
            Sql_ &= "OR (A.RowCode LIKE N'' + @RowCode_Arabic + ''))" & vbNewLine


            Sql_ &= "AND (A.RowID <> @RowID)" & vbNewLine

            Sql_ &= "" & vbNewLine


            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            With MyCom

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                .Parameters.AddWithValue("@PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)

                .Parameters.AddWithValue("@RowID", RowID_)

                If CType(GetNumericValue(MyCom.ExecuteScalar(), 0), Long) = 0 Then
                    IsUnique_ = True
                Else
                    IsUnique_ = False
                End If

            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return IsUnique_

    End Function

    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer, ByVal RowID_ As Long) As Boolean

        Dim IsUnique_ As Boolean = False
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Sql_ &= "SELECT COUNT(*) " & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine

            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_ &= "AND (A.PY_Fix_BenefitOrDeduction_ID = @PY_Fix_BenefitOrDeduction_ID)" & vbNewLine

            Sql_ &= "AND ((A.RowName LIKE N'' + @RowName + '')" & vbNewLine
            Sql_ &= "OR (A.RowName LIKE N'' + @RowName_Farsi + '')" & vbNewLine
            Sql_ &= "OR (A.RowName LIKE N'' + @RowName_Arabic + ''))" & vbNewLine


            Sql_ &= "AND (A.RowID <> @RowID)" & vbNewLine

            Sql_ &= "" & vbNewLine


            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandTimeout = 2000
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            With MyCom

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                .Parameters.AddWithValue("@PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)

                .Parameters.AddWithValue("@RowID", RowID_)

                If CType(GetNumericValue(MyCom.ExecuteScalar(), 0), Long) = 0 Then
                    IsUnique_ = True
                Else
                    IsUnique_ = False
                End If

            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return IsUnique_

    End Function

#End Region

#Region "Get Method"

    Public Function Get_New_RowCode(ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer) As String

        Dim RowCode_ As String = ""
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT ISNULL(MAX(CAST(V.RowCode AS BIGINT)),0) + 1" & vbNewLine
            Sql_ &= "FROM" & vbNewLine
            Sql_ &= "(" & vbNewLine
            Sql_ &= "SELECT A.RowCode" & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine
            Sql_ &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbNewLine
            Sql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_ &= "AND (A.PY_Fix_BenefitOrDeduction_ID = @PY_Fix_BenefitOrDeduction_ID)" & vbNewLine
            Sql_ &= ")V" & vbNewLine
            Sql_ &= "" & vbNewLine

            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandTimeout = 2000
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            With MyCom
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)
                RowCode_ = CType(GetNumericValue(MyCom.ExecuteScalar(), -1), String)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return RowCode_

    End Function

    Public Function Get_New_SortIndex(ByVal PY_Fix_BenefitOrDeduction_ID_ As Integer) As Long

        Dim SortIndex_ As Long = 1
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Sql_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_ &= "AND (A.PY_Fix_BenefitOrDeduction_ID = @PY_Fix_BenefitOrDeduction_ID)" & vbNewLine
            Sql_ &= "" & vbNewLine

            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            With MyCom
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)
                SortIndex_ = CType(GetNumericValue(MyCom.ExecuteScalar(), 1), Long)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return SortIndex_

    End Function

    Public Function Get_RowCode(ByVal RowID_ As Long) As String

        Dim RowCode_ As String = ""
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT A.RowCode " & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine
            Sql_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Sql_ &= "" & vbNewLine

            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandTimeout = 2000
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            MyCom.Parameters.AddWithValue("@RowID", RowID_)

            RowCode_ = GetStringValue(MyCom.ExecuteScalar(), "")

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return RowCode_

    End Function

    Public Function Get_RowName(ByVal RowID_ As Long) As String

        Dim RowName_ As String = ""
        Dim MyConnection As New SqlConnection(CnString)
        Dim MyCom As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""

            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT A.RowName " & vbNewLine
            Sql_ &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine
            Sql_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Sql_ &= "" & vbNewLine

            MyConnection.Open()

            MyCom.Connection = MyConnection
            MyCom.CommandTimeout = 2000
            MyCom.CommandType = CommandType.Text
            MyCom.CommandText = Sql_

            MyCom.Parameters.AddWithValue("@RowID", RowID_)

            RowName_ = GetStringValue(MyCom.ExecuteScalar(), "")

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message()
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExp.ErrorCode())
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With

        Catch Exp As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number())
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With

        Finally
            MyCom = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return RowName_

    End Function

#End Region

#Region "CanEdit & CanDelete Method"

    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim IsCanEdit_ As Boolean = False

        Err_.ClearErr()

        Dim dt_ As DataTable = Select_By_RowID(RowID_)

        If dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            IsCanEdit_ = True
        End If

        If IsCanEdit_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return IsCanEdit_

    End Function

    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim IsCanDelete_ As Boolean = False

        Err_.ClearErr()

        Dim dt_ As DataTable = Select_By_RowID(RowID_)

        If dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            IsCanDelete_ = True
        End If

        If IsCanDelete_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return IsCanDelete_

    End Function

#End Region

End Class
End Namespace
