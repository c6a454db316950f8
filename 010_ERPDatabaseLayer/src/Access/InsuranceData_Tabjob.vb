Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Utils.TextUtils
Imports WelmeviaLibrary.Utils.VariantUtils

Namespace Access
	Public Class InsuranceData_Tabjob
		
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Access.InsuranceData_Tabjob."
		
		Public Const TableName_ As String = "Tabjob"
		
		#Region "  Function Select "
		
		Public Function Select_All(ByVal Where_ As String) As System.Data.DataTable
			Dim DataSet_ As New System.Data.DataSet
			Dim dbDataAdapter_Main As New System.Data.OleDb.OleDbDataAdapter
			Dim dbConnection_Main As New System.Data.OleDb.OleDbConnection(CnString_InsuranceData)
			Dim dbCommand_Main As New System.Data.OleDb.OleDbCommand
			
			Try
				Dim SQL_ As String
				
				SQL_ = ""
				SQL_ += "SELECT A.*" & vbCrLf
				SQL_ += "FROM Tabjob A " & vbCrLf
				' The always-true "(1=1)" lets Where_ be empty (all rows) or a chain of "AND …"
				' conditions appended below.
				SQL_ += "WHERE (1=1) " & vbCrLf
				' The caller's text goes in verbatim, so it must be valid SQL that continues the
				' WHERE clause.
				SQL_ += Where_ & vbCrLf
				SQL_ += "" & vbCrLf
				
				'=== Open Connection ===
				dbConnection_Main.Open()
				
				'=== Select ===
				With dbCommand_Main
					.Connection = dbConnection_Main
					.CommandType = System.Data.CommandType.Text
					.CommandText = SQL_
				End With
				
				'=== Fill ===
				With dbDataAdapter_Main
					.SelectCommand = dbCommand_Main
					.Fill(DataSet_)
				End With
				
			Catch db_err As System.Data.OleDb.OleDbException
				' A failure is recorded in the shared Err_ record instead of being thrown. The
				' method then returns an empty table, so Err_ is the only sign that something went
				' wrong.
				With Err_
					.ErrDesc = db_err.Message
					' The VB error number and the OleDb ErrorCode are joined by "/" into one
					' string.
					.ErrNumber = Err.Number & "/" & db_err.ErrorCode
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				
			Catch ex As System.Exception
				With Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				
			Finally
				dbCommand_Main.Dispose()
				dbDataAdapter_Main.Dispose()
				' The connection is closed only if Open succeeded. A connection that failed to
				' open skips this step.
				If dbConnection_Main.State = ConnectionState.Open Then
					dbConnection_Main.Close()
				End If
			End Try
			
			' When the query failed before filling, an empty table named Tabjob stands in for the
			' missing result instead of Nothing.
			If DataSet_.Tables.Count = 0 Then
				Return New System.Data.DataTable(TableName_)
			End If
			Return DataSet_.Tables(0)
		End Function
		
		#End Region
		
	End Class
End Namespace
