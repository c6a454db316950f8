Imports ERP_Common

Namespace Archive
    ''' <summary>
    ''' Read-only queries for one archive object, for its field values and for its placement
    ''' history. Each query returns a DataTable whose columns carry display captions. Every query is
    ''' limited to the current company in PublicVariables.CurrentCompanyInfo_ and to the ID passed
    ''' in.
    ''' </summary>
    Public Class AR_Print

        ''' <summary>
        ''' Prefix for the ErrRutine value written into PublicVariables.Err_. A recorded error reads
        ''' as this prefix plus the method name, e.g.
        ''' "ERP_DatabaseLayer.Archive.AR_Print.AR_ObjectToArchive".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_Print."

#Region "AR_ObjectToArchive"
        ''' <summary>
        ''' Returns the archive object rows whose RowID equals RowID_ in the current company, with
        ''' lookup IDs resolved to codes and names; Where_ can only narrow this. On failure nothing
        ''' is thrown: the table comes back without captions, often with no columns or rows, and the
        ''' error is left in PublicVariables.Err_, so callers must check there.
        ''' </summary>
        Public Function AR_ObjectToArchive(RowID_ As Int64, Where_ As String) As DataTable
            Dim Dt_ As New DataTable
            Dim Da_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlClient.SqlCommand

            Try
                Dim Str_SQL As String = ""
                ' The aliases chosen here fix the output column names; the _N ones hold names and
                ' the _C one a code. The caption block below and any caller's Where_ refer to
                ' these exact names.
                Str_SQL = Str_SQL & "SELECT A.RowID " & vbCrLf
                Str_SQL = Str_SQL & ",OTAT.RowName AS AR_ObjectToArchiveType_ID_N" & vbCrLf
                Str_SQL = Str_SQL & ",AU.RowName AS AR_ArchiveUnit_ID_N" & vbCrLf
                Str_SQL = Str_SQL & ",PC.FullRowCode AS AR_PlacesChart_ID_C" & vbCrLf
                Str_SQL = Str_SQL & ",PC.FullRowName AS AR_PlacesChart_ID_N" & vbCrLf
                Str_SQL = Str_SQL & ",A.RowCode " & vbCrLf
                Str_SQL = Str_SQL & ",A.RowName" & vbCrLf
                Str_SQL = Str_SQL & ",A.FDate" & vbCrLf
                Str_SQL = Str_SQL & ",A.FTime" & vbCrLf
                Str_SQL = Str_SQL & ",A.IsActive" & vbCrLf
                Str_SQL = Str_SQL & ",A.RowDesc" & vbCrLf
                Str_SQL = Str_SQL & ",U1.RowName AS InsertedBy_N" & vbCrLf
                Str_SQL = Str_SQL & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Str_SQL = Str_SQL & "FROM AR_ObjectToArchive A" & vbCrLf
                ' LEFT JOINs keep the object row when its type, unit, place or user row is
                ' missing; the matching name columns then come back as DBNull.
                Str_SQL = Str_SQL & "LEFT JOIN AR_ObjectToArchiveType OTAT ON A.AR_ObjectToArchiveType_ID = OTAT.RowID" & vbCrLf
                ' The archive unit is reached through the object's type, not the object itself, so
                ' an object with no type also shows no unit.
                Str_SQL = Str_SQL & "LEFT JOIN AR_ArchiveUnit AU ON OTAT.AR_ArchiveUnit_ID = AU.RowID" & vbCrLf
                ' Only the place referenced by AR_ObjectToArchivePlace_ID_Last is shown, reached
                ' through the place record to the places chart; AR_ObjectToArchivePlace lists
                ' every recorded placement.
                Str_SQL = Str_SQL & "LEFT JOIN AR_ObjectToArchivePlace OTAP ON A.AR_ObjectToArchivePlace_ID_Last = OTAP.RowID " & vbCrLf
                Str_SQL = Str_SQL & "LEFT JOIN AR_PlacesChart PC ON OTAP.AR_PlacesChart_ID = PC.RowID" & vbCrLf
                Str_SQL = Str_SQL & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Str_SQL = Str_SQL & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Company and ID go in as parameters; only Where_ is pasted into the text as
                ' given.
                Str_SQL = Str_SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_SQL = Str_SQL & "AND (A.RowID = @RowID)" & vbCrLf
                Str_SQL = Str_SQL & "" & vbCrLf

                Dim Str_FullSQL As String = ""
                ' Sent in the same batch, this setting lets the read proceed without waiting on
                ' other transactions' locks, so it can return rows that are not yet committed; it
                ' stays in effect for this connection's session.
                Str_FullSQL = Str_FullSQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_FullSQL = Str_FullSQL & "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as derived table Q lets Where_ filter on the aliased
                ' output names, e.g. " AND (Q.IsActive = 1)" or " AND (AR_PlacesChart_ID_N LIKE
                ' N'%x%')".
                Str_FullSQL = Str_FullSQL & "(" & Str_SQL & ")Q" & vbCrLf
                ' WHERE (1=1) gives Where_ a clause to join, so Where_ must be empty or start with
                ' AND or OR; an empty string adds no filtering.
                Str_FullSQL = Str_FullSQL & "WHERE (1=1) " & vbCrLf
                Str_FullSQL = Str_FullSQL & Where_ & vbCrLf
                Str_FullSQL = Str_FullSQL & "" & vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_FullSQL
                    With .Parameters
                        ' The company ID is read from shared state at call time, so the result
                        ' depends on which company is current when the call runs.
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With
                Da_.SelectCommand = Cm_
                ' Fill creates the table's columns from the result set, which the caption block
                ' depends on; it leaves the already opened connection open for the Finally block
                ' to close.
                Da_.Fill(Dt_)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchive"
                End With
                Return Dt_
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchive"
                End With
                Return Dt_
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' Reached only when Fill succeeded. Each name must match an alias in Str_SQL exactly:
            ' Columns.Item returns Nothing for an unknown name, and setting Caption on it throws
            ' outside the Try. Renaming a column in the SELECT therefore needs the same change
            ' here.
            With Dt_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("AR_ObjectToArchiveType_ID_N").Caption = "نوع شیء بایگانی"
                .Item("AR_ArchiveUnit_ID_N").Caption = "واحد بایگانی"
                .Item("AR_PlacesChart_ID_C").Caption = "کد محل بایگانی"
                .Item("AR_PlacesChart_ID_N").Caption = "نام محل بایگانی"
                .Item("RowCode").Caption = "شناسه بایگانی"
                .Item("RowName").Caption = "نام بایگانی"
                .Item("FDate").Caption = "تاریخ"
                .Item("FTime").Caption = "زمان"
                .Item("IsActive").Caption = "فعال"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With
            Return Dt_
        End Function
