Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Xunit

' 007 PrilaLia: FrmBI's grouped query (Create_Main_Select) over the program's own source query (Main_Select of its
' app.config) on a fresh ERP database on the SQL Server stand-in, a report saved and reopened through FrmMain, and the
' connection form's credential boxes after the data source changes.
Public Class PrilaLiaTests

    Private ReadOnly Boxes As New List(Of String)

    ' Company 1 (شرکت نمونه) has a savings (1) and a current (2) account, company 2 (شرکت دوم) a savings account.
    Public Sub New()
        Dim Cn_ = TestDatabase.Create("PrilaLia")
        For Each Sql_ In {"INSERT INTO GN_Company (RowName) VALUES (N'شرکت دوم')",
                          "INSERT INTO BN_Account (GN_Company_ID, BN_Fix_AccountType1_ID, AccountNo) VALUES (1, 1, N'1001'), (1, 2, N'1002'), (2, 1, N'2001')",
                          "INSERT INTO BN_AccountTransaction (BN_Account_ID, FDate, InPrice, OutPrice) VALUES (1, N'1402/01/10', 1000000, 0), " &
                          "(1, N'1402/02/05', 200000, 250000), (2, N'1402/01/15', 500000, 0), (3, N'1402/02/20', 750000, 100000), (3, N'1402/03/01', 300000, 0)"}
            TestDatabase.Scalar(Cn_, Sql_)
        Next
        Dim Dir_ As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(Dir_.FullName, "007_PrilaLia/src/app.config"))
            Dir_ = Dir_.Parent
        Loop
        Dim Settings_ = XDocument.Load(Path.Combine(Dir_.FullName, "007_PrilaLia/src/app.config")).Descendants("add")
        PrilaLia.PublicVariables.CnString = Cn_
        PrilaLia.PublicVariables.Main_Select = Settings_.First(Function(a) a.@key = "Main_Select").@value
        PrilaLia.PublicVariables.PrilaLia_UniqName = Settings_.First(Function(a) a.@key = "PrilaLia_UniqName").@value
    End Sub

    ' Rows: company; Data: SUM of deposits above 1,100,000 (advanced); Filter: savings accounts only (basic).
    Private Shared Sub AddLayout(ByVal Frm_ As PrilaLia.FrmBI)
        Frm_.dtColumns_Rows.Rows.Add("شرکت", "شرکت", "System.String", 0)
        Frm_.dtColumns_Data.Rows.Add("واریز", "واریز", "System.Decimal", "SUM", 2)
        Frm_.dtColumns_Data_AdvancedFilter.Rows.Add("واریز", 5, "1100000", "")
        Frm_.dtColumns_Filter.Rows.Add("نوع_حساب", "نوع حساب", "System.String", 1)
        Frm_.dtColumns_Filter_BasicFilter.Rows.Add("نوع_حساب", "پس انداز")
    End Sub

    Private Shared Function Result(ByVal Frm_ As PrilaLia.FrmBI) As DataTable
        Return CType(Frm_.GridEX1.DataSource, DataTable)
    End Function

    ' A row's cells as text: numbers without decimals, an empty cell as "".
    Private Shared Function Texts(ByVal Row_ As DataRow) As String()
        Return Row_.ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0"), v.ToString)).ToArray()
    End Function

    ' Shows the form; every other window that opens (a message box) is closed and its title kept in Boxes.
    Private Function Show(Of T As Form)(ByVal Frm_ As T, ByVal Test_ As Action(Of T)) As T
        Dim Timer_ As New Timer With {.Interval = 200}
        AddHandler Timer_.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If TypeOf f Is PrilaLia.FrmMain OrElse TypeOf f Is PrilaLia.FrmBI OrElse Not f.Visible Then Continue For
                                        Boxes.Add(f.Text)
                                        f.Close()
                                    Next
                                End Sub
        Timer_.Start()
        Try
            Frm_.Show()
            Application.DoEvents()
            Test_(Frm_)
        Finally
            Timer_.Stop()
            Frm_.Close()
        End Try
        Return Frm_
    End Function

    <Fact>
    Public Sub CreateMainSelect_GroupsTheRowsAndAppliesTheBasicAndAdvancedFilters()
        Show(New PrilaLia.FrmBI, Sub(f)
                                      AddLayout(f)
                                      Assert.True(f.Create_Main_Select())
                                      ' Company 1's savings account: 1,000,000 + 200,000 in two rows (its current account is
                                      ' not a savings account); company 2's 1,050,000 is not above 1,100,000.
                                      Dim Rows_ = Result(f).Rows
                                      Assert.Equal(1, Rows_.Count)
                                      Assert.Equal("شرکت نمونه", Rows_(0)("شرکت"))
                                      Assert.Equal(1200000D, CDec(Rows_(0)("جمع واریز")))
                                      Assert.Equal(2, CInt(Rows_(0)("تعداد")))
                                  End Sub)
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Public Sub CreateMainSelect_CrossTabsTheColumnFieldsWithOrWithoutRowFields()
        Show(New PrilaLia.FrmBI, Sub(f)
                                      f.dtColumns_Rows.Rows.Add("شرکت", "شرکت", "System.String", 0)
                                      f.dtColumns_Columns.Rows.Add("ماه", "ماه", "System.String", 0)
                                      f.dtColumns_Data.Rows.Add("واریز", "واریز", "System.Decimal", "SUM", 0)
                                      Assert.True(f.Create_Main_Select())
                                      Dim Dt_ = Result(f)
                                      Assert.Equal({"شرکت", "1402/01-جمع واریز", "1402/02-جمع واریز", "1402/03-جمع واریز"}, Dt_.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
                                      Assert.Equal({"شرکت دوم", "", "750000", "300000"}, Texts(Dt_.Rows(0)))
                                      Assert.Equal({"شرکت نمونه", "1500000", "200000", ""}, Texts(Dt_.Rows(1)))

                                      ' The grid toolbar's CSV export, the last month hidden: one header row of the two-line
                                      ' captions, then the data rows, each of the visible columns; the detail button's field is empty.
                                      f.GridEX1.RootTable.Columns("1402/03-جمع_واریز").Visible = False
                                      Dim Csv_ = Path.GetTempFileName()
                                      ERP_Common.Common.Common.ExportGridToCSV(f.GridEX1, Csv_)
                                      Using Parser_ As New Microsoft.VisualBasic.FileIO.TextFieldParser(Csv_) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
                                          Assert.Equal({"", "شرکت", "1402/01" & vbCrLf & "جمع واریز", "1402/02" & vbCrLf & "جمع واریز"}, Parser_.ReadFields())
                                          Assert.Equal({"", "شرکت دوم", "", "750000"}, Parser_.ReadFields())
                                          Assert.Equal({"", "شرکت نمونه", "1500000", "200000"}, Parser_.ReadFields())
                                          Assert.True(Parser_.EndOfData)
                                      End Using

                                      ' Without row fields: one row of each month's total.
                                      f.dtColumns_Rows.Clear()
                                      Assert.True(f.Create_Main_Select())
                                      Assert.Equal(1, Result(f).Rows.Count)
                                      Assert.Equal({1500000D, 950000D, 300000D}, Result(f).Rows(0).ItemArray.Select(Function(v) CDec(v)))
                                  End Sub)
        Assert.Equal({"تهیه فایل CSV"}, Boxes)                          ' "file made" (Msg.Info); no error box
    End Sub

    <Fact>
    Public Sub SavedReport_ReopensFromFrmMainWithTheSameResult()
        Dim Saved_ As DataTable = Nothing, Reopened_ As DataTable = Nothing
        Show(New PrilaLia.FrmMain, Sub(main)
                                        ' FrmMain's Load made the report tables; a new report is filled in and saved.
                                        Dim New_ = New PrilaLia.FrmBI With {.MdiParent = main, .MdiParentForm_ = main, .CalledForm_ = main}
                                        New_.Show()
                                        AddLayout(New_)
                                        New_.Create_Main_Select()
                                        Saved_ = Result(New_).Copy()
                                        New_.txtRowName.Text = "واریز حساب های پس انداز"
                                        New_.SaveData()
                                        New_.Close()
                                        ' A name that differs from the saved one by an underscore is still free.
                                        Assert.True(New PrilaLia.BI_DbLayer.PrilaLia_Report().IsUnique_RowName("واریز_حساب های پس انداز", PrilaLia.PublicVariables.PrilaLia_UniqName, -1))

                                        ' The list shows it; "view report" opens it in its own window, loaded from the database.
                                        Assert.Equal(1, main.GridEX_PrilaLia_Report.RowCount)
                                        main.GridEX_PrilaLia_Report.MoveFirst()
                                        main.btnViewReport.PerformClick()
                                        Dim Opened_ = main.MdiChildren.OfType(Of PrilaLia.FrmBI).Single()
                                        Assert.Equal("FrmBI_" & main.GridEX_PrilaLia_Report.CurrentRow.Cells("RowID").Value.ToString, Opened_.Name)
                                        Assert.Equal("واریز حساب های پس انداز", Opened_.txtRowName.Text)
                                        Reopened_ = Result(Opened_)
                                    End Sub)
        Assert.Equal({"توجه"}, Boxes)                                   ' only "saved" (Msg.Info); no error box
        Assert.Equal(Saved_.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), Reopened_.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(Saved_.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray), Reopened_.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub

    <Fact>
    Public Sub ConnectToDataBase_SqlAuthenticationKeepsItsCredentialsAfterExcel()
        Using Frm_ As New PrilaLia.FrmConnectToDataBase With {.IsShowMaximized = False}
            Frm_.Show()
            Frm_.cboAuthenticationMode.SelectedIndex = 1
            Frm_.cboDataSource.SelectedIndex = 1
            Frm_.cboDataSource.SelectedIndex = 0
            Assert.True(Frm_.txtUserName.Enabled AndAlso Frm_.txtPassword.Enabled)
        End Using
    End Sub

End Class
