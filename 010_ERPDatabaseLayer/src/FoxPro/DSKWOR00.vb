' Manages a second FoxPro table through OLE DB, with 27 fixed-width columns. CREATE_TABLE issues
' its DDL and Insert_ adds one row. Each method opens its own connection from the stored
' connection string, runs one command, closes the connection and returns True only when the
' command completed; any exception is recorded in the shared Err_ object with the routine name and
' becomes a False result. Insert_ takes its arguments in an order that differs from the table's
' columns, binds them to positional placeholders in column order, and supplies two columns itself.
' The connection string must be set through the constructor or the property before use.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.Common.Common

Namespace FoxPro
    Public Class DSKWOR00

        ''' <summary>
        ''' Joined with a method name to fill Err_.ErrRutine, for example
        ''' "ERP_DatabaseLayer.FoxPro.DSKWOR00.CREATE_TABLE".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FoxPro.DSKWOR00."
        ''' <summary>
        ''' The SQL below repeats this name literally instead of using the constant, so the two must
        ''' be kept in step.
        ''' </summary>
        Public Const TableName_ As String = "DSKWOR00"

        ''' <summary>
        ''' Each method reads this value when it opens its connection.
        ''' </summary>
        Private FoxProCnString_ As String = ""
        Public Property FoxProCnString() As String
            Get
                Return FoxProCnString_
            End Get
            Set(ByVal value As String)
                FoxProCnString_ = value
            End Set
        End Property

        Public Sub New(ByVal _ConnectionString As String)
            FoxProCnString_ = _ConnectionString
        End Sub

        ''' <summary>
        ''' With this constructor, FoxProCnString has to be assigned before any method runs.
        ''' </summary>
        Public Sub New()

        End Sub

        '**********    CREATE_TABLE
        Public Function CREATE_TABLE() As Boolean
            ' Set to True only after ExecuteNonQuery returns, so every exception leaves the result
            ' False.
            Dim r_ As Boolean = False
            Dim Conn As New System.Data.OleDb.OleDbConnection

            Try

                Conn.ConnectionString = FoxProCnString_
                Conn.Open()

                Dim Sql_ As String
                Sql_ = ""
                Sql_ += "CREATE TABLE DSKWOR00 " & vbCrLf
                Sql_ += "(" & vbCrLf
                Sql_ += "DSW_ID Character(10) NOT NULL" & vbCrLf
                ' Date columns such as DSW_IDATE, DSW_BDATE, DSW_SDATE and DSW_EDATE are
                ' eight-character text rather than date types, so they are written from strings.
                ' DSW_DD is two digits wide and the Numeric(11,0) amounts hold at most 11 digits.
                Sql_ += ",DSW_YY  Numeric(2,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_MM Numeric(2,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_LISTNO  Character(12) NOT NULL" & vbCrLf
                Sql_ += ",DSW_ID1 Character(10) NOT NULL" & vbCrLf
                Sql_ += ",DSW_FNAME Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSW_LNAME Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSW_DNAME Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSW_IDNO  Character(15) NOT NULL" & vbCrLf
                Sql_ += ",DSW_IDPLC Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSW_IDATE Character(8) NOT NULL" & vbCrLf
                Sql_ += ",DSW_BDATE Character(8) NOT NULL" & vbCrLf
                Sql_ += ",DSW_SEX Character(3) NOT NULL" & vbCrLf
                Sql_ += ",DSW_NAT Character(10) NOT NULL" & vbCrLf
                Sql_ += ",DSW_OCP Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSW_SDATE Character(8) NOT NULL" & vbCrLf
                Sql_ += ",DSW_EDATE Character(8) NOT NULL" & vbCrLf
                Sql_ += ",DSW_DD  Numeric(2,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_ROOZ  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_MAH  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_MAZ  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_MASH  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_TOTL  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_BIME  Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_PRATE  Numeric(1,0) NOT NULL" & vbCrLf
                Sql_ += ",DSW_JOB Character(6) NOT NULL" & vbCrLf
                Sql_ += ",PER_NATCOD Character(10) NOT NULL" & vbCrLf
                Sql_ += ")" & vbCrLf
                Sql_ += "" & vbCrLf
                '----------                
                Dim Cmd As New System.Data.OleDb.OleDbCommand()
                With Cmd
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    ' Executes the DDL; any failure is handled by the catch blocks below.
                    .ExecuteNonQuery()
                End With

                r_ = True

            Catch Sql_Exption As SqlException
                Err_.ErrDesc = Sql_Exption.Message
                ' Keeps the VB Err.Number and the exception's ErrorCode together, separated by a
                ' slash.
                Err_.ErrNumber = Err.Number & "/" & Sql_Exption.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "CREATE_TABLE"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "CREATE_TABLE"
            End Try

            ' Placed after the Try so it runs after both success and caught failure; the State
            ' check skips a connection that never opened.
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

            Return r_
        End Function

        ''' <summary>
        ''' Name, issue place, sex, nationality and occupation arrive as byte arrays and are stored
        ''' unchanged. DSW_SDATE and DSW_EDATE come last in the signature but are bound as the 16th
        ''' and 17th values, right after DSW_OCP.
        ''' </summary>
        Public Function Insert_(ByVal DSW_ID As String, ByVal DSW_YY As Integer, ByVal DSW_MM As Integer, ByVal DSW_LISTNO As String, ByVal DSW_ID1 As String, _
                                ByVal DSW_FNAME As Byte(), ByVal DSW_LNAME As Byte(), ByVal DSW_DNAME As Byte(), _
                                ByVal DSW_IDNO As String, ByVal DSW_IDPLC As Byte(), _
                                ByVal DSW_BDATE As String, ByVal DSW_SEX As Byte(), ByVal DSW_NAT As Byte(), _
                                ByVal DSW_OCP As Byte(), ByVal DSW_DD As Integer, ByVal DSW_ROOZ As Decimal, ByVal DSW_MAH As Decimal, _
                                ByVal DSW_MAZ As Decimal, ByVal DSW_MASH As Decimal, ByVal DSW_TOTL As Decimal, _
                                ByVal DSW_BIME As Decimal, ByVal DSW_JOB As String, ByVal PER_NATCOD As String, _
                                ByVal DSW_SDATE As String, ByVal DSW_EDATE As String) As Boolean

            Dim r_ As Boolean = False

            Dim Conn As New System.Data.OleDb.OleDbConnection

            Try

                Conn.ConnectionString = FoxProCnString_
                Conn.Open()

                Dim Sql_ As String
                Sql_ = ""
                Sql_ += "INSERT INTO DSKWOR00" & vbCrLf
                Sql_ += "(DSW_ID,DSW_YY,DSW_MM,DSW_LISTNO,DSW_ID1,DSW_FNAME,DSW_LNAME,DSW_DNAME,DSW_IDNO,DSW_IDPLC,DSW_IDATE,DSW_BDATE,DSW_SEX,DSW_NAT,DSW_OCP,DSW_SDATE,DSW_EDATE,DSW_DD,DSW_ROOZ,DSW_MAH,DSW_MAZ,DSW_MASH,DSW_TOTL,DSW_BIME,DSW_PRATE,DSW_JOB,PER_NATCOD)" & vbCrLf
                Sql_ += "VALUES" & vbCrLf
                ' Placeholders match by position, so the 27 AddWithValue calls below follow the
                ' column list, not the argument list; a call out of order writes values into the
                ' wrong columns.
                Sql_ += "(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)" & vbCrLf
                Sql_ += "" & vbCrLf
                Sql_ += "" & vbCrLf

                ' Neither column has an argument: DSW_IDATE is always written as the text "0" and
                ' DSW_PRATE as 0.
                Dim DSW_IDATE As String = "0"
                Dim DSW_PRATE As Integer = 0

                '----------
                Dim Cmd As New System.Data.OleDb.OleDbCommand()
                With Cmd
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = Sql_

                    .Parameters.AddWithValue("parmSlot1", DSW_ID)
                    .Parameters.AddWithValue("parmSlot2", DSW_YY)
                    .Parameters.AddWithValue("parmSlot3", DSW_MM)
                    .Parameters.AddWithValue("parmSlot4", DSW_LISTNO)
                    .Parameters.AddWithValue("parmSlot5", DSW_ID1)
                    .Parameters.AddWithValue("parmSlot6", DSW_FNAME)
                    .Parameters.AddWithValue("parmSlot7", DSW_LNAME)
                    .Parameters.AddWithValue("parmSlot8", DSW_DNAME)
                    .Parameters.AddWithValue("parmSlot9", DSW_IDNO)
                    .Parameters.AddWithValue("parmSlot10", DSW_IDPLC)
                    ' Slot 11 is DSW_IDATE, filled from the local above.
                    .Parameters.AddWithValue("parmSlot11", DSW_IDATE)
                    .Parameters.AddWithValue("parmSlot12", DSW_BDATE)
                    .Parameters.AddWithValue("parmSlot13", DSW_SEX)
                    .Parameters.AddWithValue("parmSlot14", DSW_NAT)
                    .Parameters.AddWithValue("parmSlot15", DSW_OCP)
                    ' The two date arguments taken at the end of the signature are bound here to
                    ' keep column order.
                    .Parameters.AddWithValue("parmSlot16", DSW_SDATE)
                    .Parameters.AddWithValue("parmSlot17", DSW_EDATE)
                    .Parameters.AddWithValue("parmSlot18", DSW_DD)
                    .Parameters.AddWithValue("parmSlot19", DSW_ROOZ)
                    .Parameters.AddWithValue("parmSlot20", DSW_MAH)
                    .Parameters.AddWithValue("parmSlot21", DSW_MAZ)
                    .Parameters.AddWithValue("parmSlot22", DSW_MASH)
                    .Parameters.AddWithValue("parmSlot23", DSW_TOTL)
                    .Parameters.AddWithValue("parmSlot24", DSW_BIME)
                    ' Slot 25 is DSW_PRATE, the local fixed at 0.
                    .Parameters.AddWithValue("parmSlot25", DSW_PRATE)
                    .Parameters.AddWithValue("parmSlot26", DSW_JOB)
                    .Parameters.AddWithValue("parmSlot27", PER_NATCOD)

                    .ExecuteNonQuery()

                End With

                ' Reached only when the insert completed without an exception.
                r_ = True

            Catch Sql_Exption As OleDbException
                ' Provider errors keep their own message and ErrorCode; other exceptions fall to
                ' the general handler.
                Err_.ErrDesc = Sql_Exption.Message
                Err_.ErrNumber = Err.Number & "/" & Sql_Exption.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            End Try

            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

            ' False tells the caller to read Err_ for the description, number and routine of the
            ' failure.
            Return r_
        End Function

    End Class
End Namespace
