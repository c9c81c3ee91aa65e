/*
 * Drives the KeyinWindow program's forms and static helpers against its database and against files
 * in the test output folder. KeyinTests turns every public method declared on Jobs into one theory
 * case and runs it in a fresh AppDomain, passing the job name in and a failure text out through
 * domain data. Each Jobs instance empties the LIB, Ans, ExamScr and CaiScr folders and four score
 * tables, sets ExamArgs as for an English certification, and writes one English and one Chinese
 * paper; Dispose disposes the forms left open. Run lets a job click buttons that open modal boxes
 * and exam forms, answering them from a timer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using KeyinWindow.CHN;
using KeyinWindow.CommonForm;
using KeyinWindow.ENG;
using KeyinWindow.Model;
using Xunit;

// ExamArgs is one static state for the whole program, so these tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class KeyinTests
{
    /// <summary>
    /// DeclaredOnly keeps out the methods inherited from object, and Dispose is dropped by name, so
    /// adding a public method to Jobs adds a test case.
    /// </summary>
    public static IEnumerable<object[]> JobNames =>
        typeof(Jobs).GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly).Where(m => m.Name != "Dispose").Select(m => new object[] { m.Name });

    // The program finds its files as AppDomain.BaseDirectory + name, which needs the trailing separator that the test
    // host's domain lacks; each job runs in a fresh domain based on the output folder, as the program's own would be.
    [Theory, MemberData(nameof(JobNames))]
    public void Job(string name)
    {
        // TrimEnd then "/" leaves exactly one trailing slash whether or not the base directory
        // already ended in one.
        AppDomain domain = AppDomain.CreateDomain(name, null, new AppDomainSetup { ApplicationBase = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory).TrimEnd('/') + "/" });
        try
        {
            // The callback takes no arguments, so the job name travels through the domain's data.
            domain.SetData("job", name);
            domain.DoCallBack(RunJobHere);
            string failure = (string)domain.GetData("failure");
            Assert.True(failure == null, failure);
        }
        finally
        {
            // Unloading in finally discards the domain's static ExamArgs and open forms even when
            // the job failed, so the next job starts clean.
            AppDomain.Unload(domain);
        }
    }

    static void RunJobHere()
    {
        try
        {
            // The using disposes Jobs, and with it any open forms, whether the job returns or
            // throws.
            using (var jobs = new Jobs())
                typeof(Jobs).GetMethod((string)AppDomain.CurrentDomain.GetData("job")).Invoke(jobs, null);
        }
        catch (Exception e)
        {
            // Invoke wraps a job's exception in a TargetInvocationException, so the inner one is
            // reported; only its text crosses back to the test's domain.
            AppDomain.CurrentDomain.SetData("failure", (e.InnerException ?? e).ToString());
        }
    }
}

public class Jobs : IDisposable
{
    static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
    // Folders as the program writes them, with Windows separators (MONO_IOMAP=all).
    static readonly string Lib = Dir + @"LIB\";
    // The answer folder; the forms take it from a drive root (/Ans.belvifen, /Ans.csf), the tests keep it here.
    static readonly string Ans = Dir + @"Ans\";
    static readonly Encoding Big5 = Encoding.GetEncoding("big5");
    const string Eng1 = "The quick brown fox jumps over the lazy dog.\r\nPack my box with five dozen liquor jugs.\r\n";
    const string Eng2 = "How vexingly quick daft zebras jump.\r\nSphinx of black quartz, judge my vow.\r\n";

    public Jobs()
    {
        // Deleting and recreating each folder gives every job empty folders, whatever an earlier
        // job left in them.
        foreach (string d in new[] { Lib, Ans, Dir + "ExamScr", Dir + "CaiScr" })
        {
            if (Directory.Exists(d)) Directory.Delete(d, true);
            Directory.CreateDirectory(d);
        }
        // Every job starts with these four tables empty, so the row counts and Single calls below
        // see only their own rows.
        foreach (string t in new[] { "Personal_Student", "TestScore_Student", "TempScore", "OfflineScore" })
            Db("DELETE FROM " + t);
        // As App.xaml.cs reads the certification argument "EP01,01,A123456789,王小明,5,ENG,5,3,,,<LIB>,,0.5", which opens
        // BasicDataInput (soft version 5); window mode 3 saves under ExamScr.
        ExamArgs.ExamPlaceNo = "EP01"; ExamArgs.ExamNo = "01"; ExamArgs.UserID = "A123456789"; ExamArgs.UserName = "王小明";
        ExamArgs.SeatNo = "5"; ExamArgs.ExamMode = "ENG"; ExamArgs.SoftVersion = "5"; ExamArgs.WindowMode = "3";
        ExamArgs.ExamPaperNo = ""; ExamArgs.ExamTime = ""; ExamArgs.ExamPaperLibPath = Lib;
        ExamArgs.SaveExamFilePath = Dir + @"ExamScr\"; ExamArgs.Deduction = "0.5"; ExamArgs.TestNo = "1"; ExamArgs.ExamIndex = "01";
        ExamArgs.BackupSaveExamFilePath = Ans;
        // An English and a Chinese paper, their .ini giving one minute each.
        File.WriteAllText(Lib + "ENG-0001.LIB", Enc(Eng1 + ".pa\r\n" + Eng2));
        // The English .ini is encoded like its paper, while the Chinese one below is written as
        // plain Big5.
        File.WriteAllText(Lib + "ENG-0001.ini", Enc("E 01 ENG-0001") + "\r\n");
        // Two tests of two lines each; each line of full-width Big5 characters takes two bytes a
        // character, well inside a 64-byte record.
        File.WriteAllBytes(Lib + "CHN-0001.LIB", ChnLib(new[] { "　　第一回第一行", "第一回第二行" }, new[] { "　　第二回第一行", "第二回第二行" }));
        File.WriteAllBytes(Lib + "CHN-0001.ini", Big5.GetBytes("CHN-0001  01\r\n"));
    }

    public void Dispose()
    {
        // ToArray copies the list first, because disposing a form removes it from OpenForms while
        // it is being walked.
        foreach (Form f in Application.OpenForms.Cast<Form>().ToArray()) f.Dispose();
    }

    // The papers' encoding (EnDecrypt.Decrypt reverses it): each character's code times its position and a constant.
    static string Enc(string s)
    {
        var sb = new StringBuilder();
        for (int i = 0; i < s.Length; i++)
        {
            // ASCII keeps its code; any other character has the two bytes of its UTF-16 code
            // swapped, e.g. 'é' (0x00E9) becomes 0xE900, 59648.
            int code = s[i] <= 127 ? s[i] : ((s[i] & 0xFF) << 8) | (s[i] >> 8);
            // The position factor counts from 1, so the third character is multiplied by 3; "R"
            // prints each double so it reads back exactly, and three spaces follow every value.
            sb.Append((code * (i + 1) * 0.894487964315768 * 0.15831564879 / 18.1897345715).ToString("R", CultureInfo.InvariantCulture)).Append("   ");
        }
        return sb.ToString();
    }

    // The CHN .LIB layout: a 64-byte header (byte 2 = 64-byte blocks before test 2's records), then ten Big5 records
    // of 64 bytes a test, with CVL's byte swaps; test 1 from offset 64, test 2 from 12 * 64 - 64 = 704.
    static byte[] ChnLib(string[] test1, string[] test2)
    {
        var bytes = new List<byte>(new byte[64]);
        bytes[2] = 12;
        // Each test is padded with null lines to ten records; a test of more than ten lines would
        // make the array size negative and throw.
        foreach (string line in test1.Concat(new string[10 - test1.Length]).Concat(test2).Concat(new string[10 - test2.Length]))
        {
            // A record starts as 64 spaces and takes the line's Big5 bytes over its start; a line
            // over 64 bytes would throw in CopyTo.
            byte[] r = Enumerable.Repeat((byte)0x20, 64).ToArray();
            Big5.GetBytes(line ?? "").CopyTo(r, 0);
            // Swap goes over every byte, padding included.
            bytes.AddRange(r.Select(Swap));
        }
        return bytes.ToArray();
    }

    /// <summary>
    /// Each range is paired with another of the same width moved by the same amount the other way
    /// (161–205 with 209–253, 48–55 with 56–63, 65–78 with 79–92, 97–110 with 111–124), so Swap
    /// applied twice returns the byte, and bytes outside the ranges stay as they are.
    /// </summary>
    static byte Swap(byte b)
    {
        int c = b;
        if (c > 160 && c < 206) c += 48; else if (c > 208 && c < 254) c -= 48;
        else if (c > 47 && c < 56) c += 8; else if (c > 55 && c < 64) c -= 8;
        else if (c > 64 && c < 79) c += 14; else if (c > 78 && c < 93) c -= 14;
        else if (c > 96 && c < 111) c += 14; else if (c > 110 && c < 125) c -= 14;
        return (byte)c;
    }

    /// <summary>
    /// Every statement goes through Fill, which opens and closes the connection itself; DELETE and
    /// INSERT just return an empty table. OleDb binds the "?" parameters by position, in the order
    /// given.
    /// </summary>
    static DataTable Db(string sql, params object[] values)
    {
        using (var cn = new OleDbConnection(ExamArgs.dbconbuilder.ConnectionString))
        {
            var cm = new OleDbCommand(sql, cn);
            foreach (object v in values) cm.Parameters.AddWithValue("?", v);
            var dt = new DataTable();
            new OleDbDataAdapter(cm).Fill(dt);
            return dt;
        }
    }

    static T Field<T>(object o, string name)
    {
        // GetField finds only private fields declared on the object's own class; a wrong name
        // returns null and throws here.
        return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    // Whether the last exam form that took an answer offered its end button.
    static bool endButtonEnabled;

    // Runs act while a timer answers every message box with OK (its text kept) and, once an exam form takes
    // input, types the answer into it; the form ends the test when its time is up. After three minutes it closes all.
    static List<string> Run(Action act, string answer = "")
    {
        var boxes = new List<string>();
        // Every form is handled once: Add returns false for a form seen on an earlier tick.
        var seen = new HashSet<Form>();
        // A WinForms timer ticks only while a message loop runs, which the modal boxes and forms
        // opened inside act provide; if act opens nothing modal, the timer is disposed before it
        // ticks.
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        DateTime deadline = DateTime.Now.AddMinutes(3);
        timer.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
            {
                // Past the deadline every open form, the main one included, is closed, and each
                // leaves a "timed out" entry that makes the boxes assertions fail.
                if (DateTime.Now > deadline)
                {
                    boxes.Add("timed out: " + f.Text);
                    f.Close();
                }
                else if (f.GetType().Name == "MessageBoxForm" && seen.Add(f))
                {
                    boxes.Add(Field<string>(f, "msgbox_text"));
                    f.DialogResult = DialogResult.OK;
                }
                else if (f is BaseExamForm x && x.txt_examArea.Enabled && seen.Add(f))
                {
                    x.txt_examArea.Text = answer;
                    endButtonEnabled = x.btn_endExam.Enabled;
                }
            }
        };
        timer.Start();
        // Disposing in finally stops the timer even when act throws, so it cannot tick into the
        // next Run.
        try { act(); } finally { timer.Dispose(); }
        return boxes;
    }

    public void EngCertification_StudentPaperTest1ResumeTest2()
    {
        var form = new BasicDataInput();
        // Showing the form runs its Load, which writes the examinee's row checked below.
        Run(form.Show);
        DataTable student = Db("SELECT ClassNum, CurrentUser FROM Personal_Student WHERE Id=?", "A123456789");
        Assert.Equal("5", student.Rows[0][0].ToString());
        Assert.Equal("英文輸入技能認證", form.Text);
        // Setting the paper number runs the form's check, which fills the test time from the
        // paper's .ini.
        form.cbo_examPaperNolist.Text = "0001";
        Assert.Equal("1", form.txt_TestTime.Text);
        // Set again after the form has loaded, so the answer files land in Ans rather than where
        // the form points them.
        ExamArgs.BackupSaveExamFilePath = Ans;
        List<string> boxes = Run(form.Btn_Test1.PerformClick, Eng1);
        Assert.StartsWith("英文輸入技能認證測驗注意事項", boxes[0]);
        Assert.StartsWith("請按[Enter]鍵開始測驗一", boxes[1]);
        // Soft version 5 ends only when the time is up.
        Assert.False(endButtonEnabled);
        // 0105 is the session-and-seat number that the form also shows in txt_indexSeatNo.
        DataTable row = Db("SELECT Score1, Score2 FROM TestScore_Student WHERE ID=? AND Tno=? AND TestNum=?", "A123456789", "ENG-0001", "0105");
        Assert.True(Convert.ToDouble(row.Rows[0][0]) > 0);
        // Score2 stays null until test 2 is taken.
        Assert.Equal(DBNull.Value, row.Rows[0][1]);
        // The seat and paper kept here are what the second BasicDataInput reads back.
        Assert.Equal(new[] { "0105", "ENG-0001" }, File.ReadAllLines(Ans + "ETest.reg"));
        // Carriage returns are stripped on both sides, so only the typed text is compared, not the
        // line endings.
        Assert.Equal(Eng1.Replace("\r", ""), File.ReadAllText(Ans + "ETEST-1").Replace("\r", ""));
        Assert.True(File.Exists(Dir + @"ExamScr\ETest-1.scr"));
        Assert.True(form.Btn_Test2.Enabled);
        form.Close();

        // Started again after test 1: the same seat and paper rescore test 1 and offer test 2 only.
        var again = new BasicDataInput();
        Run(again.Show);
        Assert.Equal("0105", again.txt_indexSeatNo.Text);
        again.cbo_examPaperNolist.Text = "0001";
        ExamArgs.BackupSaveExamFilePath = Ans;
        // The one box returned is the only reaction: no exam form opens for test 1 again.
        Assert.Equal(new[] { "您測驗一已完成，請進行測驗二！" }, Run(again.Btn_Test1.PerformClick));
        Assert.False(again.Btn_Test1.Enabled);

        boxes = Run(again.Btn_Test2.PerformClick, Eng2);
        Assert.StartsWith("請按[Enter]鍵開始測驗二", boxes.Single());
        // Score2 IS NOT NULL picks the row that test 2 completed.
        row = Db("SELECT Score1, Score2, Score FROM TestScore_Student WHERE ID=? AND Tno=? AND TestNum=? AND Score2 IS NOT NULL", "A123456789", "ENG-0001", "0105");
        Assert.Equal(Eng2.Replace("\r", ""), File.ReadAllText(Ans + "ETEST-2").Replace("\r", ""));
        ConfirmScoreResult confirm = Application.OpenForms.OfType<ConfirmScoreResult>().Single();
        Assert.Same(again, confirm.Owner);
        Assert.Equal(new[] { "0105", "ENG-0001", row.Rows[0][0].ToString(), row.Rows[0][1].ToString(), row.Rows[0][2].ToString() },
            new[] { confirm.indexSeatNo, confirm.examPaperNo, confirm.score1, confirm.score2, confirm.score3 });
        // Soft version 5 uploads nothing (no box from the upload above); English hides the error rates, and the
        // certification offers no report.
        Assert.False(confirm.showErrRates);
        Assert.False(confirm.btn_rpt.Visible);
    }

    public void OfflineScoring_Test1Test2GroupAndMissingAnswer()
    {
        // As App reads "EP01,01,A123456789,王小明,5,ENG,3,4,,600,<LIB>,,0.5".
        ExamArgs.SoftVersion = "3"; ExamArgs.WindowMode = "4"; ExamArgs.ExamTime = "600"; ExamArgs.SaveExamFilePath = "";
        File.WriteAllText(Ans + "ETEST-1", Eng1, Encoding.Unicode);
        File.WriteAllText(Ans + "ETEST-2", Eng2, Encoding.Unicode);
        var form = new OffLineScore();
        Run(form.Show);
        Assert.Equal("英文輸入離線評分", form.Text);
        // What Load reads from the answer folder's ETest.reg (seat 0105, paper ENG-0001) and the paper's .ini.
        ExamArgs.BackupSaveExamFilePath = Ans;
        // The private labels are filled as Load would fill them from ETest.reg.
        Field<Label>(form, "lb_indexSeatNo").Text = "0105";
        Field<Label>(form, "lb_examPaperNo").Text = "ENG-0001";
        ExamArgs.ExamIndex = "01"; ExamArgs.SeatNo = "05"; ExamArgs.ExamPaperNo = "ENG-0001"; ExamArgs.ExamUseTime = "60";

        Assert.Equal(new[] { "測驗一評分完成！" }, Run(Field<Button>(form, "btn_score1").PerformClick));
        ENG_ScoreResult result = Application.OpenForms.OfType<ENG_ScoreResult>().Single();
        Assert.Contains("FileName:ETest-1.scr", result.txt_scoreResult.Text);
        result.Close();
        DataTable row = Db("SELECT Score1, Score2 FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?", "0105", "ENG-0001");
        // After scoring only test 1 the row has no Score2.
        Assert.Equal(DBNull.Value, row.Rows[0][1]);

        Assert.Equal(new[] { "測驗二評分完成！" }, Run(Field<Button>(form, "btn_score2").PerformClick));
        Assert.Contains("FileName:ETest-2.scr", Application.OpenForms.OfType<ENG_ScoreResult>().Single().txt_scoreResult.Text);
        row = Db("SELECT Score1, Score2, Score3 FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?", "0105", "ENG-0001");
        ConfirmScoreResult confirm = Application.OpenForms.OfType<ConfirmScoreResult>().Single();
        Assert.Equal(new[] { row.Rows[0][0].ToString(), row.Rows[0][1].ToString(), row.Rows[0][2].ToString() }, new[] { confirm.score1, confirm.score2, confirm.score3 });
        // Every form but the offline one is closed, so the next Single finds only the form that
        // btn_scoreAll opens.
        foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f != form).ToArray()) f.Close();

        Run(Field<Button>(form, "btn_scoreAll").PerformClick);
        string[] rpt = File.ReadAllLines(Ans + "ENGSCR.RPT");
        // The line after the header starts with seat, first score, first error count and second
        // score; the error count is 0 because ETEST-1 matches the paper's test 1 exactly.
        Assert.Equal(new[] { "0105", row.Rows[0][0].ToString(), "0", row.Rows[0][1].ToString() }, rpt[1].Split('\t').Take(4));
        confirm = Application.OpenForms.OfType<ConfirmScoreResult>().Single();
        Assert.True(confirm.btn_rpt.Visible);
        // The report button shows the whole report file in one message box.
        Assert.Equal(File.ReadAllText(Ans + "ENGSCR.RPT"), Run(confirm.btn_rpt.PerformClick).Single());
        confirm.Close();

        File.Delete(Ans + "ETEST-2");
        // With the answer file gone, scoring test 2 gives one box naming the full missing path.
        Assert.Equal(new[] { "作答檔案不存在！請確認" + Ans + "ETEST-2 檔案是否存在！" }, Run(Field<Button>(form, "btn_score2").PerformClick));
    }

    public void ChnExamForm_ShowsTheTestsPaperAndPunctuationKeys()
    {
        // As BasicDataInput leaves ExamArgs when it opens the form for test 2 of CHN-0001.
        ExamArgs.ExamMode = "CHN"; ExamArgs.ExamPaperNo = "CHN-0001"; ExamArgs.TestNo = "2"; ExamArgs.ExamTime = "60";
        var form = new CHN_ExamForm();
        Run(form.Show);
        // Stopping the form's timer keeps its clock from ending the test while the assertions run.
        form.timer1.Stop();
        Assert.Equal("中文輸入技能認證", form.Text);
        // The label joins the paper and test number: CHN-0001 and test 2 give CHN-0001-2.
        Assert.Equal("CHN-0001-2", form.lb_examPaperNo.Text);
        // Test 2's records, decoded from the CVL-swapped Big5.
        Assert.Equal("　　第二回第一行", Field<ListBox>(form, "lib_examLib").Items.Cast<string>().First().TrimEnd());
        Assert.True(form.txt_examArea.Enabled);
        // The handler is called directly, as no real keystrokes reach the box; each of the ten
        // combinations adds one mark in order, and Tab adds the trailing blanks.
        foreach (Keys k in new[] { Keys.Control | Keys.Oemcomma, Keys.Control | Keys.OemPeriod, Keys.Control | Keys.OemSemicolon,
            Keys.Control | Keys.OemQuotes, Keys.Shift | Keys.Alt | Keys.O, Keys.Shift | Keys.Alt | Keys.I, Keys.Shift | Keys.Alt | Keys.F,
            Keys.Shift | Keys.Alt | Keys.G, Keys.Shift | Keys.Alt | Keys.H, Keys.Shift | Keys.Alt | Keys.J, Keys.Tab })
            form.txt_examArea_KeyDown(form.txt_examArea, new KeyEventArgs(k));
        Assert.Equal("，。；、。、『』「」  ", form.txt_examArea.Text);
    }

    public void CheckTrainScore_JudgesTheNewestPracticePerMode()
    {
        ExamArgs.ExamPaperNo = "P-01";
        // Each case is mode, average, error percent and expected message; CHN with 9 errors gets
        // the plain message and with 10 the extra line, NUM at 89 gets nothing and at 90 passes,
        // and CHN at 29 gets nothing.
        var cases = new[] {
            ("CHN", 40, 9, "恭喜您！您已可以參加範例檢定中心中文輸入測驗"),
            ("CHN", 40, 10, "恭喜您！您已可以參加範例檢定中心中文輸入測驗\n但是錯誤率太高，請再接再勵"),
            ("JPN", 40, 12, "恭喜您！您已可以參加範例檢定中心日文輸入測驗\n但是錯誤率太高，請再接再勵"),
            ("ENG", 30, 50, "恭喜您！您已可以參加範例檢定中心英文輸入測驗"),
            ("NUM", 90, 4, "恭喜您！您已可以參加範例檢定中心數字輸入測驗"),
            ("NUM", 95, 5, "恭喜您！您已可以參加範例檢定中心數字輸入測驗\n但是錯誤率太高，請再接再勵"),
            ("NUM", 89, 0, ""),
            ("CHN", 29, 0, "") };
        foreach (var c in cases)
        {
            ExamArgs.ExamMode = c.Item1;
            // An older row that would pass stays behind the newest.
            Db("INSERT INTO TempScore(ID, ClassNum, Tno, Average, ErrPercen) VALUES (?, ?, ?, 95, 0)", "A123456789", "5", "P-01-1");
            // The Tno is the paper number with "-1" appended.
            Db("INSERT INTO TempScore(ID, ClassNum, Tno, Average, ErrPercen) VALUES (?, ?, ?, ?, ?)", "A123456789", "5", "P-01-1", c.Item2, c.Item3);
            Assert.Equal(c.Item4, CommonFunction.CheckTrainScore());
        }
        Db("DELETE FROM TempScore");
        // With no practice row at all the result is empty.
        Assert.Equal("", CommonFunction.CheckTrainScore());
    }

    public void SetScoreResultArgs_ReadsTodaysRowOfTheSeat()
    {
        ExamArgs.ExamPaperNo = "ENG-0001"; ExamArgs.SeatNo = "05";
        string insert = "INSERT INTO TestScore_Student(ID, Tno, TestNum, Score1, Err1, Score2, Err2, Score, Err, TestDay) VALUES (?, ?, ?, ?, 0, ?, 0, ?, 0, ?)";
        // Only the first row is today's and for seat 0105; the second is yesterday's, the third is
        // for session 02.
        Db(insert, "A123456789", "ENG-0001", "0105", 10, 20, 20, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture));
        Db(insert, "A123456789", "ENG-0001", "0105", 70, 80, 80, DateTime.Now.AddDays(-1).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture));
        Db(insert, "A123456789", "ENG-0001", "0205", 50, 60, 60, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture));
        CommonFunction.SetScoreResultArgs();
        Assert.Equal(new[] { "10", "20", "20" }, new[] { CommonFunction.Score1, CommonFunction.Score2, CommonFunction.Score });
    }

    public void ScoreReads_KeepNoEarlierScoresForASeatWithoutRow()
    {
        ExamArgs.ExamPaperNo = "ENG-0001"; ExamArgs.SeatNo = "06";
        foreach (Action read in new Action[] { CommonFunction.SetScoreResultArgs, CommonFunction.GetOfflineScore })
        {
            // The previous examinee's scores; seat 06 has no row today nor an OfflineScore row.
            CommonFunction.Score1 = CommonFunction.Err1 = CommonFunction.Score2 = CommonFunction.Err2 = CommonFunction.Score = CommonFunction.Err = "10";
            read();
            Assert.Equal(new[] { "", "", "", "", "", "" }, new[] { CommonFunction.Score1, CommonFunction.Err1, CommonFunction.Score2, CommonFunction.Err2, CommonFunction.Score, CommonFunction.Err });
        }
    }

    public void WriteRptFile_WritesTheHeaderOnceThenAppends()
    {
        ExamArgs.WindowMode = "4"; ExamArgs.ExamPaperNo = "ENG-0001";
        // OfflineScore's eight columns are filled by position: seat, paper, then the three score
        // and error pairs.
        Db("INSERT INTO OfflineScore VALUES ('0105', 'ENG-0001', 1, 2, 3, 4, 5, 6)");
        Db("INSERT INTO OfflineScore VALUES ('0106', 'ENG-0001', 7, 8, 9, 10, 11, 12)");
        foreach (string seat in new[] { "05", "06" })
        {
            // Session 01 and seat 05 give the report's seat 0105; seat 06 gives 0106.
            ExamArgs.SeatNo = seat;
            // The same file is written twice: the first call writes the header, the second only
            // appends its line.
            CommonFunction.WriteRptFile(Ans + "ENGSCR.RPT");
        }
        Assert.Equal(new[] { "場次座號\t測驗一成績\t錯誤一\t測驗二成績\t錯誤二\t覆核成績\t錯誤率", "0105\t1\t2\t3\t4\t5\t6", "0106\t7\t8\t9\t10\t11\t12" },
            File.ReadAllLines(Ans + "ENGSCR.RPT"));
    }

    public void CopyScrFiles_TakesEachTestsFilesAndTheSeatsScreenAfterTest2()
    {
        ExamArgs.ExamPaperNo = "ENG-0001"; ExamArgs.SeatNo = "05";
        string to = Dir + @"ExamScr\";
        foreach (string f in new[] { "ETEST-1", "ETest-1.scr", "ETEST-2", "ETest-2.scr", "ESCR0105", "ESCR0106", "ETest.reg", "NTEST-1" })
            File.WriteAllText(Ans + f, f);
        ExamArgs.TestNo = "1";
        // With TestNo 1 only test 1's answer and screen files are copied.
        CommonFunction.CopyScrFiles(Ans, to);
        // Ordinal order puts upper case before lower, so ETEST-1 sorts before ETest-1.scr.
        Assert.Equal(new[] { "ETEST-1", "ETest-1.scr" }, Directory.GetFiles(to).Select(Path.GetFileName).OrderBy(f => f, StringComparer.Ordinal));
        ExamArgs.TestNo = "2";
        CommonFunction.CopyScrFiles(Ans, to);
        // Test 2 adds its own two files and this seat's ESCR0105; the other seat's screen,
        // ETest.reg and the NUM file are never copied.
        Assert.Equal(new[] { "ESCR0105", "ETEST-1", "ETEST-2", "ETest-1.scr", "ETest-2.scr" }, Directory.GetFiles(to).Select(Path.GetFileName).OrderBy(f => f, StringComparer.Ordinal));
    }

    public void EngNumDecrypt_PutsTheTestsSectionFirst()
    {
        // ENG and NUM papers: the test's section first, numMaxgroup counting its lines.
        Assert.Equal(Eng1 + Eng2, EngNumDecrypt.get_answer(Lib + "ENG-0001.LIB", 1));
        Assert.Equal(2, EngNumDecrypt.numMaxgroup);
        Assert.Equal(Eng2 + Eng1, EngNumDecrypt.get_answer(Lib + "ENG-0001.LIB", 2));
        // A missing paper gives an empty string, while a file that is not a paper, such as the
        // .ini, gives "err".
        Assert.Equal("", EngNumDecrypt.get_answer(Lib + "none.LIB", 1));
        Assert.Equal("err", EngNumDecrypt.get_answer(Lib + "ENG-0001.ini", 1));
    }

    public void BasicDataInput_ChecksSeatAndPaper()
    {
        var form = new BasicDataInput();
        Run(form.Show);
        Label message = Field<Label>(form, "txt_message");
        // A three-digit number is refused before any file is looked for.
        form.cbo_examPaperNolist.Text = "001";
        Assert.Equal("不正確的試卷編號！", message.Text);
        form.cbo_examPaperNolist.Text = "0002";
        // A well-formed number with no paper file gets a different message and leaves the test
        // button off.
        Assert.Equal("試卷不存在！", message.Text);
        Assert.False(form.Btn_Test1.Enabled);
        form.cbo_examPaperNolist.Text = "0001";
        Assert.True(form.Btn_Test1.Enabled);
        ExamArgs.BackupSaveExamFilePath = Ans;
        var said = new List<string>();
        // An empty seat, one with a letter and one of three digits each give exactly one box.
        foreach (string seat in new[] { "", "01a5", "105" })
        {
            form.txt_indexSeatNo.Text = seat;
            said.AddRange(Run(form.Btn_Test1.PerformClick));
        }
        Assert.Equal(new[] { "請輸入場次座號！", "場次座號請輸入數字(正整數)！", "請輸入4個數字(正整數)！" }, said);
        // None of these seats passed, so nothing was registered in the answer folder.
        Assert.False(File.Exists(Ans + "ETest.reg"));
    }
}
