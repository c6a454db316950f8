Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Namespace QuabeRen
''' <summary>
''' Wraps the IN_Article table with insert, update, delete and read methods, built as Fields/Values
''' arrays that WelmeviaSQL.SQL_Builder turns into SqlCommands, plus hand-written SELECT text for
''' the list and lock queries. Write methods run on the Connection and Transaction held by the
''' instance, so several of them can join one caller-owned transaction, while the Select and Get
''' methods each open and close their own connection from PublicVariables.CnString. Company, user
''' and Farsi date/time stamps come from PublicVariables and library helpers rather than from
''' parameters. Write methods report failure by returning False and filling PublicVariables.Err_,
''' whereas Select_By_RowID and Select_All record the error and rethrow it. CanEdit and CanDelete
''' combine Select_By_RowID and Get_IsLocked into a single yes/no check with a user message.
''' </summary>
Public Class IN_Article
    ''' <summary>
    ''' Prefix joined with the method name into Err_.ErrRutine, so an error record names the routine
    ''' that failed, for example the prefix followed by "Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.IN_Article."
    Public Const TableName_ As String = "IN_Article"

    ''' <summary>
    ''' Each constant is both the column name handed to SQL_Builder and, after an "@" prefix, the
    ''' parameter name, so renaming a column here changes both at once.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const IN_Fix_ArticleType_ID As String = "IN_Fix_ArticleType_ID"
    Public Const IN_Publication_ID As String = "IN_Publication_ID"
    Public Const IN_PublicationPeriod_ID As String = "IN_PublicationPeriod_ID"
    Public Const IN_Keyword_ID_1 As String = "IN_Keyword_ID_1"
    Public Const IN_Keyword_ID_2 As String = "IN_Keyword_ID_2"
    Public Const IN_Keyword_ID_3 As String = "IN_Keyword_ID_3"
    Public Const IN_Keyword_ID_4 As String = "IN_Keyword_ID_4"
    Public Const IN_Keyword_ID_5 As String = "IN_Keyword_ID_5"
    Public Const IN_Keyword_ID_6 As String = "IN_Keyword_ID_6"
    Public Const IN_Keyword_ID_7 As String = "IN_Keyword_ID_7"
    Public Const IN_Keyword_ID_8 As String = "IN_Keyword_ID_8"
    Public Const IN_Keyword_ID_9 As String = "IN_Keyword_ID_9"
    Public Const IN_Keyword_ID_10 As String = "IN_Keyword_ID_10"
    Public Const Title As String = "Title"
    Public Const Author As String = "Author"
    Public Const Translator As String = "Translator"
    Public Const PublicationNo As String = "PublicationNo"
    Public Const PublishDesc As String = "PublishDesc"
    Public Const PageNo As String = "PageNo"
    Public Const AuthorDocumentary As String = "AuthorDocumentary"
    Public Const Content As String = "Content"
    Public Const PublishYear As String = "PublishYear"
    Public Const PublishYear2 As String = "PublishYear2"
    Public Const IsLocked As String = "IsLocked"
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
    ''' Set by the first constructor or the properties; every write method assigns these to its
    ''' command, so they must be set, with a transaction that belongs to that connection, before
    ''' Insert_, Update_ or Delete_ is called.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property


    ''' <summary>
    ''' Binds the instance to an existing connection and transaction so that its writes commit or
    ''' roll back together with the caller's other work.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; only the Select, Get_IsLocked and Can
    ''' methods work without setting them first, since those open their own connection.
    ''' </summary>
    Sub New()

    End Sub

#Region "Insert"

    ''' <summary>
    ''' Inserts one article row and returns True when at least one row was affected; on any
    ''' exception it returns False and leaves the details in PublicVariables.Err_ instead of
    ''' throwing.
    ''' </summary>
    Public Function Insert_(ByVal IN_Publication_ID_ As Object _
                            , ByVal IN_Fix_ArticleType_ID_ As Object _
                            , ByVal IN_PublicationPeriod_ID_ As Object _
                            , ByVal IN_Keyword_ID_1_ As Object _
                            , ByVal IN_Keyword_ID_2_ As Object _
                            , ByVal IN_Keyword_ID_3_ As Object _
                            , ByVal IN_Keyword_ID_4_ As Object _
                            , ByVal IN_Keyword_ID_5_ As Object _
                            , ByVal IN_Keyword_ID_6_ As Object _
                            , ByVal IN_Keyword_ID_7_ As Object _
                            , ByVal IN_Keyword_ID_8_ As Object _
                            , ByVal IN_Keyword_ID_9_ As Object _
                            , ByVal IN_Keyword_ID_10_ As Object _
                            , ByVal Title_ As String _
                            , ByVal Author_ As String _
                            , ByVal Translator_ As String _
                            , ByVal PublicationNo_ As String _
                            , ByVal PublishDesc_ As String _
                            , ByVal PageNo_ As String _
                            , ByVal AuthorDocumentary_ As String _
                            , ByVal Content_ As String _
                            , ByVal PublishYear_ As String _
                            , ByVal PublishYear2_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        ' Starts False so that every exception path and a zero-row result both report failure.
        Dim Return_Value As Boolean = False
        Dim SQLC As New SqlCommand

        Try


            ' -1 is the caller's marker for "no reference"; it is replaced with DBNull so the
            ' foreign-key column is stored as SQL NULL rather than as -1.
            If IN_Publication_ID_ = -1 Then IN_Publication_ID_ = DBNull.Value
            If IN_Fix_ArticleType_ID_ = -1 Then IN_Fix_ArticleType_ID_ = DBNull.Value
            If IN_PublicationPeriod_ID_ = -1 Then IN_PublicationPeriod_ID_ = DBNull.Value
            If IN_Keyword_ID_1_ = -1 Then IN_Keyword_ID_1_ = DBNull.Value
            If IN_Keyword_ID_2_ = -1 Then IN_Keyword_ID_2_ = DBNull.Value
            If IN_Keyword_ID_3_ = -1 Then IN_Keyword_ID_3_ = DBNull.Value
            If IN_Keyword_ID_4_ = -1 Then IN_Keyword_ID_4_ = DBNull.Value
            If IN_Keyword_ID_5_ = -1 Then IN_Keyword_ID_5_ = DBNull.Value
            If IN_Keyword_ID_6_ = -1 Then IN_Keyword_ID_6_ = DBNull.Value
            If IN_Keyword_ID_7_ = -1 Then IN_Keyword_ID_7_ = DBNull.Value
            If IN_Keyword_ID_8_ = -1 Then IN_Keyword_ID_8_ = DBNull.Value
            If IN_Keyword_ID_9_ = -1 Then IN_Keyword_ID_9_ = DBNull.Value
            If IN_Keyword_ID_10_ = -1 Then IN_Keyword_ID_10_ = DBNull.Value

            ' Company and inserting user are taken from the current session, so a caller cannot
            ' insert a row for another company through this method.
            Dim CompanyRowID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim UserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are stored as formatted strings from the library helpers, separate
            ' from any server-side datetime column.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime


            ' Fields and Values are paired by index, so both arrays must keep the same length (29
            ' here) and order; the parameter list orders Publication before article type, but the
            ' arrays put type first, and only the arrays decide the pairing.
            Dim Fields() As Object = {GN_Company_ID _
                                      , IN_Fix_ArticleType_ID _
                                      , IN_Publication_ID _
                                      , IN_PublicationPeriod_ID _
                                      , IN_Keyword_ID_1 _
                                      , IN_Keyword_ID_2 _
                                      , IN_Keyword_ID_3 _
                                      , IN_Keyword_ID_4 _
                                      , IN_Keyword_ID_5 _
                                      , IN_Keyword_ID_6 _
                                      , IN_Keyword_ID_7 _
                                      , IN_Keyword_ID_8 _
                                      , IN_Keyword_ID_9 _
                                      , IN_Keyword_ID_10 _
                                      , Title _
                                      , Author _
                                      , Translator _
                                      , PublicationNo _
                                      , PublishDesc _
                                      , PageNo _
                                      , AuthorDocumentary _
                                      , RowDesc _
                                      , Content _
                                      , PublishYear _
                                      , PublishYear2 _
                                      , InsertedBy _
                                      , FDateInsert _
                                      , FTimeInsert _
                                      , UniqueIdentifierValue _
                                      }

            ' IsActive, IsLocked and RowUpdateVersion are not part of this list, so an insert
            ' never writes them.
            Dim Values() As Object = {CompanyRowID_ _
                                      , IN_Fix_ArticleType_ID_ _
                                      , IN_Publication_ID_ _
                                      , IN_PublicationPeriod_ID_ _
                                      , IN_Keyword_ID_1_ _
                                      , IN_Keyword_ID_2_ _
                                      , IN_Keyword_ID_3_ _
                                      , IN_Keyword_ID_4_ _
                                      , IN_Keyword_ID_5_ _
                                      , IN_Keyword_ID_6_ _
                                      , IN_Keyword_ID_7_ _
                                      , IN_Keyword_ID_8_ _
                                      , IN_Keyword_ID_9_ _
                                      , IN_Keyword_ID_10_ _
                                      , Title_ _
                                      , Author_ _
                                      , Translator_ _
                                      , PublicationNo_ _
                                      , PublishDesc_ _
                                      , PageNo_ _
                                      , AuthorDocumentary_ _
                                      , RowDesc_ _
                                      , Content_ _
                                      , PublishYear_ _
                                      , PublishYear2_ _
                                      , UserRowID_ _
                                      , FDateInsert_ _
                                      , FTimeInsert_ _
                                      , UniqueIdentifierValue_ _
                                      }
            ' The builder returns a new command that replaces the one created at declaration;
            ' Finally disposes whichever command SQLC holds at that point.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
            ' Connection and transaction are attached after building, so the builder itself needs
            ' neither.
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected row count, so True means the row was actually
            ' written.
            If SQLC.ExecuteNonQuery() > 0 Then
                Return_Value = True
            End If

        Catch sqlExc As SqlException
            ' A SqlException stores the provider message, and ErrNumber combines the VB Err number
            ' and the SqlException ErrorCode as "number/code".
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            ' Any other exception is recorded through the VB Err object; the method still returns
            ' False.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and on failure alike, so the command is released even after an error
            ' is swallowed.
            SQLC.Dispose()
        End Try
        Return Return_Value
    End Function


#End Region


#Region "Update"


    ''' <summary>
    ''' Rewrites every editable column of the row whose RowID is RowID_, except Content and
    ''' UniqueIdentifierValue, and also sets IsActive; returns True only when the row was found and
    ''' updated, and returns False without an Err_ entry when no row matches.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                             , ByVal IN_Publication_ID_ As Object _
                             , ByVal IN_Fix_ArticleType_ID_ As Object _
                             , ByVal IN_PublicationPeriod_ID_ As Object _
                             , ByVal IN_Keyword_ID_1_ As Object _
                             , ByVal IN_Keyword_ID_2_ As Object _
                             , ByVal IN_Keyword_ID_3_ As Object _
                             , ByVal IN_Keyword_ID_4_ As Object _
                             , ByVal IN_Keyword_ID_5_ As Object _
                             , ByVal IN_Keyword_ID_6_ As Object _
                             , ByVal IN_Keyword_ID_7_ As Object _
                             , ByVal IN_Keyword_ID_8_ As Object _
                             , ByVal IN_Keyword_ID_9_ As Object _
                             , ByVal IN_Keyword_ID_10_ As Object _
                             , ByVal Title_ As String _
                             , ByVal Author_ As String _
                             , ByVal Translator_ As String _
                             , ByVal PublicationNo_ As String _
                             , ByVal PublishDesc_ As String _
                             , ByVal PageNo_ As String _
                             , ByVal AuthorDocumentary_ As String _
                             , ByVal PublishYear_ As String _
                             , ByVal PublishYear2_ As String _
                             , ByVal RowDesc_ As String _
                             , ByVal IsActive_ As Boolean _
                             ) As Boolean


        Dim Return_Value As Boolean = False
        Dim SQLC As New SqlCommand
        Try


            ' Same -1 to DBNull conversion as Insert_, so an update can clear a reference back to
            ' NULL.
            If IN_Publication_ID_ = -1 Then IN_Publication_ID_ = DBNull.Value
            If IN_Fix_ArticleType_ID_ = -1 Then IN_Fix_ArticleType_ID_ = DBNull.Value
            If IN_PublicationPeriod_ID_ = -1 Then IN_PublicationPeriod_ID_ = DBNull.Value
            If IN_Keyword_ID_1_ = -1 Then IN_Keyword_ID_1_ = DBNull.Value
            If IN_Keyword_ID_2_ = -1 Then IN_Keyword_ID_2_ = DBNull.Value
            If IN_Keyword_ID_3_ = -1 Then IN_Keyword_ID_3_ = DBNull.Value
            If IN_Keyword_ID_4_ = -1 Then IN_Keyword_ID_4_ = DBNull.Value
            If IN_Keyword_ID_5_ = -1 Then IN_Keyword_ID_5_ = DBNull.Value
            If IN_Keyword_ID_6_ = -1 Then IN_Keyword_ID_6_ = DBNull.Value
            If IN_Keyword_ID_7_ = -1 Then IN_Keyword_ID_7_ = DBNull.Value
            If IN_Keyword_ID_8_ = -1 Then IN_Keyword_ID_8_ = DBNull.Value
            If IN_Keyword_ID_9_ = -1 Then IN_Keyword_ID_9_ = DBNull.Value
            If IN_Keyword_ID_10_ = -1 Then IN_Keyword_ID_10_ = DBNull.Value


            Dim UserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' The value carries the <<Sql_Keyword>> marker followed by SQL text instead of a
            ' literal, so it is handed to Build_Update_Command as an expression: the server clock
            ' here, and the column's own value plus one below.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Each update raises RowUpdateVersion by one relative to its stored value, for example
            ' from 4 to 5, regardless of what the client last read.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Paired by index with Values below; the last four entries are the audit columns that
            ' each update method in this class also writes.
            Dim Fields() As Object = {IsActive _
                                      , IN_Fix_ArticleType_ID _
                                      , IN_Publication_ID _
                                      , IN_PublicationPeriod_ID _
                                      , IN_Keyword_ID_1 _
                                      , IN_Keyword_ID_2 _
                                      , IN_Keyword_ID_3 _
                                      , IN_Keyword_ID_4 _
                                      , IN_Keyword_ID_5 _
                                      , IN_Keyword_ID_6 _
                                      , IN_Keyword_ID_7 _
                                      , IN_Keyword_ID_8 _
                                      , IN_Keyword_ID_9 _
                                      , IN_Keyword_ID_10 _
                                      , Title _
                                      , Author _
                                      , Translator _
                                      , PublicationNo _
                                      , PublishDesc _
                                      , PageNo _
                                      , AuthorDocumentary _
                                      , PublishYear _
                                      , PublishYear2 _
                                      , RowDesc _
                                      , UpdatedBy _
                                      , FDateUpdate _
                                      , FTimeUpdate _
                                      , UpdateServerDateTime _
                                      , RowUpdateVersion _
                                      }

            Dim Values() As Object = {IsActive_ _
                                      , IN_Fix_ArticleType_ID_ _
                                      , IN_Publication_ID_ _
                                      , IN_PublicationPeriod_ID_ _
                                      , IN_Keyword_ID_1_ _
                                      , IN_Keyword_ID_2_ _
                                      , IN_Keyword_ID_3_ _
                                      , IN_Keyword_ID_4_ _
                                      , IN_Keyword_ID_5_ _
                                      , IN_Keyword_ID_6_ _
                                      , IN_Keyword_ID_7_ _
                                      , IN_Keyword_ID_8_ _
                                      , IN_Keyword_ID_9_ _
                                      , IN_Keyword_ID_10_ _
                                      , Title_ _
                                      , Author_ _
                                      , Translator_ _
                                      , PublicationNo_ _
                                      , PublishDesc_ _
                                      , PageNo_ _
                                      , AuthorDocumentary_ _
                                      , PublishYear_ _
                                      , PublishYear2_ _
                                      , RowDesc_ _
                                      , UserRowID_ _
                                      , FDateUpdate_ _
                                      , FTimeUpdate_ _
                                      , UpdateServerDateTime_ _
                                      , RowUpdateVersion_ _
                                      }

            ' The WHERE text uses the @RowID placeholder, which is filled after building rather
            ' than through the Fields/Values pairs.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            ' "@" & RowID yields "@RowID", matching the placeholder in the WHERE text; RowID 125
            ' updates only the row with RowID = 125.
            SQLC.Parameters.AddWithValue("@" & RowID, RowID_)

            ' Zero affected rows, for example a RowID that was deleted meanwhile, gives False with
            ' Err_ left untouched.
            If SQLC.ExecuteNonQuery() > 0 Then
                Return_Value = True
            End If
        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SQLC.Dispose()
        End Try
        Return Return_Value
    End Function

    ''' <summary>
    ''' Writes only Content plus the audit columns, so the article text can change without resending
    ''' the other fields Update_ would overwrite.
    ''' </summary>
    Public Function Update_Content(ByVal RowID_ As Int64 _
                         , ByVal Content_ As String _
                         ) As Boolean


        Dim Return_Value As Boolean = False
        Dim SQLC As New SqlCommand
        Try

            Dim UserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' Content is the single data column here; the rest is the same audit stamp as in
            ' Update_.
            Dim Fields() As Object = {Content _
                                      , UpdatedBy _
                                      , FDateUpdate _
                                      , FTimeUpdate _
                                      , UpdateServerDateTime _
                                      , RowUpdateVersion _
                                      }

            Dim Values() As Object = {Content_ _
                                      , UserRowID_ _
                                      , FDateUpdate_ _
                                      , FTimeUpdate_ _
                                      , UpdateServerDateTime_ _
                                      , RowUpdateVersion_ _
                                      }

            ' Same RowID-only filter as Update_, so at most the one row with that key is changed.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            SQLC.Parameters.AddWithValue("@" & RowID, RowID_)

            If SQLC.ExecuteNonQuery() > 0 Then
                Return_Value = True
            End If
        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_Content"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_Content"
            End With
        Finally
            SQLC.Dispose()
        End Try
        Return Return_Value
    End Function

    ''' <summary>
    ''' Sets or clears IsLocked on one row; Get_IsLocked reads this column, and CanEdit and
    ''' CanDelete refuse a row while it is True.
    ''' </summary>
    Public Function Update_IsLocked(ByVal RowID_ As Int64 _
                         , ByVal IsLocked_ As Boolean _
                         ) As Boolean


        Dim Return_Value As Boolean = False
        Dim SQLC As New SqlCommand
        Try

            Dim UserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' IsLocked plus the audit stamp, so locking also advances RowUpdateVersion and
            ' UpdatedBy.
            Dim Fields() As Object = {IsLocked _
                                      , UpdatedBy _
                                      , FDateUpdate _
                                      , FTimeUpdate _
                                      , UpdateServerDateTime _
                                      , RowUpdateVersion _
                                      }

            Dim Values() As Object = {IsLocked_ _
                                      , UserRowID_ _
                                      , FDateUpdate_ _
                                      , FTimeUpdate_ _
                                      , UpdateServerDateTime_ _
                                      , RowUpdateVersion_ _
                                      }

            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            SQLC.Parameters.AddWithValue("@" & RowID, RowID_)

            If SQLC.ExecuteNonQuery() > 0 Then
                Return_Value = True
            End If
        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsLocked"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsLocked"
            End With
        Finally
            SQLC.Dispose()
        End Try
        Return Return_Value
    End Function

