/*
 * The entry point unpacks one comma-separated argument into the shared ExamArgs fields and reads
 * the server host name from a local Access database. It then runs the ShowUploadProcess form,
 * which reads those values.
 */
using System;
using System.Windows.Forms;
using DbConBuilder;
using System.Data.OleDb;
using System.Data.Common;

namespace UploadScore
{
    static class Program
    {
        /// <summary>
        /// 應用程式的主要進入點。
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // All fields arrive in args[0]; a missing argument or fewer than 13 fields throws
                // here and only the message box runs, while extra fields are ignored.
                string[] splitargs = args[0].Split(',');
                ExamArgs.UserID = splitargs[0];
                ExamArgs.UserName = splitargs[1];
                ExamArgs.ExamIndexSeatNo = splitargs[2];
                ExamArgs.ExamPaperNo = splitargs[3];
                ExamArgs.Score1 = splitargs[4];
                ExamArgs.Err1 = splitargs[5];
                ExamArgs.Score2 = splitargs[6];
                ExamArgs.Err2 = splitargs[7];
                ExamArgs.Score3 = splitargs[8];
                ExamArgs.Err3 = splitargs[9];
                ExamArgs.keyinMode = splitargs[10];
                ExamArgs.ExamDateTime = splitargs[11];
                ExamArgs.ComputerName = splitargs[12];
                // TestRates is never taken from the arguments and is always set to 0.5.
                ExamArgs.TestRates = "0.5";
                //取目前伺服器IP
                DbConnectionStringBuilder builder = AccessDbConBuilder.GetBuilderWithPassword("Microsoft.ACE.OLEDB.12.0", "<db-password>", AppDomain.CurrentDomain.BaseDirectory + "Csfkeyin.mdb");
                OleDbConnection cn = new OleDbConnection(builder.ConnectionString);
                OleDbCommand cm = new OleDbCommand("SELECT TOP 1 HostName FROM TeacherSet", cn);
                cn.Open();
                // The first HostName row becomes the server address; an empty table or an empty
                // HostName yields null here.
                ExamArgs.ServerIP = cm.ExecuteScalar() as string;
                cn.Close();
                //執行服務
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                // Run blocks until the form closes, so Main ends only after the upload window is
                // gone.
                Application.Run(new ShowUploadProcess());
            }
            catch (Exception ex)
            {
                // Any exception, whether from parsing, the database or the form, ends up in this
                // message box.
                MessageBox.Show(ex.ToString());
            }
        }
    }
}
