Option Explicit On

Imports ERP_Common
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports WelmeviaLibrary.WelmeviaValidation


Namespace General


Public Class GN_Menue

    ''' <summary>
    ''' Prefix joined to the method name in each Catch block, so the ErrRutine recorded on Err_
    ''' reads like "ERP_DatabaseLayer.General.GN_Menue.Select_All".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Menue."
    Public Const TableName_ As String = "GN_Menue"

    ''' <summary>
    ''' Column-name constants double as DataRow indexers below, e.g. Rows(S)(RowID) in Select_All
    ''' and Rows(0)(Img) in GetImage, so renaming a column means changing it here and in the SQL
    ''' text together.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Menue_ID As String = "GN_Menue_ID"
    Public Const RowName As String = "RowName"
    Public Const Img As String = "Img"
    Public Const IsLeaf As String = "IsLeaf"
    Public Const LeafNodeFunctionType As String = "LeafNodeFunctionType"
    Public Const MenuCode As String = "MenuCode"

    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Set by the two-argument constructor or the property; the query methods shown build their own
    ''' SqlConnection from CnString and do not read this or Connection_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Sub New()
    End Sub
    ''' <summary>
    ''' Returns the GN_Menue row whose RowID matches, without MenuCode or Img, as the first table of
    ''' a freshly filled DataSet; an unknown RowID gives an empty table rather than an error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter

        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        ' Errors are copied into Err_ (SQL errors get "Err.Number/ErrorCode") and then rethrown,
        ' so callers still see the exception; Finally runs before that rethrow leaves the method.
        Try
            Dim Str_SQL As String = ""

            Str_SQL += "SELECT A.RowID, A.GN_Menue_ID, A.RowName, A.IsLeaf, A.LeafNodeFunctionType, A.IsActive, A.RowDesc " & vbCrLf
            Str_SQL += "FROM GN_Menue A " & vbCrLf
            Str_SQL += "WHERE (RowID = @RowID)" & vbCrLf
            Str_SQL += "" & vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_SQL

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Cmd
            DA.Fill(DS)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            DA.Dispose()
            ' Closing only when Open avoids touching a connection whose Open call itself failed.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Builds a filtered menu query, runs it, then removes rows in memory by user access, system
    ''' codes, brand and customer; the returned table holds only the surviving rows.
    ''' </summary>
    Public Function Select_All( _
                                 ByVal IsActive_ As Enums.IsActive, _
                                 ByVal GN_Menue_ID_ As Object, _
                                 ByVal CheckUserAccess_ As Boolean, _
                                 ByVal Where_ As String, _
                                    Optional ByVal FilterParent_ As Boolean = True _
                               ) As DataTable

        Dim DT_Out As New DataTable
        Dim DA As New SqlDataAdapter

        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim IsActive_Filter As String = ""
            ' IsActive.All adds no clause; the other two values append an AND on A.IsActive to the
            ' inner WHERE (1=1).
            Select Case IsActive_
                Case Enums.IsActive.All : IsActive_Filter = ""
                Case Enums.IsActive.Active : IsActive_Filter = "and (A.IsActive=1)"
                Case Enums.IsActive.Deactive : IsActive_Filter = "and (A.IsActive=0)"
            End Select


            Dim Str_SQL As String = ""
            Str_SQL += "SELECT A.RowID, A.GN_Menue_ID, A.RowName, A.IsLeaf, A.LeafNodeFunctionType, A.IsActive, A.RowDesc, A.MenuCode " & vbCrLf
            Str_SQL += "FROM GN_Menue A " & vbCrLf
            Str_SQL += "WHERE (1=1)" & vbCrLf

            ' With FilterParent_ True, a parent ID of -1 selects top-level entries (GN_Menue_ID IS
            ' NULL) and any other value selects the children of that parent; with False the parent
            ' is ignored entirely.
            If FilterParent_ Then
                If GN_Menue_ID_ = -1 Then
                    Str_SQL += "AND (A.GN_Menue_ID IS NULL)" & vbCrLf
                Else
                    Str_SQL += "AND (A.GN_Menue_ID = @GN_Menue_ID)" & vbCrLf
                End If
            End If

            Str_SQL += IsActive_Filter & vbCrLf


            Dim Str_OuterWhere As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks held by other
            ' transactions, at the cost of possibly seeing uncommitted rows.
            Str_OuterWhere += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_OuterWhere += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ filter on its output columns;
            ' Where_ is appended after WHERE (1=1), so it must be empty or start with a connector,
            ' e.g. "AND Q.MenuCode = 'X'".
            Str_OuterWhere += "(" & Str_SQL & ")Q" & vbCrLf
            Str_OuterWhere += "WHERE (1=1) " & vbCrLf
            Str_OuterWhere += Where_ & vbCrLf
            Str_OuterWhere += "" & vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_OuterWhere

            ' Added on every call, even when the text has no @GN_Menue_ID reference.
            Cmd.Parameters.AddWithValue("@GN_Menue_ID", GN_Menue_ID_)

            DA.SelectCommand = Cmd
            DA.Fill(DT_Out)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try


        ' Marks every row Unchanged so the Delete calls below only flag rows as Deleted instead of
        ' removing them, keeping index S aligned between DT_Out and the copy.
        DT_Out.AcceptChanges()

        ' Snapshot used for reading values: a row flagged Deleted in DT_Out can no longer be read,
        ' so RowID is always taken from DT_Out_Work at the same index.
        Dim DT_Out_Work As DataTable = DT_Out.Copy

        If CheckUserAccess_ Then
            For S As Int32 = 0 To DT_Out_Work.Rows.Count - 1
                ' Rows for which IsAccessMenue returns False are flagged for removal.
                If Not IsAccessMenue(CLng(DT_Out_Work.Rows(S)(RowID)), False) Then
                    DT_Out.Rows(S).Delete()
                End If
            Next S
        End If


        For S As Int32 = 0 To DT_Out_Work.Rows.Count - 1
            ' Rows already flagged by the access check are skipped, so no row is deleted twice.
            If DT_Out.Rows(S).RowState = DataRowState.Deleted Then Continue For

            ' Each disabled system code hides fixed RowIDs; GetNumericValue falls back to -1, so
            ' an unreadable RowID matches none of them. Example: AC code False and RowID 101 → row
            ' flagged, Continue For skips the remaining checks.
            If Not GetSysCode.GetSySCode_AC Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 101 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_TR Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 102 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_WF Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 70 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            ' When the WH code is off, two RowIDs (202 and 201) are hidden rather than one.
            If Not GetSysCode.GetSySCode_WH Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 202 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If

                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 201 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_PR Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 203 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_SL Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 204 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_BN Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 50 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            If Not GetSysCode.GetSySCode_SK Then
                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 11 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If
            End If

            ' Any brand other than Bookstore loses RowIDs 20, 40 and 900.
            If CurrentBrand <> Enums.Brands.Bookstore Then

                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 20 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If

                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 40 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If

                If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 900 Then
                    DT_Out.Rows(S).Delete()
                    Continue For
                End If

            End If

            ' RowIDs 50 and 11 are flagged here whatever the BN and SK codes returned; only other
            ' rows reach the customer-specific checks.
            If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 50 Then
                DT_Out.Rows(S).Delete()

            ElseIf GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 11 Then
                DT_Out.Rows(S).Delete()

            Else

                ' Each listed customer hides its own set of RowIDs; Case Else keeps every
                ' remaining row.
                Select Case CurrentCustomer
                    Case Enums.SpecialCustomers.Dorleza_eCommerce
                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 30 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 103 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 45 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 402 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                    Case Enums.SpecialCustomers.Cyravo

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 50 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 30 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 103 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 45 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 402 Then
                            DT_Out.Rows(S).Delete()
                            Continue For
                        End If

                    Case Enums.SpecialCustomers.ZenreRo_Restaurant
                        ' An ElseIf chain has the same effect as the Continue For checks above: at
                        ' most one Delete per row.
                        If GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 50 Then
                            DT_Out.Rows(S).Delete()

                        ElseIf GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 11 Then
                            DT_Out.Rows(S).Delete()

                        ElseIf GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 45 Then
                            DT_Out.Rows(S).Delete()

                        ElseIf GetNumericValue(DT_Out_Work.Rows(S)(RowID), -1) = 402 Then
                            DT_Out.Rows(S).Delete()

                        End If
                    Case Else

                End Select
            End If
        Next S

        ' Commits the flagged deletions, physically removing those rows, so the caller gets only
        ' visible entries, all Unchanged.
        DT_Out.AcceptChanges()

        Return DT_Out
    End Function
    ''' <summary>
    ''' Loads the Img bytes of one row into a MemoryStream; any error is recorded in Err_ and the
    ''' empty stream created up front is returned instead.
    ''' </summary>
    Public Function GetImage(ByVal RowID_ As Int64) As MemoryStream
        Dim Cn As New SqlConnection(CnString)
        Dim MS As MemoryStream = New MemoryStream

        Try
            Cn.Open()
            ' Opening the connection first lets the adapter use it as is; Fill leaves an
            ' already-open connection open, which is why it is closed explicitly after.
            Dim DA As New SqlDataAdapter("SELECT Img FROM GN_Menue WHERE RowID = @RowID", Cn)
            DA.SelectCommand.CommandType = CommandType.Text
            DA.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)

            Dim DS As New DataSet
            DA.Fill(DS)

            ' Expects a binary Img value: no matching row fails on Rows(0), and a NULL Img fails
            ' the Byte() cast, both ending in the general Catch.
            Dim bte As Byte() = CType(DS.Tables(0).Rows(0)(Img), Byte())
            ' The stream is positioned at the start, ready for a reader.
            MS = New MemoryStream(bte)


            Cn.Close()
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Finally

            ' Reached when an error skipped the Close above; an already-closed connection is left
            ' alone.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return MS
    End Function

End Class
End Namespace