#End Region

#Region "AR_ObjectToArchiveD"
        ''' <summary>
        ''' Returns the field-value rows of one archive object in the current company. Each row
        ''' pairs a column name defined for the object's type with its stored FieldValue. Where_,
        ''' error handling and captions behave as in AR_ObjectToArchive.
        ''' </summary>
        Public Function AR_ObjectToArchiveD(AR_ObjectToArchive_ID_ As Int64, Where_ As String) As DataTable
            Dim Dt_ As New DataTable
            Dim Da_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlClient.SqlCommand

            Try
                Dim Str_SQL As String = ""
                Str_SQL = Str_SQL & "SELECT A.RowID " & vbCrLf
                Str_SQL = Str_SQL & ",OTATC.RowName AS AR_ObjectToArchiveTypeColumns_ID_N" & vbCrLf
                Str_SQL = Str_SQL & ",A.FieldValue" & vbCrLf
                Str_SQL = Str_SQL & ",A.RowDesc" & vbCrLf
                Str_SQL = Str_SQL & "FROM AR_ObjectToArchiveD A" & vbCrLf
                ' LEFT JOIN keeps a value even when its column definition row is missing; the
                ' field name then comes back as DBNull.
                Str_SQL = Str_SQL & "LEFT JOIN AR_ObjectToArchiveTypeColumns OTATC ON A.AR_ObjectToArchiveTypeColumns_ID = OTATC.RowID" & vbCrLf
                Str_SQL = Str_SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_SQL = Str_SQL & "AND (A.AR_ObjectToArchive_ID = @AR_ObjectToArchive_ID)" & vbCrLf
                Str_SQL = Str_SQL & "" & vbCrLf

                Dim Str_FullSQL As String = ""
                Str_FullSQL = Str_FullSQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_FullSQL = Str_FullSQL & "SELECT * FROM " & vbCrLf
                ' Same wrapping as above, so Where_ can filter on FieldValue or
                ' AR_ObjectToArchiveTypeColumns_ID_N through Q.
                Str_FullSQL = Str_FullSQL & "(" & Str_SQL & ")Q" & vbCrLf
                Str_FullSQL = Str_FullSQL & "WHERE (1=1) " & vbCrLf
                Str_FullSQL = Str_FullSQL & Where_ & vbCrLf
                Str_FullSQL = Str_FullSQL & "" & vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_FullSQL
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AR_ObjectToArchive_ID", AR_ObjectToArchive_ID_)
                    End With
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchiveD"
                End With
                Return Dt_
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchiveD"
                End With
                Return Dt_
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            With Dt_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                ' These four names must match the inner SELECT's aliases, for the same reason as
                ' in AR_ObjectToArchive.
                .Item("AR_ObjectToArchiveTypeColumns_ID_N").Caption = "نام فیلد"
                .Item("FieldValue").Caption = "مقدار"
                .Item("RowDesc").Caption = "توضیحات"
            End With
            Return Dt_
        End Function
#End Region

#Region "AR_ObjectToArchivePlace"
        ''' <summary>
        ''' Returns every placement record of one archive object in the current company, each
        ''' resolved to the places chart's full code and name, with the inserting and updating
        ''' users. No ORDER BY is set here, so row order is left to the server.
        ''' </summary>
        Public Function AR_ObjectToArchivePlace(AR_ObjectToArchive_ID_ As Int64, Where_ As String) As DataTable
            Dim Dt_ As New DataTable
            Dim Da_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlClient.SqlCommand

            Try
                Dim Str_SQL As String = ""
                Str_SQL = Str_SQL & "SELECT A.RowID " & vbCrLf
                Str_SQL = Str_SQL & ",PC.FullRowCode AS AR_PlacesChart_ID_C" & vbCrLf
                Str_SQL = Str_SQL & ",PC.FullRowName AS AR_PlacesChart_ID_N" & vbCrLf
                Str_SQL = Str_SQL & ",A.FDate" & vbCrLf
                Str_SQL = Str_SQL & ",A.FTime" & vbCrLf
                Str_SQL = Str_SQL & ",A.RowDesc" & vbCrLf
                Str_SQL = Str_SQL & ",U1.RowName AS InsertedBy_N" & vbCrLf
                Str_SQL = Str_SQL & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Str_SQL = Str_SQL & "FROM AR_ObjectToArchivePlace A" & vbCrLf
                ' The chart is joined straight from each placement row, unlike AR_ObjectToArchive,
                ' which goes through the last-place ID.
                Str_SQL = Str_SQL & "LEFT JOIN AR_PlacesChart PC ON A.AR_PlacesChart_ID = PC.RowID" & vbCrLf
                Str_SQL = Str_SQL & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Str_SQL = Str_SQL & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Str_SQL = Str_SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_SQL = Str_SQL & "AND (A.AR_ObjectToArchive_ID = @AR_ObjectToArchive_ID)" & vbCrLf
                Str_SQL = Str_SQL & "" & vbCrLf

                Dim Str_FullSQL As String = ""
                Str_FullSQL = Str_FullSQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_FullSQL = Str_FullSQL & "SELECT * FROM " & vbCrLf
                Str_FullSQL = Str_FullSQL & "(" & Str_SQL & ")Q" & vbCrLf
                Str_FullSQL = Str_FullSQL & "WHERE (1=1) " & vbCrLf
                ' Where_ is appended after WHERE (1=1) here too and may refer to Q's columns such
                ' as FDate or InsertedBy_N.
                Str_FullSQL = Str_FullSQL & Where_ & vbCrLf
                Str_FullSQL = Str_FullSQL & "" & vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_FullSQL
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AR_ObjectToArchive_ID", AR_ObjectToArchive_ID_)
                    End With
                End With
                Da_.SelectCommand = Cm_
                ' On success the table holds one row per placement, or none when the object has no
                ' placements or belongs to another company.
                Da_.Fill(Dt_)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchivePlace"
                End With
                Return Dt_
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "AR_ObjectToArchivePlace"
                End With
                Return Dt_
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' The captions for the two chart columns differ from those set in AR_ObjectToArchive,
            ' but the aliases must still match this method's SELECT exactly.
            With Dt_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("AR_PlacesChart_ID_C").Caption = "کد جانمایی"
                .Item("AR_PlacesChart_ID_N").Caption = "نام جانمایی"
                .Item("FDate").Caption = "تاریخ"
                .Item("FTime").Caption = "زمان"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With
            Return Dt_
        End Function
#End Region

    End Class
End Namespace
