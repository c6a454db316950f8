/*
 * Runs a one-time database update from a WinForms window, applying numbered SQL scripts from text
 * files inside one SQL Server transaction. On load the form picks its connection string and shows
 * the readme. Ticking the accept box enables the update button. The click handler opens the
 * connection and runs the "Structure_001" and "Structure_002" script files. Each file is read once
 * for its script count and again for every script. STR_INFO collects a per-script log across both
 * files, and the form shows it when the run ends.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using Updater.My;
using Updater.My.Resources;

namespace Updater
{
    public partial class FrmUpdater : Form
    {
        /// <summary>
        /// Running log built up by GetFileNames_RunScripts_ChortkehMain across both script files;
        /// shown in txtINFO once the update finishes.
        /// </summary>
        private string STR_INFO;

        /// <summary>
        /// Default local connection string, used only when neither connection file is found at
        /// load.
        /// </summary>
        public string CnString;

        public FrmUpdater()
        {
            this.FormClosed += this.This_FormClosed;
            this.Load += this.ThisForm_Load;
            this.STR_INFO = "";
            this.CnString = "Data Source=.;Initial Catalog=SRDB;Integrated Security=True;";
            this.InitializeComponent();
        }

        private void btnUpdate_Click(object sender, EventArgs e)
        {
            // Locks every control that could start a second run or close the window
            // mid-transaction. btnUpdate and chkAccept are never re-enabled afterwards, so the
            // update can run only once per launch.
            this.btnUpdate.Enabled = false;
            this.ControlBox = false;
            this.chkAccept.Enabled = false;
            this.lblINFO.Text = "";
            this.btnUpdate.Enabled = false;
            this.btnExit.Enabled = false;
            this.ControlBox = false;
            this.txtINFO.Text = "برنامه درحال انجام عملیات بروز رسانی می باشد لطفآ تا اتمام عملیات صبر کنید ...\r\n\r\n";
            // Pumps pending UI messages so the "please wait" text paints before the blocking
            // database work starts.
            MyProject.Application.DoEvents();
            this.txtINFO.Refresh();
            this.txtErrorResults.Text = "";
            this.txtLogDuringOperation.Visible = true;
            SqlConnection sqlConnection = new SqlConnection(this.CnString);
            try
            {
                sqlConnection.Open();
                // Every script of both files runs in this single transaction.
                SqlTransaction tran_ = sqlConnection.BeginTransaction();
                // The && short-circuits, so Structure_002 runs only if every script in
                // Structure_001 succeeded. If either file reports a failure, the transaction is
                // not committed.
                if (this.GetFileNames_RunScripts_ChortkehMain("Structure_001", sqlConnection, tran_) && this.GetFileNames_RunScripts_ChortkehMain("Structure_002", sqlConnection, tran_))
                {
                    tran_.Commit();
                }
            }
            catch (Exception projectError)
            {
                ProjectData.SetProjectError(projectError);
                Exception ex = projectError;
                // Exceptions from opening the connection or reading a script file land here and
                // are shown in the error panel rather than raised.
                this.txtErrorResults.Text = this.txtErrorResults.Text + ex.Message + "\r\n";
                ProjectData.ClearProjectError();
            }
            if (sqlConnection.State == ConnectionState.Open)
            {
                sqlConnection.Close();
            }
            // The hidden one-line log box gives its space to the error panel: top 172 moves to 147
            // and height 109 grows by 21 to 130.
            TextBox errorResults = this.txtErrorResults;
            errorResults.Top = this.txtLogDuringOperation.Top;
            errorResults.Height = checked(errorResults.Height + this.txtLogDuringOperation.Height);
            this.txtLogDuringOperation.Visible = false;
            this.txtErrorResults.Visible = true;
            // An empty error panel means nothing failed, so a success message takes its place.
            if (Operators.CompareString(this.txtErrorResults.Text.Trim(), "", false) == 0)
            {
                this.txtErrorResults.Text = "همه وظایف با موفقیت انجام شدند";
            }
            this.lblINFO.Text = "عملیات بروز رسانی پایان یافت";
            this.txtINFO.Text = "اطلاعات عملیات انجام شده به شرح زیر می باشد : \r\n\r\n" + this.STR_INFO;
            this.ControlBox = true;
            this.btnExit.Enabled = true;
            this.ProgressBar1.Visible = false;
        }

        private void btnExit_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void This_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Closing this form ends the whole application.
            Application.Exit();
        }

        private void ThisForm_Load(object sender, EventArgs e)
        {
            this.FormLoadEvents();
        }

        private void chkAccept_CheckedChanged(object sender, EventArgs e)
        {
            // Keeps btnUpdate enabled exactly while the accept box is ticked.
            this.btnUpdate.Enabled = this.chkAccept.Checked;
        }

        /// <summary>
        /// Runs scripts 1 through the file's declared count in order, advancing the progress bar by
        /// one for each. A failed script is logged, and the loop still goes on to the remaining
        /// scripts. Returns true only if no script failed. A count of 0 runs nothing and returns
        /// true.
        /// </summary>
        private bool GetFileNames_RunScripts_ChortkehMain(string strScriptFileName, SqlConnection cn_, SqlTransaction tran_)
        {
            bool result = false;
            bool failed = false;
            int scriptCount = 0;
            int scriptNumber = 0;
            scriptCount = this.GetFileName_ReturnScriptCount(strScriptFileName);
            this.ProgressBar1.Visible = true;
            this.ProgressBar1.Maximum = scriptCount;
            this.ProgressBar1.Value = 0;
            for (scriptNumber = 1; scriptNumber <= scriptCount; scriptNumber = checked(scriptNumber + 1))
            {
                if (this.Run_One_Script_ChortkehMain(this.Return_Selected_Script_By_Number(scriptNumber, strScriptFileName), cn_, tran_))
                {
                    MyProject.Application.DoEvents();
                    this.STR_INFO = this.STR_INFO + " وظیفه  " + scriptNumber.ToString() + " - " + strScriptFileName + "  با موفقیت انجام شد \r\n";
                    this.txtLogDuringOperation.Text = " در حال انجام وظیفه  " + scriptNumber.ToString() + " - " + strScriptFileName;
                    this.txtLogDuringOperation.Refresh();
                }
                else
                {
                    failed = true;
                    MyProject.Application.DoEvents();
                    this.STR_INFO = this.STR_INFO + " وظیفه  " + scriptNumber.ToString() + " - " + strScriptFileName + "  با شکست مواجه شد \r\n";
                    this.txtLogDuringOperation.Text = " در حال انجام وظیفه  " + scriptNumber.ToString() + " - " + strScriptFileName;
                    this.txtLogDuringOperation.Refresh();
                    this.txtErrorResults.Text = this.txtErrorResults.Text + " وظیفه " + scriptNumber.ToString() + " - " + strScriptFileName + "  با شکست مواجه شد \r\n";
                }
                this.ProgressBar1.Value = checked(this.ProgressBar1.Value + 1);
            }
            if (!failed)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Reads the script count from the text between the first and second "####" in the file. A
        /// non-numeric value gives 0. A file with no "####" makes index 1 throw, and the caller's
        /// handler reports the exception.
        /// </summary>
        internal int GetFileName_ReturnScriptCount(string FileName_Value)
        {
            string text = "";
            text = Strings.Split(File.ReadAllText(Application.StartupPath + "\\Scripts\\" + FileName_Value + ".txt"), "####", -1, CompareMethod.Binary)[1];
            int result = 0;
            if (Versioned.IsNumeric(text))
            {
                result = Conversions.ToInteger(text);
            }
            return result;
        }

        private void FormLoadEvents()
        {
            this.Set_ConnectionStrings();
            this.txtINFO.Text = Resources.Readme;
        }

        private void Set_ConnectionStrings()
        {
            try
            {
                // The plain file is looked up next to the executable.
                if (File.Exists(Application.StartupPath + "\\CnString.txt"))
                {
                    this.CnString = File.ReadAllText(Application.StartupPath + "\\CnString.txt");
                }
                // The encrypted file is looked up relative to the current directory. When both
                // files exist, it is read second and its value wins. If DecryptData fails, it
                // shows its own message and returns an empty string, which becomes the connection
                // string.
                if (File.Exists("CnStringEnc.txt"))
                {
                    string encryptedtext = File.ReadAllText("CnStringEnc.txt");
                    Simple3Des simple3Des = new Simple3Des("ENCRYPTION_KEY_PLACEHOLDER");
                    this.CnString = simple3Des.DecryptData(encryptedtext);
                }
            }
            catch (Exception projectError)
            {
                ProjectData.SetProjectError(projectError);
                Exception ex = projectError;
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Scripts are delimited by ten-digit zero-padded markers. Script n is the text between
        /// marker n and marker n+1, so the file needs one marker past its last script. For n=3 with
        /// "0000000003" at position 1 and "0000000004" at 51, the length is 51-1-10=40, and Mid
        /// takes characters 11 through 50.
        /// </summary>
        internal string Return_Selected_Script_By_Number(int Script_FirstID, string FileName_Value)
        {
            string result = "";
            string text = "";
            text = File.ReadAllText(Application.StartupPath + "\\Scripts\\" + FileName_Value + ".txt");
            int num = Strings.InStr(text, Script_FirstID.ToString("0000000000"), CompareMethod.Binary);
            int num2 = Strings.InStr(text, checked(Script_FirstID + 1).ToString("0000000000"), CompareMethod.Binary) - num - 10;
            // A missing next marker makes InStr return 0, giving a negative length, so the script
            // comes back empty.
            if (num2 >= 1)
            {
                // The appended timestamp starts with "--", so SQL Server reads it as a comment.
                result = Strings.Mid(text, num + 10, num2) + "--Updated Time : " + DateAndTime.Now.ToString();
            }
            return result;
        }

        /// <summary>
        /// Executes the whole script text as one batch on the shared connection and transaction.
        /// Any exception, including an empty command text, yields false, and the message is
        /// dropped.
        /// </summary>
        private bool Run_One_Script_ChortkehMain(string Script_Text_Value, SqlConnection cn_, SqlTransaction tran_)
        {
            bool result;
            try
            {
                new SqlCommand
                {
                    Connection = cn_,
                    CommandType = CommandType.Text,
                    CommandText = Script_Text_Value,
                    Transaction = tran_
                }.ExecuteNonQuery();
                result = true;
            }
            catch (Exception projectError)
            {
                ProjectData.SetProjectError(projectError);
                Exception ex = projectError;
                result = false;
                ProjectData.ClearProjectError();
            }
            return result;
        }
    }
}
