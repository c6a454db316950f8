Imports WelmeviaLibrary
Imports ERP_Common

Namespace Treasury

''' <summary>
''' Data access for the TR_BankAccount table. Insert_, Update_ and Delete_ run on the Connection_
''' and Transaction_ supplied by the caller, while the Select and IsUnique methods open their own
''' connection from PublicVariables.CnString. Every method reports a SqlException through Msg.ErrSql
''' and then returns False or an empty table; other exception types are not caught here.
''' </summary>
Public Class TR_BankAccount

    ''' <summary>
    ''' Insert_, Update_ and Delete_ use this value; it must belong to Connection_, because
    ''' SqlCommand rejects a transaction whose connection differs from the command's connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Constructor for writes: both values are copied onto each command the write methods build.
    ''' The parameterless constructor leaves them Nothing, so ExecuteNonQuery in the write methods
    ''' would throw InvalidOperationException, which is not caught here; the Select and IsUnique
    ''' methods do not need them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The table and column names are passed to the SQL builder, so the Column arrays below follow
    ''' the schema through these constants.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankAccount"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_Fix_RemainedType_ID As String = "AC_Fix_RemainedType_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowName As String = "RowName"
    Public Const RemainedTot As String = "RemainedTot"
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
    ''' Inserts one row for the current company and user. It returns True when the command affects
    ''' at least one row, and False when it affects none or when a SqlException was reported.
    ''' </summary>
    Public Function Insert_(ByVal RowCode_ As String _
                         , ByVal RowName_ As String _
                         , ByVal AC_Fix_RemainedType_ID_ As Integer _
                         , ByVal RemainedTot_ As decimal _
                         , ByVal RowDesc_ As String _
                         , ByVal UniqueIdentifierValue_ As String _
                         ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand

        Try

            ' The company and the inserting user come from the session in PublicVariables, not
            ' from arguments. CInt throws OverflowException for a RowID outside Integer range, and
            ' that exception leaves this method after Finally disposes the command.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

            ' The insert date and time are computed here as strings before the command is built,
            ' rather than by SQL on the server.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' Column and Value are paired by index. Column(0), GN_Company_ID, receives Value(0),
            ' the current company's RowID, and so on up to index 9 for FTimeInsert. Adding or
            ' reordering an entry in one array requires the same change at the same index in the
            ' other.
            Dim Column() As Object = New Object() { _
                GN_Company_ID _
                , RowCode _
                , RowName _
                , RowDesc _
                , UniqueIdentifierValue _
                , RemainedTot _
                , AC_Fix_RemainedType_ID _
                , InsertedBy _
                , FDateInsert _
                , FTimeInsert _
                }

            Dim Value() As Object = New Object() { _
                GN_Company_ID_ _
                , RowCode_ _
                , RowName_ _
                , RowDesc_ _
                , UniqueIdentifierValue_ _
                , RemainedTot_ _
                , AC_Fix_RemainedType_ID_ _
                , InsertedBy_ _
                , FDateInsert_ _
                , FTimeInsert_ _
                }


            ' The builder's command replaces the New SqlCommand created above, and that returned
            ' command is the one disposed in Finally.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Column, Value)
            Command_.Connection = Connection_
            ' Setting Transaction_ enlists the insert in the caller's transaction, so commit or
            ' rollback stays with the caller.
            Command_.Transaction = Transaction_


            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Updates the row whose RowID equals RowID_. The company and the inserting user are left
    ''' unchanged, and IsActive can be set here even though Insert_ does not write it.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                         , ByVal RowCode_ As String _
                         , ByVal RowName_ As String _
                         , ByVal AC_Fix_RemainedType_ID_ As Integer _
                         , ByVal RemainedTot_ As decimal _
                         , ByVal RowDesc_ As String _
                         , ByVal IsActive_ As Boolean _
                         ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry SQL expression text behind a marker prefix instead of plain
            ' data, unlike the other entries. As written, RowUpdateVersion + 1 is relative to the
            ' row's stored value, so a stored version of 3 would become 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Uses the same index pairing as Insert_: eleven columns matched with eleven values.
            Dim Column() As Object = New Object() { _
                RowCode _
                , RowName _
                , IsActive _
                , RowDesc _
                , RemainedTot _
                , AC_Fix_RemainedType_ID _
                , UpdatedBy _
                , FDateUpdate _
                , FTimeUpdate _
                , UpdateServerDateTime _
                , RowUpdateVersion _
                }

            Dim Value() As Object = New Object() { _
                RowCode_ _
                , RowName_ _
                , IsActive_ _
                , RowDesc_ _
                , RemainedTot_ _
                , AC_Fix_RemainedType_ID_ _
                , UpdatedBy_ _
                , FDateUpdate_ _
                , FTimeUpdate_ _
                , UpdateServerDateTime_ _
                , RowUpdateVersion_ _
                }

            ' The where text refers to @RowID, so the parameter added below must keep that exact
            ' name; if it is missing, the server raises a SqlException, which is reported through
            ' Msg.ErrSql.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Column, Value, "(RowID = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_


            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' Returns False when RowID_ matches no row.
            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Passes only the RowID column/value pair to the builder; no company column is included,
    ''' unlike the reads.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim Column() As Object = New Object() {RowID}
            Dim Value() As Object = New Object() {RowID_}

            Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Column, Value)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_


            ' Returns False both when nothing was deleted and when a SqlException was reported.
            If Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Reads one row on a fresh connection outside Transaction_, at the default isolation level and
    ''' without the company filter that Select_All applies.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Cn_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command_.Connection = Cn_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = Command_
            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_.Dispose()
            DA_.Dispose()
            ' The row is closed only when it is open, because Open itself may have thrown.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        ' Fill creates a table even when no row matches, so zero tables means the fill never ran,
        ' for example after a reported SqlException. The caller then gets an empty table with no
        ' columns.
        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's bank accounts with the display names of the remaining type and
    ''' of the inserting and updating users. These come from LEFT JOINs, so accounts without a match
    ''' still appear, with Null names.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                               , ByVal Where_ As String _
                               ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try

            Dim CmdTxt_WhereIsActive As String = ""
            ' An IsActive value outside these three cases leaves the filter empty, which gives the
            ' same result as All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : CmdTxt_WhereIsActive = ""
                Case ERP_Common.Enums.IsActive.Active : CmdTxt_WhereIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Dis_Active : CmdTxt_WhereIsActive = "and (A.IsActive=0)"
            End Select

            Dim CmdTxt_Select As String = ""
            CmdTxt_Select &= "SELECT A.*" & vbNewLine

            CmdTxt_Select &= ",RT.RowName AS AC_Fix_RemainedType_ID_N" & vbNewLine

            CmdTxt_Select &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            CmdTxt_Select &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            CmdTxt_Select &= "FROM TR_BankAccount A " & vbNewLine
            CmdTxt_Select &= "LEFT JOIN AC_Fix_RemainedType RT ON A.AC_Fix_RemainedType_ID = RT.RowID" & vbNewLine
            CmdTxt_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            CmdTxt_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' WHERE (1=1) lets each following filter begin with AND, whichever filters are
            ' present.
            CmdTxt_Select &= "WHERE (1=1)" & vbNewLine
            CmdTxt_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            CmdTxt_Select &= CmdTxt_WhereIsActive & vbNewLine
            CmdTxt_Select &= "" & vbNewLine

            Dim CmdTxt_Main As String = ""
            ' READ UNCOMMITTED lets the read run without waiting on locks held by open write
            ' transactions, and it may return rows those transactions have not committed yet.
            CmdTxt_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            CmdTxt_Main &= "SELECT * FROM " & vbNewLine
            ' The inner query is wrapped as Q so that Where_ can filter on derived columns. For
            ' example, Where_ = "AND (AC_Fix_RemainedType_ID_N IS NULL)" keeps accounts with no
            ' matching remaining type. Where_ is appended as SQL text, so it is either empty or
            ' begins with AND.
            CmdTxt_Main &= "(" & CmdTxt_Select & ")Q" & vbNewLine
            CmdTxt_Main &= "WHERE (1=1) " & vbNewLine
            CmdTxt_Main &= Where_ & vbNewLine
            CmdTxt_Main &= "" & vbNewLine

            Cn_.Open()
            Command_.Connection = Cn_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = CmdTxt_Main

            Command_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            DA_.SelectCommand = Command_
            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException

            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has a RowCode equal to RowCode_ or to
    ''' its GetFarsi or GetArabic form. Passing the edited row's RowID excludes that row, so an
    ''' unchanged code does not count against itself; for a new row, pass an ID that no row has.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String _
                                   , ByVal RowID_ As Long _
                                   ) As Boolean

        Dim Result_ As Boolean = False

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim CmdTxt_Main As String = ""
            CmdTxt_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            CmdTxt_Main &= "SELECT COUNT(*) " & vbNewLine
            CmdTxt_Main &= "FROM TR_BankAccount A" & vbNewLine

            CmdTxt_Main &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            CmdTxt_Main &= "AND ((A.RowCode = @RowCode)" & vbNewLine
            CmdTxt_Main &= "OR (A.RowCode = @RowCode_Farsi)" & vbNewLine
            CmdTxt_Main &= "OR (A.RowCode = @RowCode_Arabic))" & vbNewLine
            CmdTxt_Main &= "AND (A.RowID <> @RowID)" & vbNewLine
            CmdTxt_Main &= "" & vbNewLine

            Cn_.Open()
            Command_.Connection = Cn_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = CmdTxt_Main

            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Any count other than 0 gives False; for example, two other rows with the same code
            ' give a count of 2. Result_ also stays False after a reported SqlException, so a
            ' database failure reads as "not unique".
            If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If


        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Performs the same check as IsUnique_RowCode, applied to RowName and its GetFarsi and
    ''' GetArabic forms.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String _
                                   , ByVal RowID_ As Long _
                                   ) As Boolean

        Dim Result_ As Boolean = False

        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim CmdTxt_Main As String = ""
            CmdTxt_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            CmdTxt_Main &= "SELECT COUNT(*) " & vbNewLine
            CmdTxt_Main &= "FROM TR_BankAccount A" & vbNewLine

            CmdTxt_Main &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            CmdTxt_Main &= "AND ((A.RowName = @RowName)" & vbNewLine
            CmdTxt_Main &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            CmdTxt_Main &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            CmdTxt_Main &= "AND (A.RowID <> @RowID)" & vbNewLine
            CmdTxt_Main &= "" & vbNewLine

            Cn_.Open()
            Command_.Connection = Cn_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = CmdTxt_Main

            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If


        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))

        Finally
            Command_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return Result_

    End Function

End Class

End Namespace
