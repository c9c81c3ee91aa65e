// Stand-in for ChnToScore.exe and JpnToScore.exe, the Chinese and Japanese scorers that KeyinWindow starts
// (Model/CommonFunction.cs StartScore) and that are not in this repository. One program, built under both
// names; the name it runs under gives the language: ChnToScore reads CTEST-<TestNo> and stores Keyin CHN,
// JpnToScore reads JTEST-<TestNo> and stores JPN. It reads the comma-separated argument that EngToScore reads,
// counts the characters of the answer in the save folder (white space left out), takes the time used from
// the argument, writes <C|J>TEST-<TestNo>.SCR and .CHK beside the answer (Unicode), and stores the score as
// EngToScore does for the window mode, in Csfkeyin.mdb beside it, or for window mode 5 in ANS.mdb in the save
// folder (through the OleDb stand-in).
// Left out: it does not judge which characters are right, so every character counts and the error count
// and rate are 0 (the .CHK lists no wrong characters).
using System;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Text;

static class ChnJpnToScore
{
    static void Main()
    {
        // ExamPlaceNo,ExamNo,ExamPaperNo,SoftVersion,WindowMode,UserID,UserName,ExamIndex,SeatNo,TestNo,
        // ExamTime,ExamUseTime,Deduction,ExamPaperLibPath,SaveExamFilePath[,Department]
        string[] a = Microsoft.VisualBasic.Interaction.Command().Split(',');
        string paperNo = a[2], mode = a[4], userID = a[5].Trim(), userName = a[6].Trim(), seatNo = a[8], testNo = a[9];
        string sessionSeatNo = a[7] + seatNo;
        double useTime = Convert.ToDouble(a[11]);
        string savePath = a[14].EndsWith("\\") ? a[14] : a[14] + "\\";
        string department = a.Length == 16 ? a[15] : "無";
        string keyin = AppDomain.CurrentDomain.FriendlyName.Substring(0, 3).ToUpper();
        string name = keyin.Substring(0, 1) + "TEST-" + testNo;

        int typed = 0;
        foreach (char c in File.ReadAllText(savePath + name, Encoding.Unicode))
            if (!char.IsWhiteSpace(c)) typed++;
        double score = useTime > 0 ? Math.Ceiling(typed * 60 / useTime) : 0, err = 0;
        string time = (int)(useTime / 60) + "分" + (int)(useTime % 60) + "秒";

        using (var scr = new StreamWriter(savePath + name + ".SCR", false, Encoding.Unicode))
        {
            scr.WriteLine((keyin == "JPN" ? "日文" : "中文") + "輸入評分結果 " + name + "（評分程式替身：只計字數，不判對錯）");
            scr.WriteLine("  總字數 = " + typed + "   錯誤字數 = 0");
            scr.WriteLine("  平均字數 = " + score + "   錯誤率 = " + err + "%   測驗時間:" + time);
        }
        File.WriteAllText(savePath + name + ".CHK", "", Encoding.Unicode);

        var builder = new OleDbConnectionStringBuilder();
        builder.Provider = "Microsoft.Jet.OLEDB.4.0";
        builder.DataSource = mode == "5" ? savePath + "ANS.mdb" : AppDomain.CurrentDomain.BaseDirectory + "Csfkeyin.mdb";
        var cn = new OleDbConnection(builder.ConnectionString);
        var cmd = new OleDbCommand("", cn);
        cn.Open();
        string now = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", DateTimeFormatInfo.InvariantInfo);
        if (mode == "1" || mode == "2")
        {
            Sql(cmd, "Insert into TempScore(ID,StuName,ClassName,ClassNum,Topic,Tno,Keyin,UseTime,TotalChr,RightChr,ErrChr,ErrPercen,Average,TestDate,LocalHostName) Values (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                userID, userName, department, seatNo, mode == "1" ? "文章練習（單）" : "文章練習（雙）", paperNo + "-" + testNo, keyin, time,
                typed, typed, 0, err, score, DateTime.Now.ToString(), Environment.MachineName).ExecuteNonQuery();
        }
        else if (mode == "3" && testNo == "1")
        {
            Sql(cmd, "Insert Into TestScore_Student(StuName,TestNum,Tno,Score1,Err1,SubtractScore,Keyin,TestDay,ID,Localhostname) values(?,?,?,?,?,?,?,?,?,?)",
                userName, sessionSeatNo, paperNo, score, err, a[12], keyin, now, userID, Environment.MachineName).ExecuteNonQuery();
        }
        else if (mode == "3" && testNo == "2")
        {
            // Test 2 completes today's newest test-1 row, keeping the better of the two.
            OleDbDataReader r = Sql(cmd, "select TestDay,Score1,Err1 FROM TestScore_Student WHERE ID=? and Tno=? AND TestNum=? AND Format(TestDay,'yyyy/MM/dd')=? order by TestDay desc",
                userID, paperNo, sessionSeatNo, DateTime.Now.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo)).ExecuteReader();
            bool found = r.Read();
            object testDay = found ? r["TestDay"] : null;
            double score1 = found ? Number(r["Score1"]) : 0, err1 = found ? Number(r["Err1"]) : 0;
            r.Close();
            bool first = score1 > score;
            if (found)
                Sql(cmd, "UPDATE TestScore_Student SET Score2=?,Err2=?,Score=?,Err=? WHERE ID=? AND TestNum=? AND Tno=? AND TestDay=?",
                    score, err, first ? score1 : score, first ? err1 : err, userID, sessionSeatNo, paperNo, testDay).ExecuteNonQuery();
            else
                Sql(cmd, "Insert Into TestScore_Student(StuName,TestNum,Tno,Score2,Err2,Score,Err,SubtractScore,Keyin,TestDay,ID,Localhostname) values(?,?,?,?,?,?,?,?,?,?,?,?)",
                    userName, sessionSeatNo, paperNo, score, err, score, err, a[12], keyin, now, userID, Environment.MachineName).ExecuteNonQuery();
        }
        else if (mode == "4" && testNo == "1")
        {
            Sql(cmd, "DELETE FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?", sessionSeatNo, paperNo).ExecuteNonQuery();
            Sql(cmd, "INSERT INTO OfflineScore(SessionSeatNo,Tno,Score1,Err1)VALUES(?,?,?,?)", sessionSeatNo, paperNo, score, err).ExecuteNonQuery();
        }
        else if (mode == "4" && testNo == "2")
        {
            OleDbDataReader r = Sql(cmd, "SELECT Score1,Err1 FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?", sessionSeatNo, paperNo).ExecuteReader();
            bool found = r.Read();
            double score1 = found ? Number(r["Score1"]) : 0, err1 = found ? Number(r["Err1"]) : 0;
            r.Close();
            bool first = score1 > score;
            Sql(cmd, found ? "UPDATE OfflineScore SET Score2=?, Err2=?, Score3=?, Err3=? WHERE SessionSeatNo=? AND Tno=?"
                    : "INSERT INTO OfflineScore(Score2, Err2, Score3, Err3, SessionSeatNo, Tno)VALUES(?,?,?,?,?,?)",
                score, err, first ? score1 : score, first ? err1 : err, sessionSeatNo, paperNo).ExecuteNonQuery();
        }
        else if (mode == "5" && testNo == "1")
        {
            Sql(cmd, "Delete * from KeyIn where ExamPlaceNo=? and ExamNo=? and UserID=? AND ExamPaperNo=?", a[0], a[1], userID, paperNo).ExecuteNonQuery();
            Sql(cmd, "INSERT INTO Keyin(ExamPlaceNo,ExamNo,UserID,ExamPaperNo,Score1,Err1,ExamDate)VALUES(?,?,?,?,?,?,?)",
                a[0], a[1], userID, paperNo, score, err, now).ExecuteNonQuery();
        }
        else if (mode == "5" && testNo == "2")
        {
            OleDbDataReader r = Sql(cmd, "SELECT Score1,Err1 FROM Keyin WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?", a[0], a[1], userID, paperNo).ExecuteReader();
            bool found = r.Read();
            double score1 = found ? Number(r["Score1"]) : 0, err1 = found ? Number(r["Err1"]) : 0;
            r.Close();
            bool first = score1 > score;
            Sql(cmd, found ? "UPDATE Keyin SET Score2=?, Err2=?, Score=?, Err=?, ExamDate=? WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?"
                    : "INSERT INTO Keyin(Score2,Err2,Score,Err,ExamDate,ExamPlaceNo,ExamNo,UserID,ExamPaperNo)VALUES(?,?,?,?,?,?,?,?,?)",
                score, err, first ? score1 : score, first ? err1 : err, now, a[0], a[1], userID, paperNo).ExecuteNonQuery();
        }
        cn.Close();
    }

    static OleDbCommand Sql(OleDbCommand cmd, string sql, params object[] values)
    {
        cmd.CommandText = sql;
        cmd.Parameters.Clear();
        foreach (object value in values)
            cmd.Parameters.AddWithValue("?", value);
        return cmd;
    }

    static double Number(object value)
    {
        return value is DBNull ? 0 : Convert.ToDouble(value);
    }
}
