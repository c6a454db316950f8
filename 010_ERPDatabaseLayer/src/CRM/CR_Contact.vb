Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.ERP_Reports
Imports WelmeviaLibrary.Common
Imports ERP_Common.General

Namespace CRM

''' <summary>
''' Data access for CR_Contact rows. Writes (Insert_, Update_, Update_SortIndex, Delete_) run on the
''' connection and transaction the caller puts into Connection_ and Transaction_. Every read opens
''' its own short-lived connection from CnString. No method throws to the caller: each Try block
''' records failures in the shared Err_ object and returns a default (False, -1, an empty string, 1
''' or an empty table). A caller must therefore check the return value and Err_ together to tell
''' "nothing found" from "query failed".
''' </summary>
Public Class CR_Contact

#Region "Declare"
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error names this class plus the method, for example
    ''' "ERP_DatabaseLayer.CRM.CR_Contact.Insert_". Two methods record a different name than their
    ''' own. Select_By_RowID builds its name from the RowID constant, which gives the same text.
    ''' Select_RowIDsFor_RenumberSortIndex records the shorter "Select_RowIDs", so search logs by
    ''' that.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Contact."

    ''' <summary>
    ''' Table name used by every statement this class builds. Select_All also reaches it as
    ''' CR_Contact.TableName_ for the self-join on the reagent column. Other classes expose the same
    ''' public constant, which is how this class names their tables in its joins.
    ''' </summary>
    Public Const TableName_ As String = "CR_Contact"

    Public Const RowID As String = "RowID"

    ''' <summary>
    ''' Company scope column. Insert_ stamps it from CurrentCompanyInfo_ rather than taking a
    ''' parameter, and Update_ never writes it. Select_All, Select_RowIDsFor_RenumberSortIndex,
    ''' IsUnique_RowCode, Get_New_SortIndex and Get_New_RowCode all filter by the current company's
    ''' RowID. Select_By_RowID and the Get_ lookups by RowID do not filter by company.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' The one foreign key that Insert_ and Update_ take as a plain Integer. Unlike the keys below
    ''' it, a -1 here is written as -1, not converted to NULL.
    ''' </summary>
    Public Const GN_Fix_PersonOrCompany_ID As String = "GN_Fix_PersonOrCompany_ID"
    ''' <summary>
    ''' From this column down to GN_TitleType_ID are the optional foreign keys. Insert_ and Update_
    ''' take each one as Object and store -1 as NULL. Select_All LEFT JOINs each to its lookup table
    ''' and exposes the looked-up name under the column name plus "_N". Adding a key means touching
    ''' all three places plus both Fields_/Values_ pairs.
    ''' </summary>
    Public Const SC_UserInfo_ID_ContactOwner As String = "SC_UserInfo_ID_ContactOwner"
    Public Const CR_LifecycleStage_ID As String = "CR_LifecycleStage_ID"
    Public Const CR_LeadStatus_ID As String = "CR_LeadStatus_ID"
    Public Const GN_Country_ID As String = "GN_Country_ID"
    Public Const GN_Province_ID As String = "GN_Province_ID"
    Public Const GN_City_ID As String = "GN_City_ID"
    ''' <summary>
    ''' Points at another row of this same table. Select_All joins CR_Contact a second time, as
    ''' alias C, to return both the referenced contact's RowCode (suffix _C) and RowName (suffix
    ''' _N).
    ''' </summary>
    Public Const CR_Contact_ID_Reagent As String = "CR_Contact_ID_Reagent"
    ''' <summary>
    ''' The only join that reads FullRowCode and FullRowName instead of RowCode and RowName.
    ''' Select_All exposes them as GN_IndustryTree_ID_C and GN_IndustryTree_ID_N, and the report
    ''' text labels both.
    ''' </summary>
    Public Const GN_IndustryTree_ID As String = "GN_IndustryTree_ID"
    Public Const CR_OriginalSource_ID As String = "CR_OriginalSource_ID"
    Public Const CR_Fix_AttractionType_ID As String = "CR_Fix_AttractionType_ID"
    Public Const GN_Education_ID As String = "GN_Education_ID"
    Public Const GN_Fix_Sex_ID As String = "GN_Fix_Sex_ID"
    Public Const GN_Fix_MaritalStatus_ID As String = "GN_Fix_MaritalStatus_ID"
    Public Const GN_Jobs_ID As String = "GN_Jobs_ID"
    Public Const GN_Language_ID_Preferred As String = "GN_Language_ID_Preferred"
    Public Const GN_Fix_MilitaryStatus_ID As String = "GN_Fix_MilitaryStatus_ID"
    Public Const GN_Fix_HomeOwnershipType_ID As String = "GN_Fix_HomeOwnershipType_ID"
    Public Const GN_TitleType_ID As String = "GN_TitleType_ID"

    ''' <summary>
    ''' Caller-supplied code. IsUnique_RowCode checks it within the company. Get_New_RowCode
    ''' proposes the next purely numeric value. Get_RowCode reads it back by RowID.
    ''' </summary>
    Public Const RowCode As String = "RowCode"
    ''' <summary>
    ''' Never taken from the caller. Insert_ and Update_ recompute it from RowCode_ with
    ''' GetRowCodeSort on every write, passing 10 as the second argument, so it always follows the
    ''' current RowCode.
    ''' </summary>
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const InLatinName As String = "InLatinName"
    Public Const AnnualRevenue As String = "AnnualRevenue"
    ''' <summary>
    ''' Free text stored exactly as given. It is separate from the linked reagent contact's name,
    ''' which Select_All reads through the C join as CR_Contact_ID_Reagent_N.
    ''' </summary>
    Public Const ReagentRowName As String = "ReagentRowName"
    ''' <summary>
    ''' Date columns come in F/M pairs: Create, Birth and Graduation. The F column holds the text
    ''' the caller passed. The M column is derived from it by En_Date inside Insert_ and Update_.
    ''' The report text in Select_All reads year, month and day by SUBSTRING of the F text, and
    ''' weekday, day of year and week from the M value.
    ''' </summary>
    Public Const CreateFDate As String = "CreateFDate"
    Public Const CreateMDate As String = "CreateMDate"
    Public Const MobileForSMS As String = "MobileForSMS"
    Public Const FirstName As String = "FirstName"
    Public Const LastName As String = "LastName"
    Public Const JobTitle As String = "JobTitle"
    Public Const FieldOfStudy As String = "FieldOfStudy"
    Public Const BirthFDate As String = "BirthFDate"
    Public Const BirthMDate As String = "BirthMDate"
    Public Const GraduationFDate As String = "GraduationFDate"
    Public Const GraduationMDate As String = "GraduationMDate"
    Public Const IdNumber As String = "IdNumber"
    Public Const IdSerial As String = "IdSerial"
    Public Const IdSeri As String = "IdSeri"
    Public Const FatherName As String = "FatherName"
    Public Const PlaceOfBirth As String = "PlaceOfBirth"
    Public Const NationalNumber As String = "NationalNumber"
    Public Const DateOfBirth_LastSendSMSYear As String = "DateOfBirth_LastSendSMSYear"
    Public Const Persona As String = "Persona"
    Public Const NumberOfEmployees As String = "NumberOfEmployees"
    Public Const EconomicNumber As String = "EconomicNumber"
    Public Const NationalIdLegal As String = "NationalIdLegal"
    Public Const RegistrationNumber As String = "RegistrationNumber"
    ''' <summary>
    ''' Ordering key. Select_All and Select_RowIDsFor_RenumberSortIndex fall back to "ORDER BY
    ''' SortIndex ASC" when no sort text is given. Get_New_SortIndex proposes MAX+1, and
    ''' Update_SortIndex rewrites this column alone for one row.
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    ''' <summary>
    ''' Insert_ does not write this column. Update_ writes IsActive_ as its first field. Select_All
    ''' and Select_RowIDsFor_RenumberSortIndex turn the Enums.IsActive choice into "A.IsActive=1",
    ''' "A.IsActive=0" or no condition.
    ''' </summary>
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert from CurrentUserInfo_,
    ''' strFarsiDate and MyFormatTime(). Update_ fills the matching Update columns plus
    ''' UpdateServerDateTime, and leaves the insert columns untouched because they are absent from
    ''' its field list.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Update_ sets this from the stored value plus one in the same statement. Update_SortIndex and
    ''' Delete_ leave it alone.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Written once by Insert_ from the caller's value. It is not in Update_'s field list, so later
    ''' updates keep the original value.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Connection and transaction used only by Insert_, Update_, Update_SortIndex and Delete_. This
    ''' class never opens, commits, rolls back or closes them, so the caller owns their lifetime.
    ''' The caller must open Connection_ before a write. If a transaction is set, it must belong to
    ''' that same connection, or ADO.NET rejects the command and the error lands in Err_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Lets a caller that used the parameterless constructor attach a transaction later, before
    ''' calling a write method.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Must hold an open connection before any write. Reads ignore it and build their own
    ''' connection from CnString.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region