#End Region

    ''' <summary>
    ''' Deletes by RowID on the instance's connection and transaction; True means a row was removed,
    ''' and a missing RowID gives False with no Err_ entry.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Return_Value As Boolean = False
        Dim SQLC As New SqlCommand
        Try
            ' A single field/value pair, so the delete condition is on RowID alone.
            Dim Fields() As Object = {RowID}
            Dim Values() As Object = {RowID_}

            ' Only the table name and the key pair reach the builder; what is removed is bounded
            ' by that RowID match.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_

            ' Affected-row count greater than zero is the only success signal, as in the insert
            ' and update methods.
            If SQLC.ExecuteNonQuery() > 0 Then
                Return_Value = True
            End If
        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SQLC.Dispose()
        End Try
        Return Return_Value
    End Function

    ''' <summary>
    ''' Returns all columns of the row with that RowID, or a table with no rows when none exists;
    ''' CanEdit and CanDelete rely on that zero-row case.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DT As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        ' Opens its own connection from CnString and never uses Connection_ or Transaction_, so
        ' the read runs outside any transaction held by the instance.
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlClient.SqlCommand
        Try
            Cn.Open()

            ' The condition text "RowID = @RowID" is built from the constant and matched by the
            ' parameter added below.
            SQLC = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            SQLC.Connection = Cn
            SQLC.Parameters.AddWithValue("@" & RowID, RowID_)

            Adapter.SelectCommand = SQLC
            Adapter.Fill(DT)

        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, the error is recorded and then rethrown, so callers such
            ' as CanEdit see the exception.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            ' The connection is closed only if Open succeeded, which covers a failure inside
            ' Cn.Open itself.
            SQLC.Dispose()
            Adapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Fill creates the result table inside the DataSet, so Tables(0) holds the row or an empty
        ' table with the same columns.
        Return DT.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's articles with lookup names, filtered first by TableWhere_ inside
    ''' the query and then by Where_ on its result; both are appended as SQL text and must begin
    ''' with a connector such as "AND", because each follows a "WHERE (1=1)" clause.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal TableWhere_ As String, ByVal Where_ As String) As DataTable
        Dim DT As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlClient.SqlCommand
        Try
            Dim StrActive_ As String = ""
            ' Any leaves the filter empty; True or False add an IsActive test on alias A, and any
            ' other enum value also leaves it empty.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.Any : StrActive_ = ""
                Case ERP_Common.Enums.IsActive.True : StrActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False : StrActive_ = "and (A.IsActive=0)"
            End Select


            ' Inner query: the article row plus joined codes and names, all LEFT JOINs so an
            ' article with a NULL or dangling reference still appears with NULL names.
            Dim Sql1_ As String = ""
            Sql1_ &= "SELECT A.*" & vbNewLine
            Sql1_ &= ",P.RowCode AS IN_Publication_ID_C" & vbNewLine
            Sql1_ &= ",P.RowName AS IN_Publication_ID_N" & vbNewLine
            Sql1_ &= ",K1.RowName AS IN_Keyword_ID_1_N" & vbNewLine
            Sql1_ &= ",K2.RowName AS IN_Keyword_ID_2_N" & vbNewLine
            Sql1_ &= ",K3.RowName AS IN_Keyword_ID_3_N" & vbNewLine
            Sql1_ &= ",K4.RowName AS IN_Keyword_ID_4_N" & vbNewLine
            Sql1_ &= ",K5.RowName AS IN_Keyword_ID_5_N" & vbNewLine
            Sql1_ &= ",K6.RowName AS IN_Keyword_ID_6_N" & vbNewLine
            Sql1_ &= ",K7.RowName AS IN_Keyword_ID_7_N" & vbNewLine
            Sql1_ &= ",K8.RowName AS IN_Keyword_ID_8_N" & vbNewLine
            Sql1_ &= ",K9.RowName AS IN_Keyword_ID_9_N" & vbNewLine
            Sql1_ &= ",K10.RowName AS IN_Keyword_ID_10_N" & vbNewLine
            ' Correlated subquery that counts GN_Appendix rows of the same company whose
            ' DocumentID is this article's RowID, limited to a single appendix type; articles
            ' without appendices get 0.
            Sql1_ &= ",Count_Appendix = (SELECT COUNT(AX.RowID) FROM GN_Appendix AX WHERE (AX.GN_Company_ID = @GN_Company_ID) AND (AX.GN_Fix_AppendixType_ID = 20) AND (AX.DocumentID = A.RowID))" & vbNewLine
            Sql1_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Sql1_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Sql1_ &= "FROM IN_Article A " & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Publication P ON A.IN_Publication_ID = P.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K1 ON A.IN_Keyword_ID_1 = K1.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K2 ON A.IN_Keyword_ID_2 = K2.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K3 ON A.IN_Keyword_ID_3 = K3.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K4 ON A.IN_Keyword_ID_4 = K4.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K5 ON A.IN_Keyword_ID_5 = K5.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K6 ON A.IN_Keyword_ID_6 = K6.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K7 ON A.IN_Keyword_ID_7 = K7.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K8 ON A.IN_Keyword_ID_8 = K8.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K9 ON A.IN_Keyword_ID_9 = K9.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN IN_Keyword K10 ON A.IN_Keyword_ID_10 = K10.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' "(1=1)" lets every later filter be appended as "AND ..." without checking whether it
            ' is the first condition.
            Sql1_ &= "WHERE (1=1)" & vbNewLine
            Sql1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql1_ &= StrActive_ & vbNewLine
            ' TableWhere_ is applied inside the inner query, so it can refer to the table aliases
            ' A, P, K1 to K10, U1 and U2.
            Sql1_ &= TableWhere_ & vbNewLine


            ' Wrapping the inner query as derived table Q lets Where_ filter on computed columns
            ' such as Count_Appendix or IN_Keyword_ID_1_N, for example "AND (Count_Appendix > 0)".
            Dim SqlFinal_ As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on rows locked by other
            ' transactions, at the cost of possibly returning uncommitted values.
            SqlFinal_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlFinal_ &= "SELECT * FROM " & vbNewLine
            SqlFinal_ &= "(" & Sql1_ & ")Q" & vbNewLine
            SqlFinal_ &= "WHERE (1=1) " & vbNewLine
            ' Where_ sees only the columns of Q, not the table aliases used inside it.
            SqlFinal_ &= Where_ & vbNewLine
            SqlFinal_ &= "" & vbNewLine

            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = SqlFinal_
            ' One parameter serves both uses of @GN_Company_ID, the outer company filter and the
            ' appendix-count subquery.
            SQLC.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Adapter.SelectCommand = SQLC
            Adapter.Fill(DT)

        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SQLC.Dispose()
            Adapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' The first table of the DataSet holds the result, which is empty when no article matches.
        Return DT.Tables(0)
    End Function


    ''' <summary>
    ''' Reads IsLocked for one row on its own connection; on any exception it records the error and
    ''' returns True, so callers then treat the row as locked and refuse edits or deletes.
    ''' </summary>
    Public Function Get_IsLocked(ByVal RowID_ As Int64) As Boolean
        Dim Return_Value As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlClient.SqlCommand
        Try
            Dim SqlQuery_ As String = ""
            ' Same dirty-read isolation as Select_All, so a lock set inside an uncommitted
            ' transaction is already visible here.
            SqlQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlQuery_ &= "SELECT A.IsLocked" & vbNewLine
            SqlQuery_ &= "FROM IN_Article A" & vbNewLine
            SqlQuery_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlQuery_ &= "" & vbNewLine

            Cn.Open()
            SQLC.Connection = Cn
            ' CommandTimeout is in seconds, so this query may wait up to 2000 seconds before
            ' failing.
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = SqlQuery_
            SQLC.Parameters.AddWithValue("@" & RowID, RowID_)

            ' ExecuteScalar gives the IsLocked value of the first row, or Nothing when no row
            ' matches; GetBooleanValue converts it with False as its default.
            Return_Value = Validating.GetBooleanValue(SQLC.ExecuteScalar, False)
        Catch sqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IsLocked"
            End With
            ' A database error yields True, so CanEdit and CanDelete block the action rather than
            ' allow it on an unknown lock state.
            Return_Value = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IsLocked"
            End With
            Return_Value = True
        Finally
            ' The command is released by dropping the reference instead of Dispose, and only an
            ' opened connection is closed.
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Return_Value
    End Function
    ''' <summary>
    ''' Returns True only when the row exists and is not locked; otherwise it puts a user message in
    ''' Err_ and shows it when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Return_Value As Boolean = False

        ' Clearing first ensures any message shown comes from this check and not from an earlier
        ' call.
        PublicVariables.Err_.ClearErr()
        ' Existence is tested before the lock, so a missing row reports the not-found message and
        ' Get_IsLocked is never called; an exception from Select_By_RowID propagates out of
        ' CanEdit.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' Persian user message saying the selected record was not found in the database and
            ' cannot be edited.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Get_IsLocked(RowID_) Then
            ' Persian message saying the record is locked and cannot be edited; it also replaces
            ' the description Get_IsLocked stored when its query failed.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده قفل شده است، امکان ویرایش وجود ندارد"
        Else
            Return_Value = True
        End If
        ' The message box appears only for a refusal and only when asked, so silent callers can
        ' read Err_.ErrDesc instead.
        If Return_Value = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return Return_Value
    End Function
    ''' <summary>
    ''' Same existence-then-lock test as CanEdit, with messages about deletion instead of editing.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Return_Value As Boolean = False

        PublicVariables.Err_.ClearErr()
        ' A RowID with no row stops here with the not-found message, before any lock query runs.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Get_IsLocked(RowID_) Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده قفل شده است، امکان حذف وجود ندارد"
        Else
            Return_Value = True
        End If
        ' As in CanEdit, a True result never shows a message, and a False result shows one only
        ' when IsShowErrMsg_ is True.
        If Return_Value = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return Return_Value
    End Function

End Class
End Namespace
