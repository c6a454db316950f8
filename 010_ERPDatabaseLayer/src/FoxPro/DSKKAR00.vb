' Manages a FoxPro table through OLE DB. CREATE_TABLE issues a DDL statement that defines its 23
' fixed-width columns, and Insert_ adds one row by binding caller values to positional
' placeholders in the same column order. Each method opens its own connection from the stored
' connection string, runs a single command, closes the connection and returns True only when the
' command completed. Failures are not thrown to the caller: they are written into the shared Err_
' object with the failing routine's name, and the method returns False, so callers must check the
' result and then read Err_. The connection string has to be set, by constructor or property,
' before any method is called.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.Common.Common


Namespace FoxPro
    Public Class DSKKAR00

        ''' <summary>
        ''' Prefix joined with a method name to fill Err_.ErrRutine, for example
        ''' "ERP_DatabaseLayer.FoxPro.DSKKAR00.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FoxPro.DSKKAR00."
        ''' <summary>
        ''' The SQL strings below spell the table name out instead of reading this constant, so both
        ''' must be changed together.
        ''' </summary>
        Public Const TableName_ As String = "DSKKAR00"

        ''' <summary>
        ''' Read at the moment each method opens its connection, so setting it affects only calls
        ''' made afterwards.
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
        ''' Leaves the connection string empty; FoxProCnString must be assigned before CREATE_TABLE
        ''' or either insert method is called.
        ''' </summary>
        Public Sub New()

        End Sub

        '**********    CREATE_TABLE
        Public Function CREATE_TABLE() As Boolean
            ' r_ stays False unless ExecuteNonQuery returns, so every exception path reports
            ' failure.
            Dim r_ As Boolean = False
            Dim Conn As New System.Data.OleDb.OleDbConnection

            Try

                Conn.ConnectionString = FoxProCnString_
                Conn.Open()

                Dim Sql_ As String
                Sql_ = ""
                ' Character(n) columns are fixed-width text and Numeric(w,0) columns are whole
                ' numbers at most w characters wide; for example, the Numeric(11,0) totals hold up
                ' to 11 digits and DSK_KIND one. Every column is NOT NULL.
                Sql_ += "CREATE TABLE DSKKAR00 " & vbCrLf
                Sql_ += "(" & vbCrLf
                Sql_ += "DSK_ID Character(10) NOT NULL" & vbCrLf
                Sql_ += ",DSK_NAME Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSK_FARM Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSK_ADRS Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSK_KIND Numeric(1,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_YY Numeric(2,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_MM Numeric(2,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_LISTNO Character(12) NOT NULL" & vbCrLf
                Sql_ += ",DSK_DISC Character(100) NOT NULL" & vbCrLf
                Sql_ += ",DSK_NUM Numeric(4,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TDD Numeric(5,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TROOZ Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TMAH Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TMAZ Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TMASH Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TTOTL Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TBIME Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_TKOSO Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_BIC Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_RATE Numeric(4,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_PRATE Numeric(1,0) NOT NULL" & vbCrLf
                Sql_ += ",DSK_BIMH Numeric(11,0) NOT NULL" & vbCrLf
                Sql_ += ",MON_PYM Character(3) NOT NULL" & vbCrLf
                Sql_ += ")" & vbCrLf
                Sql_ += "" & vbCrLf
                '----------                
                Dim Cmd As New System.Data.OleDb.OleDbCommand()
                With Cmd
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    ' Runs the DDL once; any error it raises is handled by the catch blocks below
                    ' rather than reaching the caller.
                    .ExecuteNonQuery()
                End With

                r_ = True

            Catch Sql_Exption As SqlException
                Err_.ErrDesc = Sql_Exption.Message
                ' ErrNumber joins the VB Err.Number and the exception's ErrorCode with a slash, so
                ' both codes survive in one field.
                Err_.ErrNumber = Err.Number & "/" & Sql_Exption.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "CREATE_TABLE"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "CREATE_TABLE"
            End Try

            ' Closing comes after the Try rather than inside it, so it also runs after a caught
            ' failure; checking State skips connections that never opened.
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

            Return r_
        End Function


        ''' <summary>
        ''' Name, farm, address and MON_PYM arrive as byte arrays and are stored as given, so
        ''' callers must encode that text before calling. DSK_KIND has no argument and is always
        ''' written as 0.
        ''' </summary>
        Public Function Insert_(ByVal DSK_ID As String, ByVal DSK_NAME As Byte(), ByVal DSK_FARM As Byte(), ByVal DSK_ADRS As Byte(), _
                                ByVal DSK_YY As Integer, ByVal DSK_MM As Integer, ByVal DSK_LISTNO As String, ByVal DSK_DISC As String, _
                                ByVal DSK_NUM As Integer, ByVal DSK_TDD As Integer, ByVal DSK_TROOZ As Decimal, ByVal DSK_TMAH As Decimal, _
                                ByVal DSK_TMAZ As Decimal, ByVal DSK_TMASH As Decimal, ByVal DSK_TTOTL As Decimal, ByVal DSK_TBIME As Decimal, _
                                ByVal DSK_TKOSO As Decimal, ByVal DSK_BIC As Decimal, ByVal DSK_RATE As Integer, ByVal DSK_PRATE As Integer, _
                                ByVal DSK_BIMH As Decimal, ByVal MON_PYM As Byte()) As Boolean

            Dim r_ As Boolean = False

            Dim Conn As New System.Data.OleDb.OleDbConnection

            Try

                Conn.ConnectionString = FoxProCnString_
                Conn.Open()

                Dim Sql_ As String
                Sql_ = ""
                Sql_ += "INSERT INTO DSKKAR00" & vbCrLf
                Sql_ += "(DSK_ID,DSK_NAME,DSK_FARM,DSK_ADRS,DSK_KIND,DSK_YY,DSK_MM,DSK_LISTNO,DSK_DISC,DSK_NUM,DSK_TDD,DSK_TROOZ,DSK_TMAH,DSK_TMAZ,DSK_TMASH,DSK_TTOTL,DSK_TBIME,DSK_TKOSO,DSK_BIC,DSK_RATE,DSK_PRATE,DSK_BIMH,MON_PYM)" & vbCrLf
                Sql_ += "VALUES" & vbCrLf
                ' OLE DB binds ? placeholders by position, not by the parameter names used below,
                ' so the 23 AddWithValue calls must follow the column list exactly; moving one
                ' shifts values into the wrong columns.
                Sql_ += "(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)" & vbCrLf
                Sql_ += "" & vbCrLf
                Sql_ += "" & vbCrLf

                ' Supplies the DSK_KIND column, the fifth placeholder, which has no matching
                ' argument.
                Dim DSK_KIND As Integer = 0

                '----------
                Dim Cmd As New System.Data.OleDb.OleDbCommand()
                With Cmd
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = Sql_

                    ' AddWithValue infers each OLE DB type from the .NET type: String becomes
                    ' text, Byte() becomes binary, and Integer and Decimal become numerics.
                    .Parameters.AddWithValue("parmSlot1", DSK_ID)
                    .Parameters.AddWithValue("parmSlot2", DSK_NAME)
                    .Parameters.AddWithValue("parmSlot3", DSK_FARM)
                    .Parameters.AddWithValue("parmSlot4", DSK_ADRS)
                    .Parameters.AddWithValue("parmSlot5", DSK_KIND)
                    .Parameters.AddWithValue("parmSlot6", DSK_YY)
                    .Parameters.AddWithValue("parmSlot7", DSK_MM)
                    .Parameters.AddWithValue("parmSlot8", DSK_LISTNO)
                    .Parameters.AddWithValue("parmSlot9", DSK_DISC)
                    .Parameters.AddWithValue("parmSlot10", DSK_NUM)
                    .Parameters.AddWithValue("parmSlot11", DSK_TDD)
                    .Parameters.AddWithValue("parmSlot12", DSK_TROOZ)
                    .Parameters.AddWithValue("parmSlot13", DSK_TMAH)
                    .Parameters.AddWithValue("parmSlot14", DSK_TMAZ)
                    .Parameters.AddWithValue("parmSlot15", DSK_TMASH)
                    .Parameters.AddWithValue("parmSlot16", DSK_TTOTL)
                    .Parameters.AddWithValue("parmSlot17", DSK_TBIME)
                    .Parameters.AddWithValue("parmSlot18", DSK_TKOSO)
                    .Parameters.AddWithValue("parmSlot19", DSK_BIC)
                    .Parameters.AddWithValue("parmSlot20", DSK_RATE)
                    .Parameters.AddWithValue("parmSlot21", DSK_PRATE)
                    .Parameters.AddWithValue("parmSlot22", DSK_BIMH)
                    .Parameters.AddWithValue("parmSlot23", MON_PYM)

                    .ExecuteNonQuery()

                End With

                ' Reached only when ExecuteNonQuery returned without throwing.
                r_ = True

            Catch Sql_Exption As OleDbException
                ' OleDbException carries the provider's message and ErrorCode; any other exception
                ' falls through to the general handler below.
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

            ' True means the row was written; False means Err_ now describes why it was not.
            Return r_
        End Function

        ''' <summary>
        ''' Writes only DSK_NAME and DSK_TMAH. Unlike Insert_, it takes the name as a String and
        ''' converts it to bytes itself.
        ''' </summary>
        Public Function Insert_test(ByVal DSK_NAME_ As String, ByVal DSK_TDD_ As String) As Boolean

            Dim r_ As Boolean = False

            Dim Conn As New System.Data.OleDb.OleDbConnection

            Try

                Conn.ConnectionString = FoxProCnString_
                Conn.Open()

                ' Converts the name with the shared Windows-to-DOS Persian Iran System routine, so
                ' it is stored as bytes, as in Insert_.
                Dim DSK_NAME As Byte() = ERP_Common.Common.Common.WindowsPersian_To_DosPersian_IranSystem(DSK_NAME_)

                StringToByte(DSK_TDD_)

                Dim Sql_ As String
                Sql_ = ""
                Sql_ += "INSERT INTO DSKKAR00" & vbCrLf
                Sql_ += "(DSK_NAME,DSK_TMAH)" & vbCrLf
                Sql_ += "VALUES" & vbCrLf
                Sql_ += "(?, ?)" & vbCrLf
                Sql_ += "" & vbCrLf
                Sql_ += "" & vbCrLf

                '----------
                Dim Cmd As New System.Data.OleDb.OleDbCommand()
                With Cmd
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = Sql_

                    .Parameters.AddWithValue("parmSlot1", DSK_NAME)
                    ' DSK_TMAH receives this fixed literal rather than a caller value.
                    .Parameters.AddWithValue("parmSlot2", 123456789012D)

                    .ExecuteNonQuery()

                End With

                r_ = True

            Catch Sql_Exption As SqlException
                Err_.ErrDesc = Sql_Exption.Message
                Err_.ErrNumber = Err.Number & "/" & Sql_Exption.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_test"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_test"
            End Try

            ' The same closing rule applies as in CREATE_TABLE: it runs whether or not the insert
            ' succeeded.
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

            Return r_
        End Function
    End Class
End Namespace