#Region "New"
    ''' <summary>
    ''' Use this form when the contact is written as part of a larger unit of work, so all writes
    ''' share one connection and transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' With this form, writes fail until Connection is set: the command has no connection,
    ''' ExecuteNonQuery throws, and the method returns False with Err_ filled. Reads still work
    ''' because they do not use Connection_.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' Inserts one contact on the caller's connection and transaction. The method normalises the -1
    ''' sentinels and the dates, stamps company, user, date and time, then hands parallel column and
    ''' value arrays to SQL_Builder.Build_Insert_Command. It returns True whenever ExecuteNonQuery
    ''' does not throw; the affected row count is not checked. RowCode_ uniqueness is not checked
    ''' here, so call IsUnique_RowCode first if that matters.
    ''' </summary>
    Public Function Insert_(ByVal GN_Fix_PersonOrCompany_ID_ As Integer _
    , ByVal SC_UserInfo_ID_ContactOwner_ As Object _
    , ByVal CR_LifecycleStage_ID_ As Object _
    , ByVal CR_LeadStatus_ID_ As Object _
    , ByVal GN_Country_ID_ As Object _
    , ByVal GN_Province_ID_ As Object _
    , ByVal GN_City_ID_ As Object _
    , ByVal CR_Contact_ID_Reagent_ As Object _
    , ByVal GN_IndustryTree_ID_ As Object _
    , ByVal CR_OriginalSource_ID_ As Object _
    , ByVal CR_Fix_AttractionType_ID_ As Object _
    , ByVal GN_Education_ID_ As Object _
    , ByVal GN_Fix_Sex_ID_ As Object _
    , ByVal GN_Fix_MaritalStatus_ID_ As Object _
    , ByVal GN_Jobs_ID_ As Object _
    , ByVal GN_Language_ID_Preferred_ As Object _
    , ByVal GN_Fix_MilitaryStatus_ID_ As Object _
    , ByVal GN_Fix_HomeOwnershipType_ID_ As Object _
    , ByVal GN_TitleType_ID_ As Object _
    , ByVal RowCode_ As String _
    , ByVal FirstName_ As String _
    , ByVal LastName_ As String _
    , ByVal RowName_ As String _
    , ByVal InLatinName_ As String _
    , ByVal ReagentRowName_ As String _
    , ByVal CreateFDate_ As String _
    , ByVal JobTitle_ As String _
    , ByVal FieldOfStudy_ As String _
    , ByVal BirthFDate_ As String _
    , ByVal GraduationFDate_ As String _
    , ByVal IdNumber_ As String _
    , ByVal IdSerial_ As String _
    , ByVal IdSeri_ As String _
    , ByVal FatherName_ As String _
    , ByVal PlaceOfBirth_ As String _
    , ByVal Persona_ As String _
    , ByVal EconomicNumber_ As String _
    , ByVal NationalIdLegal_ As String _
    , ByVal RegistrationNumber_ As String _
    , ByVal AnnualRevenue_ As Decimal _
    , ByVal NationalNumber_ As String _
    , ByVal NumberOfEmployees_ As Long _
    , ByVal SortIndex_ As Decimal _
    , ByVal RowDesc_ As String _
    , ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        Dim Result_Bool As Boolean = False

        ' Created before the Try so Finally always has an object to dispose, even when the failure
        ' happens before SQL_Builder returns its own command.
        Dim Cmd As New SqlCommand

        Try
            '============================================================================================ Test input values
            If SC_UserInfo_ID_ContactOwner_ = -1 Then SC_UserInfo_ID_ContactOwner_ = DBNull.Value
            ' This block, starting with the owner line above, maps the -1 sentinel to DBNull.Value
            ' so the column is stored as NULL. For example, GN_City_ID_ = -1 becomes NULL while
            ' GN_City_ID_ = 25 is written as 25. The parameters are typed Object precisely so they
            ' can hold DBNull after this step. The block must stay in step with the one in
            ' Update_.
            If CR_LifecycleStage_ID_ = -1 Then CR_LifecycleStage_ID_ = DBNull.Value
            If CR_LeadStatus_ID_ = -1 Then CR_LeadStatus_ID_ = DBNull.Value
            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
            If GN_Province_ID_ = -1 Then GN_Province_ID_ = DBNull.Value
            If GN_City_ID_ = -1 Then GN_City_ID_ = DBNull.Value
            If CR_Contact_ID_Reagent_ = -1 Then CR_Contact_ID_Reagent_ = DBNull.Value
            If GN_IndustryTree_ID_ = -1 Then GN_IndustryTree_ID_ = DBNull.Value
            If CR_OriginalSource_ID_ = -1 Then CR_OriginalSource_ID_ = DBNull.Value
            If CR_Fix_AttractionType_ID_ = -1 Then CR_Fix_AttractionType_ID_ = DBNull.Value
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value
            If GN_Fix_MaritalStatus_ID_ = -1 Then GN_Fix_MaritalStatus_ID_ = DBNull.Value
            If GN_Jobs_ID_ = -1 Then GN_Jobs_ID_ = DBNull.Value
            If GN_Language_ID_Preferred_ = -1 Then GN_Language_ID_Preferred_ = DBNull.Value
            If GN_Fix_MilitaryStatus_ID_ = -1 Then GN_Fix_MilitaryStatus_ID_ = DBNull.Value
            If GN_Fix_HomeOwnershipType_ID_ = -1 Then GN_Fix_HomeOwnershipType_ID_ = DBNull.Value
            If GN_TitleType_ID_ = -1 Then GN_TitleType_ID_ = DBNull.Value
            '================================================================================================
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            ' RowCodeSort_, just above, is derived before any date work. Each date is handled as a
            ' pair: when Test_Date returns an empty string, the F text is converted with En_Date
            ' into the M value. Otherwise the F text is cleared to "" and the M value stays
            ' DBNull. A stored pair is therefore either both filled, or empty text with NULL,
            ' never a mismatched pair.
            Dim CreateMDate_ As Object = DBNull.Value
            If (Test_Date(CreateFDate_) = "") Then
                CreateMDate_ = En_Date(CreateFDate_)
            Else
                CreateFDate_ = ""
            End If
            ' Same pair rule for the birth date. When the birth text fails the test, BirthMDate is
            ' NULL, so the report's age column in Select_All (a DATEDIFF from BirthMDate) comes
            ' out NULL for that row.
            Dim BirthMDate_ As Object = DBNull.Value
            If (Test_Date(BirthFDate_) = "") Then
                BirthMDate_ = En_Date(BirthFDate_)
            Else
                BirthFDate_ = ""
            End If
            ' Graduation pair, same rule. Its M value feeds only the graduation weekday,
            ' day-of-year and week columns of the report text.
            Dim GraduationMDate_ As Object = DBNull.Value
            If (Test_Date(GraduationFDate_) = "") Then
                GraduationMDate_ = En_Date(GraduationFDate_)
            Else
                GraduationFDate_ = ""
            End If


            ' Company, inserting user, insert date and insert time come from session globals, not
            ' parameters. A new row is always stamped with whatever company and user are current
            ' at call time.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            '================================================================ Insert Into DB


            Dim Fields_() As Object = {GN_Company_ID _
            , GN_Fix_PersonOrCompany_ID _
            , SC_UserInfo_ID_ContactOwner _
            , CR_LifecycleStage_ID _
            , CR_LeadStatus_ID _
            , GN_Country_ID _
            , GN_Province_ID _
            , GN_City_ID _
            , CR_Contact_ID_Reagent _
            , GN_IndustryTree_ID _
            , CR_OriginalSource_ID _
            , CR_Fix_AttractionType_ID _
            , GN_Education_ID _
            , GN_Fix_Sex_ID _
            , GN_Fix_MaritalStatus_ID _
            , GN_Jobs_ID _
            , GN_Language_ID_Preferred _
            , GN_Fix_MilitaryStatus_ID _
            , GN_Fix_HomeOwnershipType_ID _
            , GN_TitleType_ID _
            , RowCode _
            , FirstName _
            , LastName _
            , RowName _
            , InLatinName _
            , ReagentRowName _
            , CreateFDate _
            , JobTitle _
            , FieldOfStudy _
            , BirthFDate _
            , GraduationFDate _
            , IdNumber _
            , IdSerial _
            , IdSeri _
            , FatherName _
            , PlaceOfBirth _
            , Persona _
            , EconomicNumber _
            , NationalIdLegal _
            , RegistrationNumber _
            , AnnualRevenue _
            , NationalNumber _
            , NumberOfEmployees _
            , RowCodeSort _
            , CreateMDate _
            , BirthMDate _
            , GraduationMDate _
            , SortIndex _
            , RowDesc _
            , InsertedBy _
            , FDateInsert _
            , FTimeInsert _
            , UniqueIdentifierValue _
            }
            ' Values_ must mirror Fields_ entry for entry. The two arrays are passed side by side,
            ' so entry n of Values_ belongs to column n of Fields_. To add a column, insert its
            ' name and its value at the same position in both arrays, or every later value shifts
            ' onto the wrong column.
            Dim Values_() As Object = {GN_Company_ID_ _
            , GN_Fix_PersonOrCompany_ID_ _
            , SC_UserInfo_ID_ContactOwner_ _
            , CR_LifecycleStage_ID_ _
            , CR_LeadStatus_ID_ _
            , GN_Country_ID_ _
            , GN_Province_ID_ _
            , GN_City_ID_ _
            , CR_Contact_ID_Reagent_ _
            , GN_IndustryTree_ID_ _
            , CR_OriginalSource_ID_ _
            , CR_Fix_AttractionType_ID_ _
            , GN_Education_ID_ _
            , GN_Fix_Sex_ID_ _
            , GN_Fix_MaritalStatus_ID_ _
            , GN_Jobs_ID_ _
            , GN_Language_ID_Preferred_ _
            , GN_Fix_MilitaryStatus_ID_ _
            , GN_Fix_HomeOwnershipType_ID_ _
            , GN_TitleType_ID_ _
            , RowCode_ _
            , FirstName_ _
            , LastName_ _
            , RowName_ _
            , InLatinName_ _
            , ReagentRowName_ _
            , CreateFDate_ _
            , JobTitle_ _
            , FieldOfStudy_ _
            , BirthFDate_ _
            , GraduationFDate_ _
            , IdNumber_ _
            , IdSerial_ _
            , IdSeri_ _
            , FatherName_ _
            , PlaceOfBirth_ _
            , Persona_ _
            , EconomicNumber_ _
            , NationalIdLegal_ _
            , RegistrationNumber_ _
            , AnnualRevenue_ _
            , NationalNumber_ _
            , NumberOfEmployees_ _
            , RowCodeSort_ _
            , CreateMDate_ _
            , BirthMDate_ _
            , GraduationMDate_ _
            , SortIndex_ _
            , RowDesc_ _
            , InsertedBy_ _
            , FDateInsert_ _
            , FTimeInsert_ _
            , UniqueIdentifierValue_ _
            }
            ' The builder returns a fresh command. That is why the connection and transaction are
            ' attached only afterwards, on the returned object.
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            '============================================================================================ 
            Cmd.Connection = Connection_
            ' When Connection_ has an open local transaction, ADO.NET refuses to run a command
            ' whose Transaction is not that transaction. Setting it here is what lets the insert
            ' join the caller's unit of work.
            Cmd.Transaction = Transaction_
            ' Success means "no exception". Unlike Update_ and Delete_, the returned row count is
            ' ignored.
            Cmd.ExecuteNonQuery()

            '============================================================================================
            Result_Bool = True
        Catch oExcept As SqlException
            ' ErrNumber joins VB's legacy Err.Number and the SqlException's ErrorCode with "/",
            ' for example "5/-2146232060". Callers reading it must expect text, not a number.
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch oExcept As Exception
            ' For non-SQL exceptions, VB fills Err.Description and Err.Number from the exception
            ' being caught, so these mirror its message and number.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Disposes whichever command Cmd holds at this point. The connection is left open
            ' because it belongs to the caller.
            Cmd.Dispose()
        End Try  '================================================================================================ 

        ' False both when an exception occurred and when nothing ran. Err_ tells the cases apart.
        Return Result_Bool
    End Function

    Public Function Update_(ByVal RowID_ As Long _
    , ByVal GN_Fix_PersonOrCompany_ID_ As Integer _
    , ByVal SC_UserInfo_ID_ContactOwner_ As Object _
    , ByVal CR_LifecycleStage_ID_ As Object _
    , ByVal CR_LeadStatus_ID_ As Object _
    , ByVal GN_Country_ID_ As Object _
    , ByVal GN_Province_ID_ As Object _
    , ByVal GN_City_ID_ As Object _
    , ByVal CR_Contact_ID_Reagent_ As Object _
    , ByVal GN_IndustryTree_ID_ As Object _
    , ByVal CR_OriginalSource_ID_ As Object _
    , ByVal CR_Fix_AttractionType_ID_ As Object _
    , ByVal GN_Education_ID_ As Object _
    , ByVal GN_Fix_Sex_ID_ As Object _
    , ByVal GN_Fix_MaritalStatus_ID_ As Object _
    , ByVal GN_Jobs_ID_ As Object _
    , ByVal GN_Language_ID_Preferred_ As Object _
    , ByVal GN_Fix_MilitaryStatus_ID_ As Object _
    , ByVal GN_Fix_HomeOwnershipType_ID_ As Object _
    , ByVal GN_TitleType_ID_ As Object _
    , ByVal RowCode_ As String _
    , ByVal FirstName_ As String _
    , ByVal LastName_ As String _
    , ByVal RowName_ As String _
    , ByVal InLatinName_ As String _
    , ByVal ReagentRowName_ As String _
    , ByVal CreateFDate_ As String _
    , ByVal JobTitle_ As String _
    , ByVal FieldOfStudy_ As String _
    , ByVal BirthFDate_ As String _
    , ByVal GraduationFDate_ As String _
    , ByVal IdNumber_ As String _
    , ByVal IdSerial_ As String _
    , ByVal IdSeri_ As String _
    , ByVal FatherName_ As String _
    , ByVal PlaceOfBirth_ As String _
    , ByVal Persona_ As String _
    , ByVal EconomicNumber_ As String _
    , ByVal NationalIdLegal_ As String _
    , ByVal RegistrationNumber_ As String _
    , ByVal AnnualRevenue_ As Decimal _
    , ByVal NationalNumber_ As String _
    , ByVal NumberOfEmployees_ As Long _
    , ByVal SortIndex_ As Decimal _
    , ByVal RowDesc_ As String _
    , ByVal IsActive_ As Boolean _
    ) As Boolean
        Dim Result_Bool As Boolean = False

        Dim Cmd As New SqlCommand

        Try
            '============================================================================================ Test input values
            If SC_UserInfo_ID_ContactOwner_ = -1 Then SC_UserInfo_ID_ContactOwner_ = DBNull.Value
            ' The -1 to NULL conversion here mirrors Insert_ line for line. A key the caller
            ' leaves at -1 therefore clears a previously stored reference.
            If CR_LifecycleStage_ID_ = -1 Then CR_LifecycleStage_ID_ = DBNull.Value
            If CR_LeadStatus_ID_ = -1 Then CR_LeadStatus_ID_ = DBNull.Value
            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
            If GN_Province_ID_ = -1 Then GN_Province_ID_ = DBNull.Value
            If GN_City_ID_ = -1 Then GN_City_ID_ = DBNull.Value
            If CR_Contact_ID_Reagent_ = -1 Then CR_Contact_ID_Reagent_ = DBNull.Value
            If GN_IndustryTree_ID_ = -1 Then GN_IndustryTree_ID_ = DBNull.Value
            If CR_OriginalSource_ID_ = -1 Then CR_OriginalSource_ID_ = DBNull.Value
            If CR_Fix_AttractionType_ID_ = -1 Then CR_Fix_AttractionType_ID_ = DBNull.Value
            If GN_Education_ID_ = -1 Then GN_Education_ID_ = DBNull.Value
            If GN_Fix_Sex_ID_ = -1 Then GN_Fix_Sex_ID_ = DBNull.Value
            If GN_Fix_MaritalStatus_ID_ = -1 Then GN_Fix_MaritalStatus_ID_ = DBNull.Value
            If GN_Jobs_ID_ = -1 Then GN_Jobs_ID_ = DBNull.Value
            If GN_Language_ID_Preferred_ = -1 Then GN_Language_ID_Preferred_ = DBNull.Value
            If GN_Fix_MilitaryStatus_ID_ = -1 Then GN_Fix_MilitaryStatus_ID_ = DBNull.Value
            If GN_Fix_HomeOwnershipType_ID_ = -1 Then GN_Fix_HomeOwnershipType_ID_ = DBNull.Value
            If GN_TitleType_ID_ = -1 Then GN_TitleType_ID_ = DBNull.Value
            '================================================================================================
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            ' The date pair rule matches Insert_. On update it also means a date that fails
            ' Test_Date overwrites a previously stored date with empty text and a NULL M value.
            Dim CreateMDate_ As Object = DBNull.Value
            If (Test_Date(CreateFDate_) = "") Then
                CreateMDate_ = En_Date(CreateFDate_)
            Else
                CreateFDate_ = ""
            End If
            Dim BirthMDate_ As Object = DBNull.Value
            ' The birth date follows the same overwrite rule; an invalid BirthFDate_ on update
            ' wipes the stored birth pair.
            If (Test_Date(BirthFDate_) = "") Then
                BirthMDate_ = En_Date(BirthFDate_)
            Else
                BirthFDate_ = ""
            End If
            Dim GraduationMDate_ As Object = DBNull.Value
            If (Test_Date(GraduationFDate_) = "") Then
                GraduationMDate_ = En_Date(GraduationFDate_)
            Else
                GraduationFDate_ = ""
            End If


            ' The updating user, date and time come from the same session globals that Insert_
            ' uses for the insert columns.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' Unlike the other values, this one is SQL expression text behind a marker prefix
            ' rather than plain data. How the marker is emitted into the statement rests with
            ' SQL_Builder.Build_Update_Command.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Expression text relative to the stored column, so the version advances by one per
            ' successful Update_. For example, 3 becomes 4. It does not depend on any value held
            ' by the client.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            '================================================================ Update DB


            Dim Fields_() As Object = {IsActive _
            , GN_Fix_PersonOrCompany_ID _
            , SC_UserInfo_ID_ContactOwner _
            , CR_LifecycleStage_ID _
            , CR_LeadStatus_ID _
            , GN_Country_ID _
            , GN_Province_ID _
            , GN_City_ID _
            , CR_Contact_ID_Reagent _
            , GN_IndustryTree_ID _
            , CR_OriginalSource_ID _
            , CR_Fix_AttractionType_ID _
            , GN_Education_ID _
            , GN_Fix_Sex_ID _
            , GN_Fix_MaritalStatus_ID _
            , GN_Jobs_ID _
            , GN_Language_ID_Preferred _
            , GN_Fix_MilitaryStatus_ID _
            , GN_Fix_HomeOwnershipType_ID _
            , GN_TitleType_ID _
            , RowCode _
            , FirstName _
            , LastName _
            , RowName _
            , InLatinName _
            , ReagentRowName _
            , CreateFDate _
            , JobTitle _
            , FieldOfStudy _
            , BirthFDate _
            , GraduationFDate _
            , IdNumber _
            , IdSerial _
            , IdSeri _
            , FatherName _
            , PlaceOfBirth _
            , Persona _
            , EconomicNumber _
            , NationalIdLegal _
            , RegistrationNumber _
            , AnnualRevenue _
            , NationalNumber _
            , NumberOfEmployees _
            , RowCodeSort _
            , CreateMDate _
            , BirthMDate _
            , GraduationMDate _
            , SortIndex _
            , RowDesc _
            , UpdatedBy _
            , FDateUpdate _
            , FTimeUpdate _
            , UpdateServerDateTime _
            , RowUpdateVersion _
            }
            ' Parallel to Fields_ just above, starting with IsActive_. The last two entries are
            ' the marker expressions, not data.
            Dim Values_() As Object = {IsActive_ _
            , GN_Fix_PersonOrCompany_ID_ _
            , SC_UserInfo_ID_ContactOwner_ _
            , CR_LifecycleStage_ID_ _
            , CR_LeadStatus_ID_ _
            , GN_Country_ID_ _
            , GN_Province_ID_ _
            , GN_City_ID_ _
            , CR_Contact_ID_Reagent_ _
            , GN_IndustryTree_ID_ _
            , CR_OriginalSource_ID_ _
            , CR_Fix_AttractionType_ID_ _
            , GN_Education_ID_ _
            , GN_Fix_Sex_ID_ _
            , GN_Fix_MaritalStatus_ID_ _
            , GN_Jobs_ID_ _
            , GN_Language_ID_Preferred_ _
            , GN_Fix_MilitaryStatus_ID_ _
            , GN_Fix_HomeOwnershipType_ID_ _
            , GN_TitleType_ID_ _
            , RowCode_ _
            , FirstName_ _
            , LastName_ _
            , RowName_ _
            , InLatinName_ _
            , ReagentRowName_ _
            , CreateFDate_ _
            , JobTitle_ _
            , FieldOfStudy_ _
            , BirthFDate_ _
            , GraduationFDate_ _
            , IdNumber_ _
            , IdSerial_ _
            , IdSeri_ _
            , FatherName_ _
            , PlaceOfBirth_ _
            , Persona_ _
            , EconomicNumber_ _
            , NationalIdLegal_ _
            , RegistrationNumber_ _
            , AnnualRevenue_ _
            , NationalNumber_ _
            , NumberOfEmployees_ _
            , RowCodeSort_ _
            , CreateMDate_ _
            , BirthMDate_ _
            , GraduationMDate_ _
            , SortIndex_ _
            , RowDesc_ _
            , UpdatedBy_ _
            , FDateUpdate_ _
            , FTimeUpdate_ _
            , UpdateServerDateTime_ _
            , RowUpdateVersion_ _
            }
            ' The builder receives the WHERE text with a named placeholder, for example "(RowID =
            ' @RowID)". The matching parameter is added afterwards because the builder only knows
            ' the Fields_ and Values_ arrays.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(" & RowID & " = @" & RowID & ")")
            '============================================================================================ 
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' The parameter name must match the placeholder text built from the RowID constant. A
            ' Long value is sent as a bigint parameter.
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' Zero affected rows (no contact with that RowID) returns False without writing
            ' anything to Err_. A caller can tell "row missing" from "statement failed" only by
            ' checking Err_.
            If Cmd.ExecuteNonQuery() > 0 Then
                Result_Bool = True
            End If

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            ' The command is disposed here, but the caller's connection and transaction stay open
            ' for further work.
            Cmd.Dispose()
        End Try  '================================================================================================ 

        Return Result_Bool
    End Function

    ''' <summary>
    ''' Writes only SortIndex for one row. Audit columns and RowUpdateVersion are left unchanged.
    ''' Rows returned by Select_RowIDsFor_RenumberSortIndex can be fed here one by one with their
    ''' new positions.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
    , ByVal SortIndex_ As Decimal _
    ) As Boolean
        Dim Result_Bool As Boolean = False

        Dim Cmd As New SqlCommand

        Try
            '================================================================ Update DB

            Dim Fields_() As Object = {SortIndex}
            Dim Values_() As Object = {SortIndex_}
            ' Same "(RowID = @RowID)" condition as Update_, with a one-column field list.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(" & RowID & " = @" & RowID & ")")
            '============================================================================================ 
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' Returns True only when the RowID exists. An unknown RowID gives False with Err_
            ' untouched.
            If Cmd.ExecuteNonQuery() > 0 Then
                Result_Bool = True
            End If

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Finally
            Cmd.Dispose()
        End Try  '================================================================================================ 

        Return Result_Bool
    End Function

    ''' <summary>
    ''' Hard-deletes one row by RowID on the caller's connection and transaction. RowID is passed to
    ''' Build_Delete_Command as the only field and value, so the condition and any parameters come
    ''' from the builder; none are added here. If the database rejects the delete, for example
    ''' through a constraint, the SqlException is recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_Bool As Boolean = False

        Dim Cmd As New SqlCommand

        Try
            '================================================================ Delete from DB

            Dim Fields_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            ' The single-entry arrays follow the same parallel rule as the other builders: column
            ' name in Fields_, value at the same position in Values_.
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            '============================================================================================ 
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' True only when a row was actually removed. Deleting an already-missing RowID returns
            ' False.
            If Cmd.ExecuteNonQuery() > 0 Then
                Result_Bool = True
            End If

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            ' As in the other writes, only the command is disposed; the transaction outcome is
            ' left to the caller.
            Cmd.Dispose()
        End Try '================================================================ 

        Return Result_Bool
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Fetches every column of one row through its own connection from CnString, outside any caller
    ''' transaction. There is no company filter. CanEdit and CanDelete use the row count of the
    ''' result as an existence check.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            ' The connection is opened inside the Try, so a connection failure is recorded in Err_
            ' like any query error.
            Cn_.Open()
            '================================================================================================
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            '============================================================================================ 
            Cmd.Connection = Cn_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Da_.SelectCommand = Cmd
            ' Fill on a DataSet creates the table only when the query runs, which is why the end
            ' of the method checks Tables.Count.
            Da_.Fill(Ds_)

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_" & RowID

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_" & RowID

        Finally
            Cmd.Dispose()
            Da_.Dispose()
            ' Closes only a connection that actually opened, so a failed Open does not raise a
            ' second error from Finally.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        ' When the query never ran, the DataSet has no table. A fresh empty DataTable is returned
        ' instead, so callers can read Rows.Count without a Nothing check.
        If Ds_.Tables.Count = 0 Then Return New DataTable
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Runs the contact list query and also builds a matching report text. The returned
    ''' SelectOutPuts carries the filled table in dt and the report SQL in SELECT_. Each ID filter
    ''' uses -1 to mean "no filter". Where_ and SortFileds_ are appended raw to the outer query, so
    ''' they may name any column of the inner query, including the joined _N and _C aliases. They
    ''' must be valid SQL fragments.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
    , ByVal SearchDocs_ As Enums.SearchDocs _
    , ByVal FDate_FieldName_ As String _
    , ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_FieldName_ As String _
    , ByVal DocNo_1_ As String _
    , ByVal DocNo_2_ As String _
    , ByVal SC_UserInfo_ID_ContactOwner_ As Long _
    , ByVal CR_LifecycleStage_ID_ As Long _
    , ByVal CR_LeadStatus_ID_ As Long _
    , ByVal CR_Contact_ID_Reagent_ As Long _
    , ByVal CR_OriginalSource_ID_ As Long _
    , ByVal CR_Fix_AttractionType_ID_ As Integer _
    , ByVal PhoneOrEmailOrAdrs_ As String _
    , ByVal Where_ As String _
    , ByVal SortFileds_ As String _
    ) As ERP_Common.General.SelectOutPuts
        Dim _SelectOutPuts As New ERP_Common.General.SelectOutPuts
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            '================================================================================================
            Dim Str_IsActive As String = ""
            ' Enums.IsActive becomes a condition on the inner query. The text starts with "and"
            ' because it is appended after other conditions that begin from WHERE (1=1).
            Select Case IsActive_
                Case Enums.IsActive.All : Str_IsActive = ""
                Case Enums.IsActive.Active : Str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NoActive : Str_IsActive = "and (A.IsActive=0)"
            End Select

            '================================================================================================
            Dim Select_ As String = ""
            ' The inner query returns A.* plus display names from LEFT JOINs. Contacts whose
            ' optional keys are NULL still appear, just with NULL names.
            Select_ &= "SELECT A.*" & vbCrLf
            Select_ &= ",FPOC.RowName AS " & GN_Fix_PersonOrCompany_ID & "_N" & vbCrLf
            Select_ &= ",UICO.RowName AS " & SC_UserInfo_ID_ContactOwner & "_N" & vbCrLf
            Select_ &= ",LCS.RowName AS " & CR_LifecycleStage_ID & "_N" & vbCrLf
            Select_ &= ",LS.RowName AS " & CR_LeadStatus_ID & "_N" & vbCrLf
            Select_ &= ",CO.RowName AS " & GN_Country_ID & "_N" & vbCrLf
            Select_ &= ",P.RowName AS " & GN_Province_ID & "_N" & vbCrLf
            Select_ &= ",CI.RowName AS " & GN_City_ID & "_N" & vbCrLf
            ' The reagent join returns both the code (suffix _C) and the name (suffix _N) of the
            ' referenced contact.
            Select_ &= ",C.RowCode AS " & CR_Contact_ID_Reagent & "_C" & vbCrLf
            Select_ &= ",C.RowName AS " & CR_Contact_ID_Reagent & "_N" & vbCrLf
            ' The industry tree join reads the full code and name columns, not RowCode and
            ' RowName.
            Select_ &= ",IT.FullRowCode AS " & GN_IndustryTree_ID & "_C" & vbCrLf
            Select_ &= ",IT.FullRowName AS " & GN_IndustryTree_ID & "_N" & vbCrLf
            Select_ &= ",OS.RowName AS " & CR_OriginalSource_ID & "_N" & vbCrLf
            Select_ &= ",FAT.RowName AS " & CR_Fix_AttractionType_ID & "_N" & vbCrLf
            Select_ &= ",E.RowName AS " & GN_Education_ID & "_N" & vbCrLf
            Select_ &= ",FS.RowName AS " & GN_Fix_Sex_ID & "_N" & vbCrLf
            Select_ &= ",FMS.RowName AS " & GN_Fix_MaritalStatus_ID & "_N" & vbCrLf
            Select_ &= ",J.RowName AS " & GN_Jobs_ID & "_N" & vbCrLf
            Select_ &= ",LP.RowName AS " & GN_Language_ID_Preferred & "_N" & vbCrLf
            Select_ &= ",FMST.RowName AS " & GN_Fix_MilitaryStatus_ID & "_N" & vbCrLf
            Select_ &= ",FHOST.RowName AS " & GN_Fix_HomeOwnershipType_ID & "_N" & vbCrLf
            Select_ &= ",TT.RowName AS " & GN_TitleType_ID & "_N" & vbCrLf
            ' SC_UserInfo is joined three times under different aliases: UICO for the owner, U1
            ' for InsertedBy and U2 for UpdatedBy. Each yields its own name column.
            Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Select_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Select_ &= "FROM " & TableName_ & " A " & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Fix_PersonOrCompany.TableName_ & " FPOC ON A." & GN_Fix_PersonOrCompany_ID & " = FPOC.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & SC_UserInfo.TableName_ & " UICO ON A." & SC_UserInfo_ID_ContactOwner & " = UICO.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & CR_LifecycleStage.TableName_ & " LCS ON A." & CR_LifecycleStage_ID & " = LCS.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & CR_LeadStatus.TableName_ & " LS ON A." & CR_LeadStatus_ID & " = LS.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Country.TableName_ & " CO ON A." & GN_Country_ID & " = CO.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Province.TableName_ & " P ON A." & GN_Province_ID & " = P.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_City.TableName_ & " CI ON A." & GN_City_ID & " = CI.RowID" & vbCrLf
            ' A self-join on this table, matching the reagent key against another contact's RowID.
            Select_ &= "LEFT JOIN " & CR_Contact.TableName_ & " C ON A." & CR_Contact_ID_Reagent & " = C.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_IndustryTree.TableName_ & " IT ON A." & GN_IndustryTree_ID & " = IT.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & CR_OriginalSource.TableName_ & " OS ON A." & CR_OriginalSource_ID & " = OS.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & CR_Fix_AttractionType.TableName_ & " FAT ON A." & CR_Fix_AttractionType_ID & " = FAT.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Education.TableName_ & " E ON A." & GN_Education_ID & " = E.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Fix_Sex.TableName_ & " FS ON A." & GN_Fix_Sex_ID & " = FS.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Fix_MaritalStatus.TableName_ & " FMS ON A." & GN_Fix_MaritalStatus_ID & " = FMS.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Jobs.TableName_ & " J ON A." & GN_Jobs_ID & " = J.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Language.TableName_ & " LP ON A." & GN_Language_ID_Preferred & " = LP.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Fix_MilitaryStatus.TableName_ & " FMST ON A." & GN_Fix_MilitaryStatus_ID & " = FMST.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_Fix_HomeOwnershipType.TableName_ & " FHOST ON A." & GN_Fix_HomeOwnershipType_ID & " = FHOST.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & GN_TitleType.TableName_ & " TT ON A." & GN_TitleType_ID & " = TT.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' "1=1" lets every later condition start with AND, whether or not the optional filters
            ' are added.
            Select_ &= "WHERE (1=1)" & vbCrLf
            ' Always restricts the list to the current company, bound from
            ' CurrentCompanyInfo_.RowID.
            Select_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf

            ' Each ID filter is added only when its argument is not -1. For example,
            ' CR_LeadStatus_ID_ = 4 adds "AND (A.CR_LeadStatus_ID = @CR_LeadStatus_ID)", while -1
            ' adds nothing.
            If SC_UserInfo_ID_ContactOwner_ <> -1 Then Select_ &= "AND (A." & SC_UserInfo_ID_ContactOwner & " = @" & SC_UserInfo_ID_ContactOwner & ")" & vbCrLf
            If CR_LifecycleStage_ID_ <> -1 Then Select_ &= "AND (A." & CR_LifecycleStage_ID & " = @" & CR_LifecycleStage_ID & ")" & vbCrLf
            If CR_LeadStatus_ID_ <> -1 Then Select_ &= "AND (A." & CR_LeadStatus_ID & " = @" & CR_LeadStatus_ID & ")" & vbCrLf
            If CR_Contact_ID_Reagent_ <> -1 Then Select_ &= "AND (A." & CR_Contact_ID_Reagent & " = @" & CR_Contact_ID_Reagent & ")" & vbCrLf
            If CR_OriginalSource_ID_ <> -1 Then Select_ &= "AND (A." & CR_OriginalSource_ID & " = @" & CR_OriginalSource_ID & ")" & vbCrLf
            ' The attraction type filter arrives as Integer, while the other ID filters are Long.
            ' Its parameter is therefore sent as int, not bigint.
            If CR_Fix_AttractionType_ID_ <> -1 Then Select_ &= "AND (A." & CR_Fix_AttractionType_ID & " = @" & CR_Fix_AttractionType_ID & ")" & vbCrLf

            ' A non-blank search text keeps a contact when any of its phone numbers, addresses,
            ' emails or social network URLs contains the text. The four IN subqueries are ORed
            ' inside one parenthesised group, so the OR cannot escape the surrounding AND
            ' conditions. For example, "123" matches a contact with any phone number containing
            ' 123.
            If PhoneOrEmailOrAdrs_.Trim <> "" Then
                Select_ &= "AND " & vbCrLf
                Select_ &= "(" & vbCrLf
                ' The search text is bound as a parameter and wrapped in % on both sides. Any % or
                ' _ typed by the user still acts as a LIKE wildcard.
                Select_ &= "(A.RowID IN (SELECT CPN." & CR_ContactPhoneNumbers.CR_Contact_ID & " FROM " & CR_ContactPhoneNumbers.TableName_ & " CPN WHERE (CPN." & CR_ContactPhoneNumbers.GN_Company_ID & " = @" & CR_ContactPhoneNumbers.GN_Company_ID & ") AND (CPN." & CR_ContactPhoneNumbers.PhoneNumber & " LIKE N'%' + @PhoneOrEmailOrAdrs + '%') ) )" & vbCrLf
                Select_ &= "OR" & vbCrLf
                Select_ &= "(A.RowID IN (SELECT CAD." & CR_ContactAddresses.CR_Contact_ID & " FROM " & CR_ContactAddresses.TableName_ & " CAD WHERE (CAD." & CR_ContactPhoneNumbers.GN_Company_ID & " = @" & CR_ContactPhoneNumbers.GN_Company_ID & ") AND (CAD." & CR_ContactAddresses.Adrs & " LIKE N'%' + @PhoneOrEmailOrAdrs + '%') ) )" & vbCrLf
                Select_ &= "OR" & vbCrLf
                Select_ &= "(A.RowID IN (SELECT CEM." & CR_Emails.CR_Contact_ID & " FROM " & CR_Emails.TableName_ & " CEM WHERE (CEM." & CR_ContactPhoneNumbers.GN_Company_ID & " = @" & CR_ContactPhoneNumbers.GN_Company_ID & ") AND (CEM." & CR_Emails.EmailAdrs & " LIKE N'%' + @PhoneOrEmailOrAdrs + '%') ) )" & vbCrLf
                Select_ &= "OR" & vbCrLf
                Select_ &= "(A.RowID IN (SELECT CSN." & CR_SocialNetworks.CR_Contact_ID & " FROM " & CR_SocialNetworks.TableName_ & " CSN WHERE (CSN." & CR_ContactPhoneNumbers.GN_Company_ID & " = @" & CR_ContactPhoneNumbers.GN_Company_ID & ") AND (CSN." & CR_SocialNetworks.SocialNetworkURL & " LIKE N'%' + @PhoneOrEmailOrAdrs + '%') ) )" & vbCrLf
                Select_ &= ")" & vbCrLf
            End If

            ' The field name comes from the caller and is inserted raw. The bounds are compared
            ' with BETWEEN, so for text columns the comparison is by string order. NoDoc adds no
            ' condition.
            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate : Select_ &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo : Select_ &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.NoDoc
            End Select
            ' The IsActive condition goes last in the inner query, after the search and range
            ' conditions.
            Select_ &= Str_IsActive & vbCrLf

            Dim Where_All As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks held by other
            ' transactions. It may also return rows those transactions have not yet committed. The
            ' inner query is then wrapped as derived table Q.
            Where_All &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Where_All &= "SELECT * FROM " & vbCrLf
            Where_All &= "(" & Select_ & ")Q" & vbCrLf
            Where_All &= "WHERE (1=1) " & vbCrLf
            ' Where_ comes right after WHERE (1=1), so it must be empty or start with AND. It is
            ' evaluated against Q's columns, not table A's.
            Where_All &= Where_ & vbCrLf
            ' A blank SortFileds_ falls back to SortIndex ascending, the same default used by
            ' Select_RowIDsFor_RenumberSortIndex.
            If SortFileds_.Trim.Length > 0 Then
                Where_All &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Where_All &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            Where_All &= vbCrLf

            '============================================================================================ 
            With _SelectOutPuts
                ' SELECT_ is report SQL wrapped around the same inner query and the same Where_.
                ' It exposes a fixed set of columns with Persian aliases plus derived date parts.
                ' It is only built here, never executed by this method.
                .SELECT_ &= vbCrLf
                ' TOP with a very large count keeps the ORDER BY legal if this text is later
                ' nested as a subquery or view.
                .SELECT_ &= "SELECT TOP(999999999)   " & vbCrLf
                .SELECT_ &= " " & RowID & " AS [کد سیستمی] " & vbCrLf
                .SELECT_ &= vbCrLf
                .SELECT_ &= "," & CreateFDate & " AS [تاریخ ایجاد مخاطب] " & vbCrLf
                ' The date parts are read from the F text by fixed positions: characters 1-4 for
                ' the year, 6-7 for the month and 9-10 for the day. For a value shaped
                ' "yyyy/mm/dd", month "05" is read from positions 6-7.
                .SELECT_ &= ",SUBSTRING(" & CreateFDate & ",1, 4) AS [سال ایجاد مخاطب]" & vbCrLf
                ' Months 01-03 share the first season label, 04-06 the second, 07-09 the third and
                ' 10-12 the fourth. The CASE has no ELSE, so empty or oddly shaped text yields
                ' NULL.
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '01' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '02' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '03' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '04' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '05' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '06' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '07' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '08' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '09' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '10' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '11' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '12' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= "END AS [فصل ایجاد مخاطب]" & vbCrLf
                ' The numeric season uses the same grouping. For example, month "05" gives 2 and
                ' month "11" gives 4.
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '01' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '02' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '03' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '04' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '05' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '06' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '07' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '08' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '09' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '10' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '11' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '12' THEN 4" & vbCrLf
                .SELECT_ &= "END AS [عدد فصل ایجاد مخاطب]" & vbCrLf
                ' Each month number from 01 to 12 maps to its own label. As above, any other value
                ' yields NULL.
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '01' THEN 'فروردین'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '03' THEN 'خرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '04' THEN 'تیر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '05' THEN 'مرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '06' THEN 'شهریور'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '07' THEN 'مهر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '08' THEN 'آبان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '09' THEN 'آذر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '10' THEN 'دی'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '11' THEN 'بهمن'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & CreateFDate & ",6, 2) = '12' THEN 'اسفند'" & vbCrLf
                .SELECT_ &= "END AS [نام ماه ایجاد مخاطب]" & vbCrLf
                ' The month and day come back as two-character text. The first seven characters
                ' give the year and month together, for example "yyyy/mm".
                .SELECT_ &= ",SUBSTRING(" & CreateFDate & ",6, 2) AS [عدد ماه ایجاد مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & CreateFDate & ",9, 2) AS [روز ایجاد مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & CreateFDate & ",1, 7) AS [سال و ماه ایجاد مخاطب]" & vbCrLf
                ' The weekday comes from the M value through DATENAME(dw). It is matched against
                ' English day names, which DATENAME returns only when the session language is
                ' English. Under other language settings every branch misses and the column is
                ' NULL.
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Saturday' THEN 'شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Sunday' THEN 'یکشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Monday' THEN 'دو شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Friday' THEN 'جمعه'" & vbCrLf
                .SELECT_ &= "END AS [نام روز هفته ایجاد مخاطب]" & vbCrLf
                ' Weekday numbers run from Saturday as '01' to Friday as '07'. They are text, so
                ' they sort correctly as two-digit strings.
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Saturday' THEN '01'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Sunday' THEN '02'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Monday' THEN '03'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Tuesday' THEN '04'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Wednesday' THEN '05'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Thursday' THEN '06'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & CreateMDate & ") = 'Friday' THEN '07'" & vbCrLf
                .SELECT_ &= "END AS [عدد روز هفته ایجاد مخاطب]" & vbCrLf
                ' DATENAME returns text here too, so the day of year and the week number come back
                ' as strings, not integers.
                .SELECT_ &= ",DATENAME(dy," & CreateMDate & ") AS [روز سال ایجاد مخاطب]" & vbCrLf
                .SELECT_ &= ",DATENAME(wk," & CreateMDate & ") AS [هفته ایجاد مخاطب]" & vbCrLf
                .SELECT_ &= vbCrLf
                .SELECT_ &= vbCrLf
                ' The birth block repeats the creation block's structure on BirthFDate and
                ' BirthMDate. Any change to the date-part logic must be made in all three blocks.
                .SELECT_ &= "," & BirthFDate & " AS [تاریخ تولد مخاطب] " & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & BirthFDate & ",1, 4) AS [سال تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '01' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '02' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '03' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '04' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '05' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '06' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '07' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '08' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '09' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '10' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '11' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '12' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= "END AS [فصل تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '01' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '02' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '03' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '04' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '05' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '06' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '07' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '08' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '09' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '10' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '11' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '12' THEN 4" & vbCrLf
                .SELECT_ &= "END AS [عدد فصل تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '01' THEN 'فروردین'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '03' THEN 'خرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '04' THEN 'تیر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '05' THEN 'مرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '06' THEN 'شهریور'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '07' THEN 'مهر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '08' THEN 'آبان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '09' THEN 'آذر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '10' THEN 'دی'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '11' THEN 'بهمن'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & BirthFDate & ",6, 2) = '12' THEN 'اسفند'" & vbCrLf
                .SELECT_ &= "END AS [نام ماه تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & BirthFDate & ",6, 2) AS [عدد ماه تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & BirthFDate & ",9, 2) AS [روز تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & BirthFDate & ",1, 7) AS [سال و ماه تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Saturday' THEN 'شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Sunday' THEN 'یکشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Monday' THEN 'دو شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Friday' THEN 'جمعه'" & vbCrLf
                .SELECT_ &= "END AS [نام روز هفته تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Saturday' THEN '01'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Sunday' THEN '02'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Monday' THEN '03'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Tuesday' THEN '04'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Wednesday' THEN '05'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Thursday' THEN '06'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & BirthMDate & ") = 'Friday' THEN '07'" & vbCrLf
                .SELECT_ &= "END AS [عدد روز هفته تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",DATENAME(dy," & BirthMDate & ") AS [روز سال تولد مخاطب]" & vbCrLf
                .SELECT_ &= ",DATENAME(wk," & BirthMDate & ") AS [هفته تولد مخاطب]" & vbCrLf
                .SELECT_ &= vbCrLf
                .SELECT_ &= vbCrLf
                ' The graduation block repeats the same structure on GraduationFDate and
                ' GraduationMDate.
                .SELECT_ &= "," & GraduationFDate & " AS [تاریخ فارغ التحصیلی مخاطب] " & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & GraduationFDate & ",1, 4) AS [سال فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '01' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '02' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '03' THEN 'بهار'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '04' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '05' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '06' THEN 'تابستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '07' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '08' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '09' THEN 'پائیز'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '10' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '11' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '12' THEN 'زمستان'" & vbCrLf
                .SELECT_ &= "END AS [فصل فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '01' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '02' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '03' THEN 1" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '04' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '05' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '06' THEN 2" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '07' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '08' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '09' THEN 3" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '10' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '11' THEN 4" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '12' THEN 4" & vbCrLf
                .SELECT_ &= "END AS [عدد فصل فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '01' THEN 'فروردین'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '03' THEN 'خرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '04' THEN 'تیر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '05' THEN 'مرداد'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '06' THEN 'شهریور'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '07' THEN 'مهر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '08' THEN 'آبان'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '09' THEN 'آذر'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '10' THEN 'دی'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '11' THEN 'بهمن'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN SUBSTRING(" & GraduationFDate & ",6, 2) = '12' THEN 'اسفند'" & vbCrLf
                .SELECT_ &= "END AS [نام ماه فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & GraduationFDate & ",6, 2) AS [عدد ماه فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & GraduationFDate & ",9, 2) AS [روز فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",SUBSTRING(" & GraduationFDate & ",1, 7) AS [سال و ماه فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Saturday' THEN 'شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Sunday' THEN 'یکشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Monday' THEN 'دو شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Friday' THEN 'جمعه'" & vbCrLf
                .SELECT_ &= "END AS [نام روز هفته فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",CASE " & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Saturday' THEN '01'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Sunday' THEN '02'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Monday' THEN '03'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Tuesday' THEN '04'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Wednesday' THEN '05'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Thursday' THEN '06'" & vbCrLf
                .SELECT_ &= vbTab & "WHEN DATENAME(dw," & GraduationMDate & ") = 'Friday' THEN '07'" & vbCrLf
                .SELECT_ &= "END AS [عدد روز هفته فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",DATENAME(dy," & GraduationMDate & ") AS [روز سال فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= ",DATENAME(wk," & GraduationMDate & ") AS [هفته فارغ التحصیلی مخاطب]" & vbCrLf
                .SELECT_ &= vbCrLf
                ' DATEDIFF(YEAR) counts year boundaries between the birth M value and the server's
                ' current date, and the result is cast to text. A NULL birth value gives NULL.
                .SELECT_ &= ",CAST(DATEDIFF(YEAR," & BirthMDate & ",GETDATE()) AS NVARCHAR) AS [سن مخاطب]" & vbCrLf
                ' From here on, plain columns and the joined _N/_C aliases of Q are renamed for
                ' display. Each name must exist in the inner query's output.
                .SELECT_ &= ",RowCode AS [کد] " & vbCrLf
                .SELECT_ &= ",RowName AS [نام] " & vbCrLf
                .SELECT_ &= ",AnnualRevenue AS [درآمد سالانه] " & vbCrLf
                .SELECT_ &= ",ReagentRowName AS [نام و نام خانوادگی معرف] " & vbCrLf
                .SELECT_ &= ",InLatinName AS [نام لاتین] " & vbCrLf
                .SELECT_ &= ",FirstName AS [نام کوچک] " & vbCrLf
                .SELECT_ &= ",LastName AS [نام خانوادگی] " & vbCrLf
                .SELECT_ &= ",JobTitle AS [عنوان شغلی] " & vbCrLf
                .SELECT_ &= ",FieldOfStudy AS [رشتۀ تحصیلی] " & vbCrLf
                .SELECT_ &= ",IdNumber AS [شماره شناسنامه] " & vbCrLf
                .SELECT_ &= ",IdSerial AS [سریال شناسنامه] " & vbCrLf
                .SELECT_ &= ",IdSeri AS [سری شناسنامه] " & vbCrLf
                .SELECT_ &= ",FatherName AS [نام پدر] " & vbCrLf
                .SELECT_ &= ",PlaceOfBirth AS [محل تولد/محل صدور شناسنامه] " & vbCrLf
                .SELECT_ &= ",NationalNumber AS [کد ملی] " & vbCrLf
                .SELECT_ &= ",Persona AS [شخصیت مخاطب] " & vbCrLf
                .SELECT_ &= ",NumberOfEmployees AS [تعداد کارکنان] " & vbCrLf
                .SELECT_ &= ",EconomicNumber AS [کد اقتصادی] " & vbCrLf
                .SELECT_ &= ",NationalIdLegal AS [شناسه اشخاص حقوقی] " & vbCrLf
                .SELECT_ &= ",RegistrationNumber AS [شماره ثبت] " & vbCrLf
                ' These read the display names produced by the LEFT JOINs, so they show NULL where
                ' the key is NULL.
                .SELECT_ &= ",GN_Fix_PersonOrCompany_ID_N AS [شخص یا شرکت بودن مخاطب] " & vbCrLf
                .SELECT_ &= ",SC_UserInfo_ID_ContactOwner_N AS [کاربر مالک مخاطب] " & vbCrLf
                .SELECT_ &= ",CR_LifecycleStage_ID_N AS [مرحلۀ چرخۀ حیات مخاطب] " & vbCrLf
                .SELECT_ &= ",CR_LeadStatus_ID_N AS [وضعیت هدایت مخاطب] " & vbCrLf
                .SELECT_ &= ",GN_Country_ID_N AS [کشور] " & vbCrLf
                .SELECT_ &= ",GN_Province_ID_N AS [استان] " & vbCrLf
                .SELECT_ &= ",GN_City_ID_N AS [شهر] " & vbCrLf
                .SELECT_ &= ",CR_Contact_ID_Reagent_C AS [کد معرف] " & vbCrLf
                .SELECT_ &= ",CR_Contact_ID_Reagent_N AS [نام معرف] " & vbCrLf
                .SELECT_ &= ",GN_IndustryTree_ID_C AS [کد صنعت] " & vbCrLf
                .SELECT_ &= ",GN_IndustryTree_ID_N AS [نام صنعت] " & vbCrLf
                .SELECT_ &= ",CR_OriginalSource_ID_N AS [منبع آشنایی] " & vbCrLf
                .SELECT_ &= ",CR_Fix_AttractionType_ID_N AS [میزان جذابیت] " & vbCrLf
                .SELECT_ &= ",GN_Education_ID_N AS [تحصیلات] " & vbCrLf
                .SELECT_ &= ",GN_Fix_Sex_ID_N AS [جنسیت] " & vbCrLf
                .SELECT_ &= ",GN_Fix_MaritalStatus_ID_N AS [وضعیت تاهل] " & vbCrLf
                .SELECT_ &= ",GN_Jobs_ID_N AS [شغل] " & vbCrLf
                .SELECT_ &= ",GN_Language_ID_Preferred_N AS [زبان پیش فرض] " & vbCrLf
                .SELECT_ &= ",GN_Fix_MilitaryStatus_ID_N AS [وضعیت نظام وظیفه] " & vbCrLf
                .SELECT_ &= ",GN_Fix_HomeOwnershipType_ID_N AS [وضعیت مالکیت محل سکونت] " & vbCrLf
                .SELECT_ &= ",GN_TitleType_ID_N AS [عنوان مخاطب] " & vbCrLf
                ' IsActive is shown as stored, without being mapped to a label.
                .SELECT_ &= ",IsActive AS [فعال] " & vbCrLf
                .SELECT_ &= ",RowDesc AS [توضیحات] " & vbCrLf
                .SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbCrLf
                .SELECT_ &= ",UpdatedBy_N AS [ویرایش کننده] " & vbCrLf
                .SELECT_ &= vbCrLf
                ' The report text reuses the exact inner query, so its filter placeholders must be
                ' replaced before the text can run anywhere.
                .SELECT_ &= "FROM " & vbCrLf
                .SELECT_ &= "(" & Select_ & ")Q" & vbCrLf
                .SELECT_ &= "WHERE (1=1) " & vbCrLf
                .SELECT_ &= Where_ & vbCrLf
                ' The same sort rule as the executed query, so the report text orders rows the
                ' same way as dt.
                If SortFileds_.Trim.Length > 0 Then
                    .SELECT_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    .SELECT_ &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
                End If
                .SELECT_ &= vbCrLf
            End With
            '============================================================================================ 
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID), "")
            ' SELECT_ carries literal values instead of parameters. The company ID and each
            ' numeric filter replace their placeholder text as numbers. Replacing a placeholder
            ' that is absent, such as an unused filter, changes nothing. The financial-year token
            ' on the line above only matters if it appears in Where_, because the inner query
            ' never uses it.
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & GN_Company_ID, CurrentCompanyInfo_.RowID), "")
            ' A -1 filter has no placeholder in the text (its condition was never added), so this
            ' replacement leaves the text unchanged.
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & SC_UserInfo_ID_ContactOwner, SC_UserInfo_ID_ContactOwner_), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & CR_LifecycleStage_ID, CR_LifecycleStage_ID_), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & CR_LeadStatus_ID, CR_LeadStatus_ID_), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & CR_Contact_ID_Reagent, CR_Contact_ID_Reagent_), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & CR_OriginalSource_ID, CR_OriginalSource_ID_), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@" & CR_Fix_AttractionType_ID, CR_Fix_AttractionType_ID_), "")
            ' Text values are quoted and any single quote is doubled. For example, ab'c becomes
            ' 'ab''c', so the value stays one literal.
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@DocNo_1", "'" & Replace(DocNo_1_, "'", "''") & "'"), "")
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@DocNo_2", "'" & Replace(DocNo_2_, "'", "''") & "'"), "")
            ' The search text gets an N prefix so non-Latin text stays Unicode. This matches the
            ' N'%' used around it in the LIKE patterns.
            _SelectOutPuts.SELECT_ = GetStringValue(_SelectOutPuts.SELECT_.Replace("@PhoneOrEmailOrAdrs", "N'" & Replace(PhoneOrEmailOrAdrs_, "'", "''") & "'"), "")


            '============================================================================================ 
            Cn_.Open()

            ' The command actually run is Where_All, with real parameters. SELECT_ is handed back
            ' as text only.
            Cmd.Connection = Cn_
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Where_All

            With Cmd
                ' Every parameter is added even when its condition was left out. SQL Server
                ' accepts declared but unused parameters, so the list never has to track which
                ' filters are on.
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & SC_UserInfo_ID_ContactOwner, SC_UserInfo_ID_ContactOwner_)
                .Parameters.AddWithValue("@" & CR_LifecycleStage_ID, CR_LifecycleStage_ID_)
                .Parameters.AddWithValue("@" & CR_LeadStatus_ID, CR_LeadStatus_ID_)
                .Parameters.AddWithValue("@" & CR_Contact_ID_Reagent, CR_Contact_ID_Reagent_)
                .Parameters.AddWithValue("@" & CR_OriginalSource_ID, CR_OriginalSource_ID_)
                .Parameters.AddWithValue("@" & CR_Fix_AttractionType_ID, CR_Fix_AttractionType_ID_)
                ' The range bounds go as strings, so the BETWEEN compares text. The parameters are
                ' always present, even when SearchDocs_ is NoDoc.
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@PhoneOrEmailOrAdrs", PhoneOrEmailOrAdrs_)
            End With

            Da_.SelectCommand = Cmd
            ' Filling a DataTable directly, instead of a DataSet, means Dt_ exists even when Fill
            ' never ran.
            Da_.Fill(Dt_)

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Cmd.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================
        ' dt is assigned even after a failure, so the caller gets an empty table. SELECT_ is built
        ' before the connection opens, so it is complete even when opening or running the query
        ' fails.
        _SelectOutPuts.dt = Dt_
        Return _SelectOutPuts
    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for the current company, optionally filtered by IsActive
    ''' and Where_, in SortFileds_ or SortIndex order. Because Q exposes just those two columns,
    ''' Where_ and SortFileds_ may refer only to RowID and SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive _
    , ByVal Where_ As String _
    , ByVal SortFileds_ As String _
    ) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            '================================================================================================
            Dim Str_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : Str_IsActive = ""
                Case Enums.IsActive.Active : Str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NoActive : Str_IsActive = "and (A.IsActive=0)"
            End Select

            '================================================================================================
            Dim Select_ As String = ""
            ' Selects the key and the current order value only; the U1 and U2 joins below add no
            ' columns to Q.
            Select_ &= "SELECT A." & RowID & ", A.SortIndex " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A " & vbCrLf
            Select_ &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Select_ &= "LEFT JOIN " & SC_UserInfo.TableName_ & " U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Select_ &= "WHERE (1=1)" & vbCrLf
            Select_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Select_ &= Str_IsActive & vbCrLf

            '================================================================================================
            Dim Where_All As String = ""
            Where_All &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Where_All &= "SELECT * FROM " & vbCrLf
            Where_All &= "(" & Select_ & ")Q" & vbCrLf
            Where_All &= "WHERE (1=1) " & vbCrLf
            ' Appended after WHERE (1=1) against Q, so it must be empty or begin with AND.
            Where_All &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                Where_All &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Where_All &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            Where_All &= vbCrLf

            '============================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Where_All

            ' The company ID is the only parameter, matching the only placeholder in this query.
            Cmd.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)

            Da_.SelectCommand = Cmd
            Da_.Fill(Ds_)

        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            ' The error is recorded under the shorter routine name, not the method's full name.
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Finally
            Cmd.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================

        ' An empty DataTable is returned when the query never produced a table, so loops over its
        ' rows simply do nothing.
        If Ds_.Tables.Count = 0 Then Return New DataTable
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other contact of the current company already uses the code. Pass the edited
    ''' row's RowID so the row does not clash with itself. For a new contact, pass a RowID that
    ''' matches no row. If the query fails, the result stays False, which reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String _
    , ByVal RowID_ As Long _
    ) As Boolean
        Dim Result_ As Boolean = False
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT COUNT(*) " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A stored code clashes if it equals RowCode_ as given, or the form GetFarsi returns
            ' for it, or the form GetArabic returns for it. Any one of the three matches is
            ' counted.
            Select_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Select_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Select_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            ' Excludes the row being edited, so saving a contact without changing its code still
            ' counts as unique.
            Select_ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            ' CommandTimeout is in seconds, so 2000 allows a little over half an hour before the
            ' count gives up.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_

            With Cmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))
                .Parameters.AddWithValue("@" & RowID, RowID_)
                ' A count of 0 returns True; any match, for example a count of 1, returns False.
                If Convert.ToInt64(GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            End With
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            Cmd = Nothing
            ' The connection is closed only if Open succeeded, as in the other read methods.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Proposes the next SortIndex for the current company: one more than the current maximum, or 1
    ''' when the company has no contacts. The value is computed on a separate connection, so it is
    ''' not reserved for the caller.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        Dim Result_ As Long = 1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' For example, SortIndex values 1, 2 and 7 give 8. With no rows, MAX is NULL, ISNULL
            ' turns it into 0, and the result is 1.
            Select_ &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_

            Cmd.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)

            ' Result_ is a Long, so the returned Decimal is always a whole number. If the query
            ' fails, the initial value 1 is returned.
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, 1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        ' The Long is widened to the declared Decimal return type on the way out.
        Return Result_
    End Function

    ''' <summary>
    ''' Proposes the next numeric RowCode for the current company as text: one more than the largest
    ''' code made only of digits. If the query fails, the result stays an empty string.
    ''' </summary>
    Public Function Get_New_RowCode() As String
        Dim Result_ As String = ""
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' CASE keeps a code only when it contains no character outside 0-9, otherwise NULL,
            ' and MAX ignores the NULLs. For example, codes "7", "12" and "1e5" give 12 + 1 = 13.
            ' "1e5" passes ISNUMERIC but is dropped here. With no digit-only codes, the result is
            ' 0 + 1 = 1.
            Select_ &= "SELECT ISNULL(MAX(CAST(CASE WHEN V." & RowCode & " NOT LIKE '%[^0-9]%' THEN V." & RowCode & " END AS BIGINT)),0) + 1" & vbCrLf
            Select_ &= "FROM" & vbCrLf
            Select_ &= "(" & vbCrLf
            Select_ &= "SELECT A." & RowCode & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            ' ISNUMERIC is only a first filter. It also accepts forms such as "1e5" or "$5", which
            ' is why the outer CASE checks for digits only.
            Select_ &= "WHERE (ISNUMERIC(A." & RowCode & ") = 1)" & vbCrLf
            Select_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Select_ &= ")V" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_

            Cmd.Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)

            ' The numeric result is stored into a String, so 13 is returned as "13".
            Result_ = GetNumericValue(Cmd.ExecuteScalar, -1)
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Reads one contact's code by RowID on its own connection, with no company filter. It returns
    ''' "" when no row matches or the query fails.
    ''' </summary>
    Public Function Get_RowCode(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & RowCode & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            ' Only RowID is matched, so a RowID belonging to another company is still found.
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' An empty string covers both "no such row" and "error". Check Err_ to tell them
            ' apart.
            Result_ = GetStringValue(Cmd.ExecuteScalar, "")
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Same shape as Get_RowCode, but returns RowName. An empty string again covers a missing row,
    ''' a NULL name and a failed query.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & RowName & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' The name is returned as stored; it is not rebuilt from FirstName and LastName.
            Result_ = GetStringValue(Cmd.ExecuteScalar, "")
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the reagent key of one contact, or -1 when there is none or the query fails. -1 is
    ''' the same sentinel Insert_, Update_ and Select_All use for "no value", so the result can be
    ''' passed straight back to them.
    ''' </summary>
    Public Function Get_CR_Contact_ID_Reagent(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & CR_Contact_ID_Reagent & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' ExecuteScalar's result is converted to Long through GetNumericValue, with -1
            ' supplied as the default.
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_Reagent"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_Reagent"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the owning user's key. CanEdit and CanDelete compare it with CurrentUserInfo_.RowID
    ''' to decide whether a user without the extra access may change the contact.
    ''' </summary>
    Public Function Get_SC_UserInfo_ID_ContactOwner(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & SC_UserInfo_ID_ContactOwner & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_ContactOwner"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_ContactOwner"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the lead status key. Select_All joins it as LS and filters on it when
    ''' CR_LeadStatus_ID_ is not -1.
    ''' </summary>
    Public Function Get_CR_LeadStatus_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & CR_LeadStatus_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_LeadStatus_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_LeadStatus_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the lifecycle stage key. Select_All joins it as LCS and shows its name as
    ''' CR_LifecycleStage_ID_N.
    ''' </summary>
    Public Function Get_CR_LifecycleStage_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & CR_LifecycleStage_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_LifecycleStage_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_LifecycleStage_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the original source key. Select_All joins it as OS and also accepts it as a list
    ''' filter.
    ''' </summary>
    Public Function Get_CR_OriginalSource_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & CR_OriginalSource_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_OriginalSource_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_OriginalSource_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the country key. Select_All joins it as CO and exposes GN_Country_ID_N. This
    ''' single-value read has no filter of its own in Select_All.
    ''' </summary>
    Public Function Get_GN_Country_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_Country_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the province key. Select_All joins it as P; it is stored independently of the
    ''' country key, with no cross-check in this class.
    ''' </summary>
    Public Function Get_GN_Province_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_Province_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Province_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Province_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the city key. Select_All joins it as CI and shows it as GN_City_ID_N.
    ''' </summary>
    Public Function Get_GN_City_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_City_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_City_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_City_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the education key. Select_All joins it as E. Like every optional key here, NULL in
    ''' the table comes back as the default passed to GetNumericValue.
    ''' </summary>
    Public Function Get_GN_Education_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_Education_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Education_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Education_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the job key. Select_All joins it as J; it is separate from the free-text JobTitle
    ''' column.
    ''' </summary>
    Public Function Get_GN_Jobs_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_Jobs_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Jobs_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Jobs_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the preferred language key. Select_All joins it as LP and exposes it as
    ''' GN_Language_ID_Preferred_N.
    ''' </summary>
    Public Function Get_GN_Language_ID_Preferred(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_Language_ID_Preferred & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Language_ID_Preferred"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Language_ID_Preferred"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the title type key. Select_All joins it as TT and shows it in the report under its
    ''' own alias.
    ''' </summary>
    Public Function Get_GN_TitleType_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_TitleType_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_TitleType_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_TitleType_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the industry tree key. Unlike the other lookups, Select_All reads FullRowCode and
    ''' FullRowName for it through the IT join.
    ''' </summary>
    Public Function Get_GN_IndustryTree_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Select_ &= "SELECT A." & GN_IndustryTree_ID & " " & vbCrLf
            Select_ &= "FROM " & TableName_ & " A" & vbCrLf
            Select_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Select_ &= vbCrLf
            '================================================================================================ 
            Cn_.Open()

            Cmd.Connection = Cn_
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Select_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Result_ = Convert.ToInt64(GetNumericValue(Cmd.ExecuteScalar, -1))
        Catch oExcept As SqlException
            Err_.ErrDesc = oExcept.Message
            Err_.ErrNumber = Err.Number & "/" & oExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_IndustryTree_ID"
        Catch oExcept As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_IndustryTree_ID"
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try '================================================================================================ 

        Return Result_
    End Function
#End Region

#Region "Permissions"
    ''' <summary>
    ''' Decides whether the current user may edit a contact. The row must exist, and the user must
    ''' either pass IsAccess for 98002 or own the contact. On refusal, Err_.ErrDesc holds the
    ''' reason. When IsShowErrMsg_ is True, Err_.MsgErr is called to display it.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
    , ByVal IsShowErrMsg_ As Boolean _
    ) As Boolean
        Dim Result_ As Boolean = False
        ' Clearing first means any text in Err_.ErrDesc afterwards comes from this check or from
        ' the methods it calls, not from earlier work.
        Err_.ClearErr()

        ' The existence check goes through Select_By_RowID. A failed query also returns zero rows,
        ' so it ends in the same "not found" message, which overwrites the SQL error text.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf General.Functions.IsAccess(98002, False) = False AndAlso Get_SC_UserInfo_ID_ContactOwner(RowID_) <> CurrentUserInfo_.RowID Then
            ' The owner message is set only when Err_.ErrDesc is still empty. An error already
            ' recorded by IsAccess or by the owner lookup is kept instead of being replaced.
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این مخاطب کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
        Else
            Result_ = True
        End If

        ' The message is shown only for a refusal. A permitted edit never shows anything, even if
        ' Err_ holds text.
        If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return Result_
    End Function

    ''' <summary>
    ''' Same decision as CanEdit, but for deletion. It uses IsAccess with 98005, and its messages
    ''' speak of deleting. Keep the two methods in step when changing the ownership rule.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long _
    , ByVal IsShowErrMsg_ As Boolean _
    ) As Boolean
        Dim Result_ As Boolean = False
        ' This also clears Err_ first, so the caller sees only this check's outcome.
        Err_.ClearErr()

        ' A missing row blocks deletion before any permission check runs.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf General.Functions.IsAccess(98005, False) = False AndAlso Get_SC_UserInfo_ID_ContactOwner(RowID_) <> CurrentUserInfo_.RowID Then
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این مخاطب کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
        Else
            Result_ = True
        End If

        ' Returns False with the reason in Err_.ErrDesc whether or not the message was displayed.
        If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return Result_
    End Function
#End Region


End Class

End Namespace
