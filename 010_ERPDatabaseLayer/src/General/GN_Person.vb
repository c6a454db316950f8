Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports ERP_Common.Common
Imports ERP_Common.Common.Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate

Namespace General
''' <summary>
''' Persists people in the GN_Person table for the company in CurrentCompanyInfo_ and answers
''' lookups about them. Write methods pair column-name constants with values in two parallel arrays,
''' let SQL_Builder turn them into a command, run it on the caller's Connection and Transaction, and
''' return True only when a row was affected; failures go into Err_ and come back as False. Scalar
''' lookups open their own connection from CnString, mostly under READ UNCOMMITTED, and fall back to
''' -1 or an empty string, while the two Select methods rethrow. An optional reference passed as -1
''' is stored as NULL. CanEdit and CanDelete combine Select_By_RowID with a BN_Customer check.
''' </summary>
Public Class GN_Person
    ''' <summary>
    ''' Prefix for every ErrRutine value written in the Catch blocks, so a failure in Insert_ is
    ''' recorded as this text followed by "Insert_"; it is private and only used for that error
    ''' trail.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Person."
    ''' <summary>
    ''' Passed to SQL_Builder by every write method and to Build_SelectAll_Command; the hand-written
    ''' SQL in Select_All and the lookups names GN_Person literally, so a table rename has to touch
    ''' both places.
    ''' </summary>
    Public Const TableName_ As String = "GN_Person"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Fix_PersonOrCompany_ID As String = "GN_Fix_PersonOrCompany_ID"
    Public Const AC_Fix_RemainedType_ID As String = "AC_Fix_RemainedType_ID"
    Public Const AC_AccountFloat_ID As String = "AC_AccountFloat_ID"
    Public Const RowCode As String = "RowCode"
    ''' <summary>
    ''' Never supplied by callers: every method that writes RowCode also writes
    ''' GetRowCodeSort(RowCode_, 10) here, so the two columns change together; Update_2, Update_3
    ''' and the single-column updates leave both untouched.
    ''' </summary>
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const FirstName As String = "FirstName"
    Public Const LastName As String = "LastName"
    Public Const RemainedTot As String = "RemainedTot"
    Public Const GN_Province_ID As String = "GN_Province_ID"
    Public Const GN_City_ID As String = "GN_City_ID"
    Public Const GN_Education_ID As String = "GN_Education_ID"
    Public Const GN_Fix_MaritalStatus_ID As String = "GN_Fix_MaritalStatus_ID"
    Public Const GN_Fix_Sex_ID As String = "GN_Fix_Sex_ID"
    Public Const IdNumber As String = "IdNumber"
    Public Const FatherName As String = "FatherName"
    Public Const DateOfBirth As String = "DateOfBirth"
    Public Const PlaceOfBirth As String = "PlaceOfBirth"
    Public Const NationalNumber As String = "NationalNumber"
    Public Const EmailAddress As String = "EmailAddress"
    Public Const WebSiteAddress As String = "WebSiteAddress"
    Public Const BlogAddress As String = "BlogAddress"
    Public Const HomePhoneNumber As String = "HomePhoneNumber"
    Public Const WorkPhoneNumber As String = "WorkPhoneNumber"
    Public Const FaxNumber As String = "FaxNumber"
    Public Const HomeAddress As String = "HomeAddress"
    Public Const WorkAddress As String = "WorkAddress"
    Public Const HomeMobileNumber As String = "HomeMobileNumber"
    Public Const WorkMobileNumber As String = "WorkMobileNumber"
    Public Const InLatinName As String = "InLatinName"
    Public Const IdSerial As String = "IdSerial"
    Public Const IdSeri As String = "IdSeri"
    Public Const GN_Fix_HomeOwnershipType_ID As String = "GN_Fix_HomeOwnershipType_ID"
    ''' <summary>
    ''' Written together with GN_Person_ID_Reagent, and only by the BN_Customer insert and update.
    ''' </summary>
    Public Const ReagentRowName As String = "ReagentRowName"
    Public Const GN_Person_ID_Reagent As String = "GN_Person_ID_Reagent"
    Public Const MobileForSMS As String = "MobileForSMS"
    Public Const GN_Jobs_ID As String = "GN_Jobs_ID"
    Public Const AverageMonthlyIncome As String = "AverageMonthlyIncome"
    Public Const IsProfileComplete As String = "IsProfileComplete"
    Public Const GN_Fix_MilitaryStatus_ID As String = "GN_Fix_MilitaryStatus_ID"
    Public Const HomePostalCode As String = "HomePostalCode"
    Public Const EconomicNumber As String = "EconomicNumber"
    Public Const NationalIdLegal As String = "NationalIdLegal"
    Public Const RegistrationNumber As String = "RegistrationNumber"
    ''' <summary>
    ''' Set only through Update_Transfer_RowCode and searched by Get_RowID_By_Transfer_RowCode
    ''' within the current company.
    ''' </summary>
    Public Const Transfer_RowCode As String = "Transfer_RowCode"
    Public Const Transfer_UserName As String = "Transfer_UserName"
    ''' <summary>
    ''' The INS_ columns are written only by Update_ListMahanehBime_Minimum_Mandatory, together with
    ''' the identity fields passed alongside them.
    ''' </summary>
    Public Const INS_Number As String = "INS_Number"
    Public Const INS_PlaceOfID_Desc As String = "INS_PlaceOfID_Desc"
    Public Const INS_PlaceOfID_Code As String = "INS_PlaceOfID_Code"
    Public Const INS_Nationality As String = "INS_Nationality"
    Public Const INS_Job_Desc As String = "INS_Job_Desc"
    Public Const INS_Job_Code As String = "INS_Job_Code"
    Public Const INS_DSW_SDATE As String = "INS_DSW_SDATE"
    Public Const INS_DSW_EDATE As String = "INS_DSW_EDATE"
    ''' <summary>
    ''' Written only by Update_DateOfBirth_LastSendSMSYear, which stores the caller's string as
    ''' given.
    ''' </summary>
    Public Const DateOfBirth_LastSendSMSYear As String = "DateOfBirth_LastSendSMSYear"
    ''' <summary>
    ''' Written only by Update_IsNationalNumberValid; none of the insert methods include it.
    ''' </summary>
    Public Const IsNationalNumberValid As String = "IsNationalNumberValid"
    Public Const TP_Fix_tob_ID As String = "TP_Fix_tob_ID"
    Public Const TaxPayer_bid As String = "TaxPayer_bid"

    ''' <summary>
    ''' Audit columns: inserts fill InsertedBy, FDateInsert and FTimeInsert; the full updates fill
    ''' UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion.
    ''' InsertServerDateTime appears in no field array here.
    ''' </summary>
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
    ''' Shared by every write method; assigned to each command right after the builder returns it.
    ''' It must be the transaction open on Connection_ when one exists, since ADO.NET refuses to run
    ''' a command whose Transaction does not match its connection's pending transaction.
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
    ''' Used only by the write methods; this class never opens or closes it, so the caller owns its
    ''' lifetime and must open it first. A closed or Nothing connection makes ExecuteNonQuery throw,
    ''' which the general Catch records in Err_, and the method returns False.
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
    ''' Stores both values as given, for callers that run several writes inside one transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; enough for the lookup and Select methods,
    ''' which build their own connection from CnString, but the write methods then need the
    ''' properties set before use.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' General insert where the caller chooses RowName, person-or-company kind, remained type and
    ''' RemainedTot; IsActive and IsProfileComplete are not in the field list, so they get whatever
    ''' the table supplies. Returns True only when ExecuteNonQuery reports at least one row; on any
    ''' exception it returns False with the details in Err_.
    ''' </summary>
    Public Function Insert_(ByVal GN_Fix_PersonOrCompany_ID_ As ERP_Common.Enums.GN_Fix_PersonOrCompany, _
                            ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal FirstName_ As String, _
                            ByVal LastName_ As String, _
                            ByVal AC_Fix_RemainedType_ID_ As Integer, _
                            ByVal RemainedTot_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal AC_AccountFloat_ID_ As Object, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Set before anything can fail, so every path through a Catch ends with False.
        Insert_ = False
        ' Created up front so the Finally block has a command to dispose even when building the
        ' real one throws.
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' -1 is the caller's way of saying "no floating account"; it becomes DBNull.Value so
            ' the column is written as NULL, while any other value passes through. The parameter
            ' is Object, so this comparison is late-bound.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value

            ' Sort key derived from the code; recomputed whenever RowCode is written so ordering
            ' by RowCodeSort follows the new code.
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            ' The variable names do not match their columns: InsertedBy_ holds the company RowID
            ' and is paired with GN_Company_ID, and UpdatedBy_ holds the user RowID and is paired
            ' with InsertedBy. Pairing is purely by position in the two arrays below.
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            ' Insert date and time are formatted as strings on the client, not taken from the
            ' database server.
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' FieldArr_(i) names the column that receives ValueArr_(i); both arrays hold 15
            ' entries here. Adding a column means inserting its name and value at the same
            ' position in both, otherwise every later value lands in the wrong column.
            Dim FieldArr_() As Object = {GN_Company_ID, GN_Fix_PersonOrCompany_ID, FirstName, LastName, RowCode, RowCodeSort, RowName, RowDesc, UniqueIdentifierValue, RemainedTot, AC_Fix_RemainedType_ID, AC_AccountFloat_ID, InsertedBy, FDateInsert, FTimeInsert}
            Dim ValueArr_() As Object = {InsertedBy_, GN_Fix_PersonOrCompany_ID_, FirstName_, LastName_, RowCode_, RowCodeSort_, RowName_, RowDesc_, UniqueIdentifierValue_, RemainedTot_, AC_Fix_RemainedType_ID_, AC_AccountFloat_ID_, UpdatedBy_, FDateInsert_, FTimeInsert_}
            ' The builder returns a new command that replaces the placeholder created above; it
            ' carries the values, while Connection and Transaction are attached here.
            dbCommand = SQL_Builder.Build_Insert_Command(TableName_, FieldArr_, ValueArr_)
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_

            ' An insert that affects no row is reported as False without an Err_ entry being set.
            If dbCommand.ExecuteNonQuery > 0 Then
                Insert_ = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whichever command is current, the builder's one when building succeeded.
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Insert used by the banking customer screens: classification is fixed to Person with remained
    ''' type Customer, RowName is built from the two names, RemainedTot starts at 0, IsActive is
    ''' True and IsProfileComplete is False. Eight reference parameters are Object and accept -1 for
    ''' NULL.
    ''' </summary>
    Public Function Insert_For_BN_Customer(ByVal RowCode_ As String, _
                                           ByVal FirstName_ As String, _
                                           ByVal LastName_ As String, _
                                           ByVal IdNumber_ As String, _
                                           ByVal FatherName_ As String, _
                                           ByVal HomePhoneNumber_ As String, _
                                           ByVal WorkPhoneNumber_ As String, _
                                           ByVal HomeAddress_ As String, _
                                           ByVal WorkAddress_ As String, _
                                           ByVal HomeMobileNumber_ As String, _
                                           ByVal DateOfBirth_ As String, _
                                           ByVal PlaceOfBirth_ As String, _
                                           ByVal NationalNumber_ As String, _
                                           ByVal ReagentRowName_ As String, _
                                           ByVal MobileForSMS_ As String, _
                                           ByVal WorkMobileNumber_ As String, _
                                           ByVal IdSerial_ As String, _
                                           ByVal IdSeri_ As String, _
                                           ByVal AverageMonthlyIncome_ As Decimal, _
                                           ByVal RowDesc_ As String, _
                                           ByVal AC_AccountFloat_ID_ As Object, _
                                           ByVal GN_Education_ID_ As Object, _
                                           ByVal GN_Jobs_ID_ As Object, _
                                           ByVal GN_Fix_MilitaryStatus_ID_ As Object, _
                                           ByVal GN_Fix_HomeOwnershipType_ID_ As Object, _
                                           ByVal GN_Person_ID_Reagent_ As Object, _
                                           ByVal GN_Fix_MaritalStatus_ID_ As Object, _
                                           ByVal GN_Fix_Sex_ID_ As Object, _
                                           ByVal HomePostalCode_ As String, _
                                           ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Starts as False so a failure anywhere below returns False.
        Insert_For_BN_Customer = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' The eight Object parameters each follow the same rule: -1 becomes DBNull.Value and
            ' the column is written as NULL; every other value is written unchanged.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_MaritalStatus_ID_ = -1 Then GN_Fix_MaritalStatus_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value


            If GN_Jobs_ID_ = -1 Then GN_Jobs_ID_ = DBNull.Value
            If GN_Fix_MilitaryStatus_ID_ = -1 Then GN_Fix_MilitaryStatus_ID_ = DBNull.Value
            If GN_Fix_HomeOwnershipType_ID_ = -1 Then GN_Fix_HomeOwnershipType_ID_ = DBNull.Value
            If GN_Person_ID_Reagent_ = -1 Then GN_Person_ID_Reagent_ = DBNull.Value


            ' Same sort-key and audit values as Insert_, with the same positional pairing: company
            ' RowID to GN_Company_ID, user RowID to InsertedBy.
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Fixed here rather than taken from the caller, so every row created through this
            ' method is a person of remained type Customer.
            Dim GN_Fix_PersonOrCompany_ID_ As ERP_Common.Enums.GN_Fix_PersonOrCompany = ERP_Common.Enums.GN_Fix_PersonOrCompany.Person
            Dim AC_Fix_RemainedType_ID_ As ERP_Common.Enums.AC_Fix_RemainedType = ERP_Common.Enums.AC_Fix_RemainedType.Customer
            ' Single space between the parts: FirstName_ "A" and LastName_ "B" give "A B"; an
            ' empty LastName_ leaves a trailing space, "A ".
            Dim RowName_ As String = FirstName_ & " " & LastName_
            Dim RemainedTot_ As Decimal = 0
            Dim IsActive_ As Boolean = True
            ' A customer inserted here starts as not complete; Update_For_BN_Customer writes False
            ' again on every edit, whereas the driver insert writes True.
            Dim IsProfileComplete_ As Boolean = False

            ' 41 columns here, matched one for one by the 41 values below; the line breaks in both
            ' arrays fall at the same positions to keep them easy to compare.
            Dim FieldArr_() As Object = {GN_Company_ID, GN_Fix_PersonOrCompany_ID, AC_Fix_RemainedType_ID, AC_AccountFloat_ID, RowCode, RowCodeSort, RowName, FirstName, LastName, RemainedTot, IsActive, RowDesc, _
                                         InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue, _
                                         GN_Education_ID, GN_Fix_MaritalStatus_ID, GN_Fix_Sex_ID, IdNumber, FatherName, DateOfBirth, PlaceOfBirth, NationalNumber, HomePhoneNumber, WorkPhoneNumber, HomeAddress, WorkAddress, HomeMobileNumber, WorkMobileNumber, IdSerial, IdSeri, ReagentRowName, GN_Person_ID_Reagent, MobileForSMS, _
                                         GN_Fix_HomeOwnershipType_ID, GN_Jobs_ID, AverageMonthlyIncome, IsProfileComplete, GN_Fix_MilitaryStatus_ID, HomePostalCode}

            Dim ValueArr_() As Object = {InsertedBy_, GN_Fix_PersonOrCompany_ID_, AC_Fix_RemainedType_ID_, AC_AccountFloat_ID_, RowCode_, RowCodeSort_, RowName_, FirstName_, LastName_, RemainedTot_, IsActive_, RowDesc_, _
                                         UpdatedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_, _
                                         GN_Education_ID_, GN_Fix_MaritalStatus_ID_, GN_Fix_Sex_ID_, IdNumber_, FatherName_, DateOfBirth_, PlaceOfBirth_, NationalNumber_, HomePhoneNumber_, WorkPhoneNumber_, HomeAddress_, WorkAddress_, HomeMobileNumber_, WorkMobileNumber_, IdSerial_, IdSeri_, ReagentRowName_, GN_Person_ID_Reagent_, MobileForSMS_, _
                                         GN_Fix_HomeOwnershipType_ID_, GN_Jobs_ID_, AverageMonthlyIncome_, IsProfileComplete_, GN_Fix_MilitaryStatus_ID_, HomePostalCode_}
            dbCommand = SQL_Builder.Build_Insert_Command(TableName_, FieldArr_, ValueArr_)
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_

            ' True means one or more rows were inserted; the new RowID is not returned, so a
            ' caller needing it must look the row up again.
            If dbCommand.ExecuteNonQuery > 0 Then
                Insert_For_BN_Customer = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_For_BN_Customer"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_For_BN_Customer"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Insert used for drivers: same fixed Person/Customer classification, composed RowName, zero
    ''' RemainedTot and IsActive True as the customer insert, but IsProfileComplete is True and
    ''' there is no floating account column. Only education and sex accept the -1 sentinel.
    ''' </summary>
    Public Function Insert_For_TX_Driver(ByVal RowCode_ As String, _
                                         ByVal FirstName_ As String, _
                                         ByVal LastName_ As String, _
                                         ByVal IdNumber_ As String, _
                                         ByVal FatherName_ As String, _
                                         ByVal DateOfBirth_ As String, _
                                         ByVal PlaceOfBirth_ As String, _
                                         ByVal NationalNumber_ As String, _
                                         ByVal WorkMobileNumber_ As String, _
                                         ByVal RowDesc_ As String, _
                                         ByVal GN_Education_ID_ As Object, _
                                         ByVal GN_Fix_Sex_ID_ As Object, _
                                         ByVal UniqueIdentifierValue_ As String) As Boolean

        Insert_For_TX_Driver = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' -1 in either Object parameter becomes NULL; other values are written as given.
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value


            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Identical to the customer insert's fixed values, so drivers and customers differ in
            ' the stored row only by the columns written and IsProfileComplete.
            Dim GN_Fix_PersonOrCompany_ID_ As ERP_Common.Enums.GN_Fix_PersonOrCompany = ERP_Common.Enums.GN_Fix_PersonOrCompany.Person
            Dim AC_Fix_RemainedType_ID_ As ERP_Common.Enums.AC_Fix_RemainedType = ERP_Common.Enums.AC_Fix_RemainedType.Customer
            Dim RowName_ As String = FirstName_ & " " & LastName_
            Dim RemainedTot_ As Decimal = 0
            Dim IsActive_ As Boolean = True
            Dim IsProfileComplete_ As Boolean = True

            ' 24 columns, matched by position with the 24 values below; AC_AccountFloat_ID is left
            ' out, so it gets the table's default.
            Dim FieldArr_() As Object = {GN_Company_ID, GN_Fix_PersonOrCompany_ID, AC_Fix_RemainedType_ID, RowCode, RowCodeSort, RowName, FirstName, LastName, RemainedTot, IsActive, RowDesc, _
                                         InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue, GN_Education_ID, GN_Fix_Sex_ID, IdNumber, FatherName, DateOfBirth, PlaceOfBirth, NationalNumber, WorkMobileNumber, IsProfileComplete}
            Dim ValueArr_() As Object = {InsertedBy_, GN_Fix_PersonOrCompany_ID_, AC_Fix_RemainedType_ID_, RowCode_, RowCodeSort_, RowName_, FirstName_, LastName_, RemainedTot_, IsActive_, RowDesc_, _
                                         UpdatedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_, GN_Education_ID_, GN_Fix_Sex_ID_, IdNumber_, FatherName_, DateOfBirth_, PlaceOfBirth_, NationalNumber_, WorkMobileNumber_, IsProfileComplete_}
            dbCommand = SQL_Builder.Build_Insert_Command(TableName_, FieldArr_, ValueArr_)
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_

            ' Returns True when at least one row was inserted, otherwise False with any error held
            ' in Err_.
            If dbCommand.ExecuteNonQuery > 0 Then
                Insert_For_TX_Driver = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_For_TX_Driver"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_For_TX_Driver"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the core identity and accounting fields of one row selected by RowID_, including
    ''' IsActive and the person-or-company kind. RowCodeSort is recomputed from the new code, and
    ''' the update stamps the user, client date and time, server time and a version increment.
    ''' Returns False when no row has that RowID.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal GN_Fix_PersonOrCompany_ID_ As ERP_Common.Enums.GN_Fix_PersonOrCompany, _
                            ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal FirstName_ As String, _
                            ByVal LastName_ As String, _
                            ByVal AC_Fix_RemainedType_ID_ As Integer, _
                            ByVal RemainedTot_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal AC_AccountFloat_ID_ As Object, _
                            ByVal IsActive_ As Boolean) As Boolean

        Update_ = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' Same -1 rule as Insert_: no floating account is stored as NULL.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value

            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two entries carry the <<Sql_Keyword>> marker ahead of SQL text (GETDATE() and
            ' RowUpdateVersion + 1), unlike the plain values beside them; the marker and text must
            ' stay exactly as written in each update method that uses them.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "



            ' 16 columns paired by position with the 16 values below; the where clause matches on
            ' RowID alone, so RowUpdateVersion is only incremented here, never compared.
            Dim FieldArr_() As Object = {GN_Fix_PersonOrCompany_ID, FirstName, LastName, RowCode, RowCodeSort, RowName, IsActive, RowDesc, RemainedTot, AC_Fix_RemainedType_ID, AC_AccountFloat_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ValueArr_() As Object = {GN_Fix_PersonOrCompany_ID_, FirstName_, LastName_, RowCode_, RowCodeSort_, RowName_, IsActive_, RowDesc_, RemainedTot_, AC_Fix_RemainedType_ID_, AC_AccountFloat_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The where text names @RowID through the RowID constant, and the parameter added
            ' below is built the same way, so the two names always agree.
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            ' RowID_ is Int64, so AddWithValue sends it as a bigint parameter.
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' Zero affected rows, for example a RowID that no longer exists, returns False without
            ' setting Err_.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_ = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the contact, identity and tax fields of one row; RowCode, names and accounting
    ''' columns are left as they are, so RowCodeSort is not recomputed. The six reference parameters
    ''' are Object and accept -1 for NULL. GN_Person_INFO holds the same set of fields.
    ''' </summary>
    Public Function Update_2(ByVal RowID_ As Int64, _
                             ByVal GN_Province_ID_ As Object, _
                             ByVal GN_City_ID_ As Object, _
                             ByVal GN_Education_ID_ As Object, _
                             ByVal GN_Fix_MaritalStatus_ID_ As Object, _
                             ByVal GN_Fix_Sex_ID_ As Object, _
                             ByVal IdNumber_ As String, _
                             ByVal FatherName_ As String, _
                             ByVal DateOfBirth_ As String, _
                             ByVal PlaceOfBirth_ As String, _
                             ByVal NationalNumber_ As String, _
                             ByVal EmailAddress_ As String, _
                             ByVal WebSiteAddress_ As String, _
                             ByVal BlogAddress_ As String, _
                             ByVal HomePhoneNumber_ As String, _
                             ByVal WorkPhoneNumber_ As String, _
                             ByVal FaxNumber_ As String, _
                             ByVal HomeAddress_ As String, _
                             ByVal WorkAddress_ As String, _
                             ByVal HomeMobileNumber_ As String, _
                             ByVal WorkMobileNumber_ As String, _
                             ByVal InLatinName_ As String, _
                             ByVal HomePostalCode_ As String, _
                             ByVal EconomicNumber_ As String, _
                             ByVal NationalIdLegal_ As String, _
                             ByVal RegistrationNumber_ As String, _
                             ByVal TP_Fix_tob_ID_ As Object, _
                             ByVal TaxPayer_bid_ As String) As Boolean

        Update_2 = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' Each of the six Object references follows the -1 to NULL rule; other values pass
            ' through.
            If GN_Province_ID_ = -1 Then GN_Province_ID_ = DBNull.Value
            If GN_City_ID_ = -1 Then GN_City_ID_ = DBNull.Value
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_MaritalStatus_ID_ = -1 Then GN_Fix_MaritalStatus_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value
            If TP_Fix_tob_ID_ = -1 Then TP_Fix_tob_ID_ = DBNull.Value

            ' Same update stamps as Update_: current user, client date and time, server time
            ' marker and version increment.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' 32 columns across four lines, paired by position with the 32 values below; the final
            ' five are the update stamps.
            Dim FieldArr_() As Object = {GN_Province_ID, GN_City_ID, GN_Education_ID, GN_Fix_MaritalStatus_ID, GN_Fix_Sex_ID, IdNumber, _
                        FatherName, DateOfBirth, PlaceOfBirth, NationalNumber, EmailAddress, WebSiteAddress, BlogAddress, HomePhoneNumber, WorkPhoneNumber, _
                        FaxNumber, HomeAddress, WorkAddress, HomeMobileNumber, WorkMobileNumber, InLatinName, HomePostalCode, EconomicNumber, NationalIdLegal, RegistrationNumber, TP_Fix_tob_ID, TaxPayer_bid, _
                        UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValueArr_() As Object = {GN_Province_ID_, GN_City_ID_, GN_Education_ID_, GN_Fix_MaritalStatus_ID_, GN_Fix_Sex_ID_, IdNumber_, _
                        FatherName_, DateOfBirth_, PlaceOfBirth_, NationalNumber_, EmailAddress_, WebSiteAddress_, BlogAddress_, HomePhoneNumber_, WorkPhoneNumber_, _
                        FaxNumber_, HomeAddress_, WorkAddress_, HomeMobileNumber_, WorkMobileNumber_, InLatinName_, HomePostalCode_, EconomicNumber_, NationalIdLegal_, RegistrationNumber_, TP_Fix_tob_ID_, TaxPayer_bid_, _
                        UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' Row selected by RowID only; there is no company filter in the where clause.
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the row exists and was updated; a missing RowID yields False with no error
            ' recorded.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_2 = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes the insurance-list fields plus the identity fields they travel with for one row.
    ''' Unlike the other update methods, GN_Fix_Sex_ID_ is an Integer and the -1 sentinel is applied
    ''' inline when building the value array.
    ''' </summary>
    Public Function Update_ListMahanehBime_Minimum_Mandatory(ByVal RowID_ As Int64, _
                                                             ByVal INS_Number_ As String, _
                                                             ByVal FatherName_ As String, _
                                                             ByVal IdNumber_ As String, _
                                                             ByVal INS_PlaceOfID_Desc_ As String, _
                                                             ByVal INS_PlaceOfID_Code_ As String, _
                                                             ByVal INS_Nationality_ As String, _
                                                             ByVal INS_Job_Desc_ As String, _
                                                             ByVal INS_Job_Code_ As String, _
                                                             ByVal NationalNumber_ As String, _
                                                             ByVal DateOfBirth_ As String, _
                                                             ByVal GN_Fix_Sex_ID_ As Integer, _
                                                             ByVal INS_DSW_SDATE_ As String, _
                                                             ByVal INS_DSW_EDATE_ As String) As Boolean

        Update_ListMahanehBime_Minimum_Mandatory = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            ' Same update stamps as the other full updates.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldArr_() As Object = {INS_Number, FatherName, IdNumber, INS_PlaceOfID_Desc, INS_PlaceOfID_Code, INS_Nationality, INS_Job_Desc, INS_Job_Code, NationalNumber, DateOfBirth, GN_Fix_Sex_ID, INS_DSW_SDATE, INS_DSW_EDATE, _
                                         UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            ' CObj on both branches gives the If operator a common Object type, so it can yield
            ' either DBNull.Value or the boxed Integer; -1 becomes NULL and any other sex ID is
            ' written as given.
            Dim ValueArr_() As Object = {INS_Number_, FatherName_, IdNumber_, INS_PlaceOfID_Desc_, INS_PlaceOfID_Code_, INS_Nationality_, INS_Job_Desc_, INS_Job_Code_, NationalNumber_, DateOfBirth_, If(GN_Fix_Sex_ID_ = -1, CObj(DBNull.Value), CObj(GN_Fix_Sex_ID_)), INS_DSW_SDATE_, INS_DSW_EDATE_, _
                                         UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' 18 columns paired by position with the values; the row is chosen by RowID alone.
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True only when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_ListMahanehBime_Minimum_Mandatory = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_ListMahanehBime_Minimum_Mandatory"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_ListMahanehBime_Minimum_Mandatory"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Edits a banking customer row with the same personal fields the customer insert writes, minus
    ''' the classification, RemainedTot, IsActive, UniqueIdentifierValue and floating account
    ''' columns, which keep their stored values. RowName is rebuilt from the two names and
    ''' IsProfileComplete is reset to False on every call.
    ''' </summary>
    Public Function Update_For_BN_Customer(ByVal RowID_ As Int64, _
                                           ByVal RowCode_ As String, _
                                           ByVal FirstName_ As String, _
                                           ByVal LastName_ As String, _
                                           ByVal IdNumber_ As String, _
                                           ByVal FatherName_ As String, _
                                           ByVal HomePhoneNumber_ As String, _
                                           ByVal WorkPhoneNumber_ As String, _
                                           ByVal HomeAddress_ As String, _
                                           ByVal WorkAddress_ As String, _
                                           ByVal HomeMobileNumber_ As String, _
                                           ByVal DateOfBirth_ As String, _
                                           ByVal PlaceOfBirth_ As String, _
                                           ByVal NationalNumber_ As String, _
                                           ByVal ReagentRowName_ As String, _
                                           ByVal MobileForSMS_ As String, _
                                           ByVal WorkMobileNumber_ As String, _
                                           ByVal IdSerial_ As String, _
                                           ByVal IdSeri_ As String, _
                                           ByVal AverageMonthlyIncome_ As Decimal, _
                                           ByVal RowDesc_ As String, _
                                           ByVal GN_Education_ID_ As Object, _
                                           ByVal GN_Jobs_ID_ As Object, _
                                           ByVal GN_Fix_MilitaryStatus_ID_ As Object, _
                                           ByVal GN_Fix_HomeOwnershipType_ID_ As Object, _
                                           ByVal GN_Person_ID_Reagent_ As Object, _
                                           ByVal GN_Fix_MaritalStatus_ID_ As Object, _
                                           ByVal GN_Fix_Sex_ID_ As Object, _
                                           ByVal HomePostalCode_ As String) As Boolean

        Update_For_BN_Customer = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' Seven Object references here follow the -1 to NULL rule; the floating account is not
            ' a parameter of this update.
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_MaritalStatus_ID_ = -1 Then GN_Fix_MaritalStatus_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value


            If GN_Jobs_ID_ = -1 Then GN_Jobs_ID_ = DBNull.Value
            If GN_Fix_MilitaryStatus_ID_ = -1 Then GN_Fix_MilitaryStatus_ID_ = DBNull.Value
            If GN_Fix_HomeOwnershipType_ID_ = -1 Then GN_Fix_HomeOwnershipType_ID_ = DBNull.Value
            If GN_Person_ID_Reagent_ = -1 Then GN_Person_ID_Reagent_ = DBNull.Value


            ' Recomputed because RowCode is rewritten below, keeping RowCodeSort in step with it.
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Rebuilt the same way as the insert, so an edit to either name also changes RowName:
            ' "A" and "B" give "A B".
            Dim RowName_ As String = FirstName_ & " " & LastName_

            ' Written as False on every edit, so any completed flag set elsewhere is cleared when
            ' the customer is edited through this method.
            Dim IsProfileComplete_ As Boolean = False

            ' 35 columns paired by position with the 35 values on the next line.
            Dim FieldArr_() As Object = {RowCode, RowCodeSort, RowName, FirstName, LastName, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion, GN_Education_ID, GN_Fix_MaritalStatus_ID, GN_Fix_Sex_ID, IdNumber, FatherName, DateOfBirth, PlaceOfBirth, NationalNumber, HomePhoneNumber, WorkPhoneNumber, HomeAddress, WorkAddress, HomeMobileNumber, WorkMobileNumber, IdSerial, IdSeri, ReagentRowName, GN_Person_ID_Reagent, MobileForSMS, GN_Fix_HomeOwnershipType_ID, GN_Jobs_ID, AverageMonthlyIncome, IsProfileComplete, GN_Fix_MilitaryStatus_ID, HomePostalCode}
            Dim ValueArr_() As Object = {RowCode_, RowCodeSort_, RowName_, FirstName_, LastName_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_, GN_Education_ID_, GN_Fix_MaritalStatus_ID_, GN_Fix_Sex_ID_, IdNumber_, FatherName_, DateOfBirth_, PlaceOfBirth_, NationalNumber_, HomePhoneNumber_, WorkPhoneNumber_, HomeAddress_, WorkAddress_, HomeMobileNumber_, WorkMobileNumber_, IdSerial_, IdSeri_, ReagentRowName_, GN_Person_ID_Reagent_, MobileForSMS_, GN_Fix_HomeOwnershipType_ID_, GN_Jobs_ID_, AverageMonthlyIncome_, IsProfileComplete_, GN_Fix_MilitaryStatus_ID_, HomePostalCode_}

            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' Returns True when the row was found and updated.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_For_BN_Customer = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_For_BN_Customer"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_For_BN_Customer"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Edits a driver row: code, names, description and the identity fields the driver insert
    ''' writes. RowName is rebuilt, RowCodeSort recomputed, and IsProfileComplete is not touched, so
    ''' it keeps the True set on insert.
    ''' </summary>
    Public Function Update_For_TX_Driver(ByVal RowID_ As Int64, _
                                         ByVal RowCode_ As String, _
                                         ByVal FirstName_ As String, _
                                         ByVal LastName_ As String, _
                                         ByVal IdNumber_ As String, _
                                         ByVal FatherName_ As String, _
                                         ByVal DateOfBirth_ As String, _
                                         ByVal PlaceOfBirth_ As String, _
                                         ByVal NationalNumber_ As String, _
                                         ByVal WorkMobileNumber_ As String, _
                                         ByVal RowDesc_ As String, _
                                         ByVal GN_Education_ID_ As Object, _
                                         ByVal GN_Fix_Sex_ID_ As Object) As Boolean

        Update_For_TX_Driver = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' Only education and sex accept -1 for NULL here.
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value

            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim RowName_ As String = FirstName_ & " " & LastName_

            ' 19 columns paired by position with the 19 values below.
            Dim FieldArr_() As Object = {RowCode, RowCodeSort, RowName, FirstName, LastName, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion, GN_Education_ID, GN_Fix_Sex_ID, IdNumber, FatherName, DateOfBirth, PlaceOfBirth, NationalNumber, WorkMobileNumber}
            Dim ValueArr_() As Object = {RowCode_, RowCodeSort_, RowName_, FirstName_, LastName_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_, GN_Education_ID_, GN_Fix_Sex_ID_, IdNumber_, FatherName_, DateOfBirth_, PlaceOfBirth_, NationalNumber_, WorkMobileNumber_}

            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_For_TX_Driver = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_For_TX_Driver"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_For_TX_Driver"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Changes only the floating account link of one row, with the usual update stamps; -1 clears
    ''' the link to NULL.
    ''' </summary>
    Public Function Update_3(ByVal RowID_ As Int64, _
                            ByVal AC_AccountFloat_ID_ As Object) As Boolean

        Update_3 = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' -1 becomes NULL, so passing -1 detaches the person from any floating account.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Six columns: the account plus the five update stamps.
            Dim FieldArr_() As Object = {AC_AccountFloat_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ValueArr_() As Object = {AC_AccountFloat_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the row was found.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_3 = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_3"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_3"
        Finally
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sets only Transfer_RowCode; no update stamps are written and RowUpdateVersion is not
    ''' incremented by this call.
    ''' </summary>
    Public Function Update_Transfer_RowCode(ByVal RowID_ As Int64, ByVal Transfer_RowCode_ As String) As Boolean
        Update_Transfer_RowCode = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            ' Single-element arrays: one column, one value.
            Dim FieldArr_() As Object = {Transfer_RowCode}
            Dim ValueArr_() As Object = {Transfer_RowCode_}
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_Transfer_RowCode = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_RowCode"
        Finally
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets only Transfer_UserName, without update stamps or a version increment.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
        Update_Transfer_UserName = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            Dim FieldArr_() As Object = {Transfer_UserName}
            Dim ValueArr_() As Object = {Transfer_UserName_}
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_Transfer_UserName = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Finally
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets only MobileForSMS, without update stamps or a version increment; Get_MobileForSMS reads
    ''' it back.
    ''' </summary>
    Public Function Update_MobileForSMS(ByVal RowID_ As Int64, ByVal MobileForSMS_ As String) As Boolean
        Update_MobileForSMS = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            Dim FieldArr_() As Object = {MobileForSMS}
            Dim ValueArr_() As Object = {MobileForSMS_}
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_MobileForSMS = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_MobileForSMS"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_MobileForSMS"
        Finally
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets only DateOfBirth_LastSendSMSYear to the caller's string, without update stamps or a
    ''' version increment.
    ''' </summary>
    Public Function Update_DateOfBirth_LastSendSMSYear(ByVal RowID_ As Int64, ByVal DateOfBirth_LastSendSMSYear_ As String) As Boolean
        Update_DateOfBirth_LastSendSMSYear = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            Dim FieldArr_() As Object = {DateOfBirth_LastSendSMSYear}
            Dim ValueArr_() As Object = {DateOfBirth_LastSendSMSYear_}
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_DateOfBirth_LastSendSMSYear = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_DateOfBirth_LastSendSMSYear"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_DateOfBirth_LastSendSMSYear"
        Finally
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets only the IsNationalNumberValid flag, without update stamps or a version increment.
    ''' </summary>
    Public Function Update_IsNationalNumberValid(ByVal RowID_ As Int64, ByVal IsNationalNumberValid_ As Boolean) As Boolean
        Update_IsNationalNumberValid = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try

            Dim FieldArr_() As Object = {IsNationalNumberValid}
            Dim ValueArr_() As Object = {IsNationalNumberValid_}
            dbCommand = SQL_Builder.Build_Update_Command(TableName_, FieldArr_, ValueArr_, "(RowID = @" & RowID & ")")
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_
            dbCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' True when the RowID matched a row.
            If dbCommand.ExecuteNonQuery > 0 Then
                Update_IsNationalNumberValid = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_IsNationalNumberValid"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_IsNationalNumberValid"
        Finally
            dbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_, on the caller's connection and transaction;
    ''' CanDelete is the check meant to run first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Delete_ = False
        Dim dbCommand As New SqlClient.SqlCommand()
        Try
            ' Field and value arrays describe the match condition for the builder, here the single
            ' RowID column.
            Dim FieldArr_() As Object = {RowID}
            Dim ValueArr_() As Object = {RowID_}
            dbCommand = SQL_Builder.Build_Delete_Command(TableName_, FieldArr_, ValueArr_)
            dbCommand.Connection = Connection_
            dbCommand.Transaction = Transaction_

            ' False when no row matched, and also when the database refuses the delete, in which
            ' case Err_ holds the SqlException.
            If dbCommand.ExecuteNonQuery > 0 Then
                Delete_ = True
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
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all columns of one row as a DataTable, empty when the RowID does not exist. It opens
    ''' its own connection from CnString and ignores Connection and Transaction, and no company
    ''' filter is applied. Unlike the write methods, errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Con_.Open()
            'Cmd Text
            Cmd_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Con_
            Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)


            'Fill Da
            Da_.SelectCommand = Cmd_
            ' Fill creates the first table in Ds_ from the result set, so Tables(0) exists even
            ' when no row matched.
            Da_.Fill(Ds_)


        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Rethrown after recording, so callers such as CanEdit see the exception rather than a
            ' False or empty result.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            ' The connection is closed whether the fill succeeded or not; the command and adapter
            ' are disposed first.
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try

        ' Reached only when no exception was thrown.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists persons of the current company with display names joined from the lookup tables,
    ''' optionally filtered by IsActive and by a caller-supplied SQL fragment. Errors are recorded
    ''' in Err_ and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim WhereIsActive_ = ""
            ' All adds no condition; Active and NotActive add a test on A.IsActive. Any other enum
            ' value also leaves the text empty, which behaves like All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WhereIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active
                    WhereIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive
                    WhereIsActive_ = "and (A.IsActive=0)"
            End Select


            Dim SqlText_ As String = ""
            SqlText_ = ""
            ' Inner query: every GN_Person column plus joined names with _N suffixes and the
            ' floating account code with a _C suffix, so callers can display them without further
            ' lookups.
            SqlText_ &= "SELECT A.*" & vbCrLf
            SqlText_ &= ",FPOC.RowName AS GN_Fix_PersonOrCompany_ID_N" & vbCrLf
            SqlText_ &= ",RT.RowName AS AC_Fix_RemainedType_ID_N" & vbCrLf
            SqlText_ &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            SqlText_ &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            SqlText_ &= ",AFG.RowName AS AC_AccountFloatGroup_ID_N" & vbCrLf
            SqlText_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlText_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlText_ &= "FROM GN_Person A " & vbCrLf
            ' LEFT JOINs keep persons whose references are NULL, such as a person without a
            ' floating account; the joined name columns are then NULL.
            SqlText_ &= "LEFT JOIN AC_Fix_RemainedType RT ON A.AC_Fix_RemainedType_ID = RT.RowID" & vbCrLf
            SqlText_ &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            SqlText_ &= "LEFT JOIN AC_AccountFloatGroup AFG ON AF.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
            SqlText_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlText_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlText_ &= "LEFT JOIN GN_Fix_PersonOrCompany FPOC ON A.GN_Fix_PersonOrCompany_ID = FPOC.RowID" & vbCrLf
            SqlText_ &= "WHERE (1=1)" & vbCrLf
            ' Restricts the list to the company in CurrentCompanyInfo_, bound through
            ' @GN_Company_ID below.
            SqlText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= WhereIsActive_ & vbCrLf

            Dim Sql_ As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on locks held by other
            ' transactions, and it can therefore return rows those transactions have not
            ' committed.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT * FROM " & vbCrLf
            ' The inner query becomes derived table Q, so Where_ filters by column name over all
            ' inner columns, including the _N and _C aliases.
            Sql_ &= "(" & SqlText_ & ")Q" & vbCrLf
            Sql_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as SQL text after WHERE (1=1), so it must begin with AND (for
            ' example "AND RowCode = '5'"); an empty string returns the whole company list.
            Sql_ &= Where_ & vbCrLf
            Sql_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql_
            ' The only parameter bound; everything else in the text, including Where_, is part of
            ' the SQL string itself.
            Cmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


            'Fill Da
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)


        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' Rethrown after Err_ is filled, like Select_By_RowID.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try

        ' First result set of the batch, which is the SELECT; the SET statement before it returns
        ' no rows.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other row of the current company uses this code in any of three forms: as
    ''' given, converted by GetFarsi, or converted by GetArabic. RowID_ excludes the row being
    ''' edited; for a new row pass a RowID that matches no row. Returns False on any error.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64) As Boolean

        IsUnique_RowCode = False
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT COUNT(*) " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' Three alternatives so that a code stored in either converted form still counts as a
            ' duplicate of the entered one.
            SqlText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            SqlText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            SqlText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

            ' Excludes the caller's own row, so re-saving a person with an unchanged code is not
            ' reported as a clash.
            SqlText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With


            ' COUNT(*) returns a row even when nothing matches, so a count of 0 means unique; the
            ' 0 fallback handed to GetNumericValue covers an empty scalar.
            If Convert.ToInt64(GetNumericValue(Cmd_.ExecuteScalar, 0)) = 0 Then
                IsUnique_RowCode = True
            Else
                IsUnique_RowCode = False
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            ' Drops the reference without disposing it; the connection is closed on every path.
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the floating account link of one row, without a company filter. Returns -1 when the
    ''' query fails; -1 is also the fallback passed for an empty result, the same value the write
    ''' methods treat as "no account".
    ''' </summary>
    Public Function Get_AC_AccountFloat_ID(ByVal RowID_ As Int64) As Int64

        Get_AC_AccountFloat_ID = -1

        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT A.AC_AccountFloat_ID " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            ' CommandTimeout is in seconds, so this query may run for about 33 minutes before
            ' ADO.NET gives up.
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            ' -1 is both the initial value and the fallback given to GetNumericValue, so callers
            ' test for -1 rather than for an exception.
            Get_AC_AccountFloat_ID = Convert.ToInt64(GetNumericValue(Cmd_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountFloat_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountFloat_ID"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds a person of the current company by national number; -1 when none is found or the query
    ''' fails. There is no TOP or ORDER BY, so if several rows share the number, ExecuteScalar
    ''' returns the RowID from whichever row comes back first.
    ''' </summary>
    Public Function Get_RowID_By_NationalNumber(ByVal NationalNumber_ As String) As Int64

        Get_RowID_By_NationalNumber = -1

        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT A.RowID " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= "AND (A.NationalNumber = @NationalNumber)" & vbCrLf

            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            With Cmd_
                .Parameters.AddWithValue("@NationalNumber", NationalNumber_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            ' ExecuteScalar returns Nothing when no row matches, and the -1 fallback stands in for
            ' that case.
            Get_RowID_By_NationalNumber = Convert.ToInt64(GetNumericValue(Cmd_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_NationalNumber"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_NationalNumber"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds a person of the current company by Transfer_RowCode, as written by
    ''' Update_Transfer_RowCode; -1 when none is found or on error. TOP(1) without ORDER BY takes
    ''' one arbitrary match when the code is repeated.
    ''' </summary>
    Public Function Get_RowID_By_Transfer_RowCode(ByVal Transfer_RowCode_ As String) As Int64

        Get_RowID_By_Transfer_RowCode = -1

        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT TOP(1) A.RowID " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= "AND (A.Transfer_RowCode = @Transfer_RowCode)" & vbCrLf

            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            With Cmd_
                .Parameters.AddWithValue("@Transfer_RowCode", Transfer_RowCode_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            ' -1 is the fallback for no match, and also the value left when the query throws.
            Get_RowID_By_Transfer_RowCode = Convert.ToInt64(GetNumericValue(Cmd_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowCode"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' True when no other row of the current company has this national number; RowID_ excludes the
    ''' row being edited. Unlike IsUnique_RowCode, the value is compared exactly as given. Returns
    ''' False on any error.
    ''' </summary>
    Public Function IsUnique_NationalNumber(ByVal NationalNumber_ As String, ByVal RowID_ As Int64) As Boolean

        IsUnique_NationalNumber = False
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT COUNT(*) " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= "AND (A.NationalNumber = @NationalNumber)" & vbCrLf
            SqlText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@NationalNumber", NationalNumber_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With


            ' A count of 0 means unique; any other count, or an error, leaves False.
            If Convert.ToInt64(GetNumericValue(Cmd_.ExecuteScalar, 0)) = 0 Then
                IsUnique_NationalNumber = True
            Else
                IsUnique_NationalNumber = False
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_NationalNumber"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_NationalNumber"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Proposes the next numeric code for the current company as a string. Only codes made entirely
    ''' of digits take part: codes "7", "12", "A3" and "1.5" give MAX 12 and return "13"; with no
    ''' such codes ISNULL turns the empty MAX into 0 and the result is "1". Returns an empty string
    ''' when the query fails.
    ''' </summary>
    Public Function Get_New_RowCode() As String
        Get_New_RowCode = ""
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNUMERIC in the inner query also admits text such as "1.5" or "1e3"; the NOT LIKE
            ' '%[^0-9]%' test turns those into NULL so only plain digit strings reach the BIGINT
            ' cast, and MAX skips the NULLs. A digit string too long for BIGINT still makes the
            ' cast fail.
            SqlText_ &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
            SqlText_ &= "FROM" & vbCrLf
            SqlText_ &= "(" & vbCrLf
            SqlText_ &= "SELECT A.RowCode" & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
            SqlText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= ")V" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            Cmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' The SQL never yields NULL because of ISNULL, so the -1 fallback is not reached on
            ' success; the number is converted to its string form.
            Get_New_RowCode = CStr(GetNumericValue(Cmd_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the code of one row by RowID, without a company filter; an empty string when the row
    ''' is missing or the query fails.
    ''' </summary>
    Public Function Get_RowCode(ByVal RowID_ As Int64) As String
        Get_RowCode = ""
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT A.RowCode " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' An empty string stands in when ExecuteScalar finds no row.
            Get_RowCode = CStr(GetStringValue(Cmd_.ExecuteScalar, ""))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored RowName of one row, the composed "first last" text for rows written by the
    ''' customer and driver methods; an empty string when missing or on error.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Int64) As String
        Get_RowName = ""
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT A.RowName " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' An empty string stands in when ExecuteScalar finds no row.
            Get_RowName = CStr(GetStringValue(Cmd_.ExecuteScalar, ""))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the number set by Update_MobileForSMS or the customer methods; an empty string when
    ''' the row is missing, the column is empty, or the query fails.
    ''' </summary>
    Public Function Get_MobileForSMS(ByVal RowID_ As Int64) As String
        Get_MobileForSMS = ""
        Dim Con_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlText_ As String = ""
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT A.MobileForSMS " & vbCrLf
            SqlText_ &= "FROM GN_Person A" & vbCrLf
            SqlText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlText_ &= "" & vbCrLf

            'Open Con
            Con_.Open()
            'Cmd Text
            Cmd_.Connection = Con_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlText_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' An empty string stands in when ExecuteScalar finds no row.
            Get_MobileForSMS = CStr(GetStringValue(Cmd_.ExecuteScalar, ""))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err().Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_MobileForSMS"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_MobileForSMS"
        Finally
            Cmd_ = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a row may be edited: it must exist, and it must not be reported by
    ''' BN_Customer as in use. The first failing check sets Err_.ErrDesc and jumps to Line_End, so
    ''' later checks are skipped. Database errors from Select_By_RowID are rethrown rather than
    ''' turned into False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        ' Cleared first so that a message left by an earlier call is not shown for this check.
        Err_.ClearErr()

        ' Existence is checked before the customer check, so a missing row reports the not-found
        ' message even if other tables still reference it.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Line_End
        End If

        ' Person rows that BN_Customer reports as used by a banking customer are blocked from
        ' editing here.
        Dim BN_Customer_DL_ As New ERP_DatabaseLayer.Banking.BN_Customer()
        If BN_Customer_DL_.IsExist_GN_Person_ID(RowID_) = True Then
            Err_.ErrDesc = "این شخص مشتری بانک می باشد" & vbCrLf & vbCrLf & "امکان ویرایش وجود ندارد"
            GoTo Line_End
        End If


        CanEdit = True
Line_End:
        ' The message is shown only for a refusal and only when the caller asks for it; a caller
        ' passing False reads Err_.ErrDesc itself.
        If Not CanEdit And IsShowErrMsg_ Then Err_.MsgErr()
        Return CanEdit
    End Function

    ''' <summary>
    ''' Same two checks and order as CanEdit, with delete-specific messages: the row must exist and
    ''' must not be reported by BN_Customer as in use. Delete_ does not call this itself, so callers
    ''' run it first.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        ' Cleared so only this call's refusal reason is left in Err_.
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo Line_End
        End If

        Dim BN_Customer_DL_ As New ERP_DatabaseLayer.Banking.BN_Customer()
        If BN_Customer_DL_.IsExist_GN_Person_ID(RowID_) = True Then
            Err_.ErrDesc = "این شخص مشتری بانک می باشد" & vbCrLf & vbCrLf & "امکان حذف وجود ندارد"
            GoTo Line_End
        End If

        ' The result is returned through the function name; reaching this line means both checks
        ' passed.
        CanDelete = True
Line_End:
        ' Shows the refusal message only when the row cannot be deleted and the caller asked for
        ' it.
        If Not CanDelete And IsShowErrMsg_ Then Err_.MsgErr()
    End Function

    ''' <summary>
    ''' Holds the same set of fields that Update_2 writes, with the reference IDs typed as numbers
    ''' where Update_2 takes Object.
    ''' </summary>
    Public Structure GN_Person_INFO
        Dim GN_Province_ID As Int64
        Dim GN_City_ID As Int64
        Dim GN_Education_ID As Int64
        Dim GN_Fix_MaritalStatus_ID As Integer
        Dim GN_Fix_Sex_ID As Integer
        Dim TP_Fix_tob_ID As Integer

        Dim IdNumber As String
        Dim FatherName As String
        Dim DateOfBirth As String
        Dim PlaceOfBirth As String
        Dim NationalNumber As String
        Dim EmailAddress As String
        Dim WebSiteAddress As String
        Dim BlogAddress As String
        Dim HomePhoneNumber As String
        Dim WorkPhoneNumber As String
        Dim FaxNumber As String
        Dim HomeAddress As String
        Dim WorkAddress As String
        Dim HomeMobileNumber As String
        Dim WorkMobileNumber As String
        Dim InLatinName As String
        Dim HomePostalCode As String
        Dim EconomicNumber As String
        Dim NationalIdLegal As String
        Dim RegistrationNumber As String
        Dim TaxPayer_bid As String
    End Structure

End Class
End Namespace
