Imports System.Data.SqlClient
Imports Xunit

' stubs/SqlServer: the SQL Server stand-in (started by .ci/run on SQLSTANDIN_PORT) through plain SqlClient calls.
Public Class SqlServerStandInTests

    ''' <summary>
    ''' The server's port comes from SQLSTANDIN_PORT and falls back to 14330 when the variable is
    ''' unset.
    ''' </summary>
    Private Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")
    Private Shared ReadOnly CnString As String = "Data Source=127.0.0.1," & Port & ";Initial Catalog=ERPDB;User ID=sa;Password=x;"

    ' A table of its own for each test: RowID identity, a unique name, a price, a flag, a default date.
    Private Shared Function NewTable(ByVal cn As SqlConnection) As String
        ' Ten hex characters of a new GUID make the table name unique, and so also the key, unique
        ' and default constraint names built from it, so tests sharing the database do not clash.
        Dim name As String = "SI_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The IF guard creates the table only when no user table of that name exists. The batch
        ' therefore also checks that the server accepts IF, BEGIN/END and OBJECT_ID in one
        ' command.
        Dim sql As String = "IF (SELECT COUNT(*) FROM SYSOBJECTS WHERE id=OBJECT_ID('" & name & "','U')) = 0" & vbCrLf &
                            "BEGIN" & vbCrLf &
                            "CREATE TABLE " & name & " (RowID bigint identity not null, RowName nvarchar(100) not null, Price money null," &
                            " IsActive bit not null, InsertServerDateTime datetime null CONSTRAINT DF_" & name & "_ISD DEFAULT (getdate())," &
                            " constraint PK_" & name & " primary key clustered (RowID), constraint UQ_" & name & " unique nonclustered (RowName))" & vbCrLf &
                            "END"
        Using cmd As New SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
        Return name
    End Function

    ''' <summary>
    ''' Returns the affected-row count. tr is Nothing outside a transaction. IsActive is always
    ''' True, while RowID and InsertServerDateTime are left for the server to fill.
    ''' </summary>
    Private Shared Function Insert(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal table As String, ByVal rowName As String, ByVal price As Decimal) As Integer
        Using cmd As New SqlCommand("INSERT INTO " & table & " ([RowName], [Price], [IsActive]) VALUES (@RowName, @Price, @IsActive)", cn, tr)
            cmd.Parameters.AddWithValue("@RowName", rowName)
            cmd.Parameters.AddWithValue("@Price", price)
            cmd.Parameters.AddWithValue("@IsActive", True)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    <Fact>
    Public Sub ParameterisedInsertAndSelect()
        Using cn As New SqlConnection(CnString)
            cn.Open()
            Dim t As String = NewTable(cn)
            Assert.Equal(1, Insert(cn, Nothing, t, "تهران", 1250.5D))
            Dim dt As New DataTable
            ' The batch opens with an isolation-level statement and names computed columns both
            ' with AS and with the alias = expression form, so one query covers both spellings.
            Using cmd As New SqlCommand(" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; SELECT A.*, N'[' + A.RowName + ']' AS Shown, Tagged = N'<' + A.RowName + N'>' FROM dbo." & t & " A WHERE (A.RowName = @RowName)", cn)
                cmd.Parameters.AddWithValue("@RowName", "تهران")
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Assert.Equal(1, dt.Rows.Count)
            ' A bigint identity column comes back as a 64-bit Long.
            Assert.Equal(GetType(Long), dt.Columns("RowID").DataType)
            Assert.Equal(1250.5D, CDec(dt.Rows(0)("Price")))
            Assert.True(CBool(dt.Rows(0)("IsActive")))
            ' Insert never names this column, so getting a DateTime here shows the getdate()
            ' default was applied.
            Assert.IsType(Of DateTime)(dt.Rows(0)("InsertServerDateTime"))
            Assert.Equal("[تهران]", CStr(dt.Rows(0)("Shown")))
            Assert.Equal("<تهران>", CStr(dt.Rows(0)("Tagged")))      ' alias = string concatenation
        End Using
    End Sub

    <Fact>
    Public Sub RolledBackTransactionLeavesNothing()
        Using cn As New SqlConnection(CnString)
            cn.Open()
            Dim t As String = NewTable(cn)
            ' The first transaction is rolled back, then a second one is started on the same
            ' connection and committed. A count of 1 therefore proves only the committed row
            ' stayed.
            Dim tr As SqlTransaction = cn.BeginTransaction()
            Insert(cn, tr, t, "rolled back", 1D)
            tr.Rollback()
            tr = cn.BeginTransaction()
            Insert(cn, tr, t, "committed", 2D)
            tr.Commit()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM " & t, cn)
                Assert.Equal(1, CInt(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BatchWithDeclare()
        Using cn As New SqlConnection(CnString)
            cn.Open()
            Dim t As String = NewTable(cn)
            Insert(cn, Nothing, t, "a", 10.25D)
            Insert(cn, Nothing, t, "b", 4.75D)
            ' The prices sum to 10.25 + 4.75 = 15, no row is named "none" so @Skip excludes
            ' nothing, and the doubled total is 30. If no row matched, SUM would give NULL and the
            ' IF would reset it to 0. The comment after DECLARE must be skipped up to the line
            ' break.
            Dim sql As String = "DECLARE @Total AS MONEY --جمع" & vbCrLf &
                                "SET @Total = 0" & vbCrLf &
                                "SELECT @Total = SUM(A.Price) FROM " & t & " A WHERE (A.RowName <> @Skip)" & vbCrLf &
                                "IF @Total IS NULL SET @Total = 0" & vbCrLf &
                                "SELECT @Total * 2"
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@Skip", "none")
                Assert.Equal(30D, CDec(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateKeyGivesError2627()
        Using cn As New SqlConnection(CnString)
            cn.Open()
            Dim t As String = NewTable(cn)
            Insert(cn, Nothing, t, "twice", 1D)
            ' The second insert repeats RowName, which the unique constraint forbids, so the
            ' server raises its unique-key error 2627.
            Dim ex As SqlException = Assert.Throws(Of SqlException)(Function() Insert(cn, Nothing, t, "twice", 1D))
            Assert.Equal(2627, ex.Number)
        End Using
    End Sub

    <Fact>
    Public Sub MissingParentGivesError547AndMissingTable208()
        Using cn As New SqlConnection(CnString)
            cn.Open()
            Dim t As String = NewTable(cn)
            ' A child table whose H_ID must reference a RowID of the fresh, still empty parent
            ' table.
            Using cmd As New SqlCommand("CREATE TABLE " & t & "_D (RowID bigint identity primary key, H_ID bigint not null, constraint FK_" & t & "_D foreign key (H_ID) references " & t & "(RowID) ON DELETE CASCADE)", cn)
                cmd.ExecuteNonQuery()
            End Using
            ' No parent row 12345 exists, so the insert breaks the foreign key and gives 547.
            Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() Call New SqlCommand("INSERT INTO " & t & "_D (H_ID) VALUES (12345)", cn).ExecuteNonQuery())
            Assert.Equal(547, ex.Number)
            ' A table that was never created gives 208, invalid object name.
            ex = Assert.Throws(Of SqlException)(Sub() Call New SqlCommand("SELECT * FROM NoSuchTable_" & t, cn).ExecuteScalar())
            Assert.Equal(208, ex.Number)
        End Using
    End Sub

End Class
