using System;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DbConBuilder;
using UploadScore;
using Xunit;

// The teacher-PC stand-in listens on the fixed port 700, so these tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class UploadTests : IDisposable
{
    static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string ExamScr = Path.Combine(Dir, "ExamScr");
    static readonly string Kept = Path.Combine(Dir, "TeacherPC");
    static readonly Encoding Big5 = Encoding.GetEncoding("big5");
    // As KeyinWindow passes it: id, name, index+seat, paper, three score and error pairs, mode, date, computer, deduction.
    const string Arg = "A123456789,王小明,0101,E01,30,1,28,2,29,1.5,ENG,2024/05/01,PC01,0.5";
    /// <summary>
    /// Filled on the process's output thread and read by TeacherLog, so both lock it.
    /// </summary>
    readonly StringBuilder log = new StringBuilder();
    Process teacher;

    /// <summary>
    /// Serializable so a Seen filled in the upload's domain can be copied back through GetData.
    /// </summary>
    [Serializable]
    public class Seen { public string Title, Message, Box; public int Progress; public bool TimedOut; }

    public UploadTests()
    {
        // PC01 matches the computer field in Arg and appears in the EnterMode line the teacher
        // logs.
        Environment.SetEnvironmentVariable("COMPUTERNAME", "PC01");
        foreach (string d in new[] { ExamScr, Kept })
        {
            if (Directory.Exists(d)) Directory.Delete(d, true);
            Directory.CreateDirectory(d);
        }
        Db("DELETE FROM TeacherSet");
        // The upload connects to the host in TeacherSet, here this machine.
        Db("INSERT INTO TeacherSet (HostName) VALUES (?)", "127.0.0.1");
        Db("DELETE FROM Personal_Student");
        Db("INSERT INTO Personal_Student (id, stuname) VALUES (?, ?)", "A123456789", "王小明");
        Db("DELETE FROM TestScore_Student");
        foreach (string tno in new[] { "E01", "N01" })
            Db("INSERT INTO TestScore_Student (id, Tno, IsSended) VALUES (?, ?, False)", "A123456789", tno);
    }

    public void Dispose()
    {
        // Killing and waiting frees port 700 for the next test's teacher process.
        if (teacher != null && !teacher.HasExited) { teacher.Kill(); teacher.WaitForExit(); }
    }

    static object Db(string sql, params object[] values)
    {
        // Opens the program's Csfkeyin.mdb in the output folder with an empty password;
        // ExecuteScalar returns the first column of the first row, or null for statements that
        // return none.
        var b = AccessDbConBuilder.GetBuilderWithPassword("Microsoft.ACE.OLEDB.12.0", "", Path.Combine(Dir, "Csfkeyin.mdb"));
        using (var cn = new OleDbConnection(b.ConnectionString))
        {
            var cm = new OleDbCommand(sql, cn);
            foreach (object v in values) cm.Parameters.AddWithValue("?", v);
            cn.Open();
            return cm.ExecuteScalar();
        }
    }

    // Port 700 is fixed by the code: while another run holds it, the stand-in cannot listen and is started again.
    void StartTeacher(string option = "")
    {
        // The folder is quoted because its path may contain spaces; the option follows it.
        var psi = new ProcessStartInfo(Path.Combine(Dir, "TeacherPC.exe"), "\"" + Kept + "\" " + option)
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, StandardOutputEncoding = Encoding.UTF8 };
        // Sets the child's locale to UTF-8 so the Chinese lines it echoes decode with the UTF-8
        // set above.
        psi.EnvironmentVariables["LANG"] = "C.UTF-8";
        // Each attempt starts a new process; one that exits before saying it listens, as when the
        // port is taken, is retried a second later until 120 seconds pass.
        for (DateTime end = DateTime.Now.AddSeconds(120); ; Thread.Sleep(1000))
        {
            var ready = new ManualResetEventSlim();
            teacher = Process.Start(psi);
            teacher.OutputDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); if (e.Data == "Listening on port 700") ready.Set(); };
            teacher.BeginOutputReadLine();
            while (!ready.IsSet && !teacher.HasExited) Thread.Sleep(50);
            if (ready.IsSet) return;
            Assert.True(DateTime.Now < end, "port 700 stayed busy");
        }
    }

    static void WaitTillNothingListensOn700()
    {
        // A connection succeeds while anything still listens; the SocketException from a refused
        // connection means the port is free.
        for (DateTime end = DateTime.Now.AddSeconds(120); DateTime.Now < end; Thread.Sleep(1000))
            try { new TcpClient("127.0.0.1", 700).Close(); }
            catch (SocketException) { return; }
        Assert.Fail("port 700 stayed busy");
    }

    /// <summary>
    /// Output is split into whole lines without carriage returns, so Assert.Contains compares
    /// complete lines.
    /// </summary>
    string[] TeacherLog() { lock (log) return log.ToString().Split('\n').Select(l => l.TrimEnd('\r')).ToArray(); }

    // Runs UploadScore.exe's Main as KeyinWindow starts it, in a domain based in the program's folder (as a started
    // program is), and reports what its window showed. act: "close" closes the window once its message shows,
    // "cancel" presses the cancel button once the teacher PC says Waiting.
    static Seen Upload(string arg, string act = "")
    {
        // The trailing separator makes the new domain's BaseDirectory end as a started program's
        // does.
        AppDomain domain = AppDomain.CreateDomain("UploadScore", null, new AppDomainSetup { ApplicationBase = Dir + Path.DirectorySeparatorChar });
        domain.SetData("arg", arg);
        domain.SetData("act", act);
        domain.DoCallBack(RunUploadHere);
        var seen = (Seen)domain.GetData("seen");
        AppDomain.Unload(domain);
        return seen;
    }

    static void RunUploadHere()
    {
        var seen = new Seen();
        string act = (string)AppDomain.CurrentDomain.GetData("act");
        // hooked adds the FormClosed handler once; clicked presses cancel once.
        bool hooked = false, clicked = false;
        DateTime deadline = DateTime.Now.AddSeconds(30);
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
            {
                if (f is ShowUploadProcess && !hooked)
                {
                    hooked = true;
                    // The window's title, message and progress are taken as it closes, giving its
                    // final state.
                    f.FormClosed += (o, a) =>
                    {
                        seen.Title = f.Text;
                        seen.Message = f.Controls["lab_message"].Text;
                        seen.Progress = ((ProgressBar)f.Controls["progressBar1"]).Value;
                    };
                }
                // Past 30 seconds every open form is closed and the run is marked timed out.
                if (DateTime.Now > deadline) { seen.TimedOut = true; f.Close(); }
                else if (f.GetType().Name == "MessageBoxForm")
                {
                    seen.Box = (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
                    f.DialogResult = DialogResult.OK;
                }
                else if (act == "close" && f.Controls["lab_message"].Text != "") f.Close();
                else if (act == "cancel" && f.Text.StartsWith("等待傳送中") && !clicked)
                {
                    clicked = true;
                    // Queued with BeginInvoke so the click runs after this Tick handler returns
                    // rather than inside it.
                    f.BeginInvoke(new Action(((Button)f.Controls["cancel_btn"]).PerformClick));
                }
            }
        };
        timer.Start();
        // Calls the assembly's entry point with Arg as the single argument; it returns when Main
        // ends.
        typeof(ShowUploadProcess).Assembly.EntryPoint.Invoke(null, new object[] { new[] { (string)AppDomain.CurrentDomain.GetData("arg") } });
        timer.Dispose();
        AppDomain.CurrentDomain.SetData("seen", seen);
    }

    // Exam files for paper E01, seat 0101: this seat's screen and a test file sized so that the upload's archive
    // has zipSize bytes; beside them files the upload leaves out (another seat, another paper, an old archive).
    static void ExamFiles(int zipSize)
    {
        // These three files share the folder but must stay out of the upload's archive.
        File.WriteAllText(Path.Combine(ExamScr, "ESCR0102"), "other seat");
        File.WriteAllText(Path.Combine(ExamScr, "NSCR0101"), "other paper");
        File.WriteAllText(Path.Combine(ExamScr, "E01_0101_OLD.zip"), "old archive");
        File.WriteAllText(Path.Combine(ExamScr, "ESCR0101"), "screen");
        string test = Path.Combine(ExamScr, "ETEST-1"), probe = Path.Combine(Dir, "probe.zip");
        // A fixed seed makes every run write the same bytes and reach the same sizes.
        var rnd = new Random(1);
        int n = zipSize / 2;
        // Random bytes barely compress, so the archive grows about one for one with n; each try
        // adds the shortfall, e.g. if n = 300 gives a 540-byte archive for zipSize 600, n becomes
        // 360. After five tries it stops even when the size is off, and the size assertion then
        // fails.
        for (int i = 0, size = 0; i < 5 && size != zipSize; i++, n += zipSize - size)
        {
            var bytes = new byte[n];
            rnd.NextBytes(bytes);
            File.WriteAllBytes(test, bytes);
            File.Delete(probe);
            using (var z = ZipFile.Open(probe, ZipArchiveMode.Create))
            {
                z.CreateEntryFromFile(Path.Combine(ExamScr, "ESCR0101"), "ESCR0101");
                z.CreateEntryFromFile(test, "ETEST-1");
            }
            size = (int)new FileInfo(probe).Length;
        }
    }

    [Theory]
    [InlineData(600)]   // under one chunk
    [InlineData(2046)]  // an exact multiple of 1023
    [InlineData(2500)]  // full chunks and a remainder
    public void UploadRunsToEndProcessAndTheTeacherKeepsTheSameBytes(int zipSize)
    {
        ExamFiles(zipSize);
        StartTeacher();
        Seen seen = Upload(Arg);
        Assert.False(seen.TimedOut, string.Join("\n", TeacherLog()));
        Assert.Equal(100, seen.Progress);
        Assert.Equal("檔案上傳完成！", seen.Title);
        // The archive built in ExamScr is deleted after the upload.
        Assert.False(File.Exists(Path.Combine(ExamScr, "E01_0101_A123456789.zip")));
        string kept = Path.Combine(Kept, "E01_0101_A123456789.zip");
        Assert.Equal(zipSize, new FileInfo(kept).Length);
        using (ZipArchive z = ZipFile.OpenRead(kept))
        {
            // Only this seat's screen and test file are in the archive; the other seat, the other
            // paper and the old archive are left out.
            Assert.Equal(new[] { "ESCR0101", "ETEST-1" }, z.Entries.Select(e => e.FullName).OrderBy(x => x, StringComparer.Ordinal));
            foreach (ZipArchiveEntry e in z.Entries)
                using (var ms = new MemoryStream())
                {
                    e.Open().CopyTo(ms);
                    // Each entry's bytes match the file it came from.
                    Assert.Equal(File.ReadAllBytes(Path.Combine(ExamScr, e.FullName)), ms.ToArray());
                }
        }
    }

    [Fact]
    public void CloseSendingMarksTheRowAfterTheScoreLine()
    {
        StartTeacher("CloseSending");
        Seen seen = Upload(Arg);
        Assert.False(seen.TimedOut, string.Join("\n", TeacherLog()));
        // Only the row for the uploaded paper is marked sent; the other paper's row stays unsent.
        Assert.True(Convert.ToBoolean(Db("SELECT IsSended FROM TestScore_Student WHERE id=? AND Tno=?", "A123456789", "E01")));
        Assert.False(Convert.ToBoolean(Db("SELECT IsSended FROM TestScore_Student WHERE id=? AND Tno=?", "A123456789", "N01")));
        Assert.Contains("[EnterMode] OA_Keyin,PC01,A123456789,王小明,,1,,,,,,", TeacherLog());
        // The date field holds today's date, formatted yyyy/MM/dd, not the one in Arg.
        Assert.Equal("[ScoreSendFromClient] OA_Keyin|TestScore|A123456789|王小明|0101|E01|ENG|30|1|28|2|"
            + DateTime.Now.ToString("yyyy/MM/dd") + "|29|1.5|0.5|||PC01|01|",
            File.ReadAllLines(Path.Combine(Kept, "TestScore.txt"), Big5).Single());
    }

    [Fact]
    public void UnknownStudentEntersWithNoUserData()
    {
        StartTeacher("CloseSending");
        Upload("Z999999999,無此人,0101,E01,30,1,28,2,29,1.5,ENG,2024/05/01,PC01,0.5");
        // With no matching student row the EnterMode line still goes out, with only the fields
        // shown here.
        Assert.Contains("[EnterMode] OA_Keyin,", TeacherLog());
    }

    [Fact]
    public void NoTeacherPcSaysItCannotBeReached()
    {
        // Makes sure no teacher process from an earlier test still holds the port.
        WaitTillNothingListensOn700();
        Seen seen = Upload(Arg, "close");
        Assert.False(seen.TimedOut);
        Assert.Equal("無法連線至教師機！請確認教師電腦是否有開啟成績收錄系統！", seen.Message);
    }

    [Fact]
    public void CancelAsksThenClosesWithoutUploading()
    {
        // The teacher replies Waiting and then sleeps 30 seconds, which is when the cancel is
        // pressed.
        StartTeacher("Waiting=30");
        Seen seen = Upload(Arg, "cancel");
        Assert.False(seen.TimedOut);
        Assert.Equal("是否確定取消上傳成績？", seen.Box);
        Assert.NotEqual(100, seen.Progress);
        // Cancelling before the file transfer leaves the teacher's folder without an archive.
        Assert.Empty(Directory.GetFiles(Kept, "*.zip"));
    }
}

public class HandleClientTests
{
    [Fact]
    public void HandleClientAnswersOneMessageOverLoopback()
    {
        var big5 = Encoding.GetEncoding("big5");
        // Port 0 lets the system choose a free port, independent of port 700.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        using (var client = new TcpClient("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port))
        using (TcpClient served = listener.AcceptTcpClient())
        {
            byte[] hello = big5.GetBytes("學生機測試");
            // The message is sent before Communicate runs on this same thread, so its read finds
            // data waiting.
            client.GetStream().Write(hello, 0, hello.Length);
            new HandleClient(served).Communicate();
            var buffer = new byte[100];
            int n = client.GetStream().Read(buffer, 0, buffer.Length);
            // HandleClient answers this one message with a fixed Big5 reply.
            Assert.Equal("主機回傳測試", big5.GetString(buffer, 0, n));
        }
        listener.Stop();
    }
}
