/*
 * Uploads a student's typing-test result and the related test files to a teacher machine over TCP,
 * and shows progress in a small always-on-top window. On load it picks files under ExamScr, builds
 * a pipe-delimited score record and starts an asynchronous connect. From then on, each finished
 * write posts one read, and the exact reply text chooses the next message. The exchange runs in
 * this order: enter mode, send the score record, zip and name the archive, then stream the archive
 * in 1023-byte chunks that the server acknowledges one by one. One StateObject carries the
 * buffers, file bytes, chunk counters and progress through every callback, and UI updates are
 * marshalled back with BeginInvoke.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.ComponentModel;
using System.Data.Common;
using System.Data.OleDb;
using System.Drawing;
using DbConBuilder;
using System.Data;

namespace UploadScore
{
    public class ShowUploadProcess : Form
    {
        #region 變數
        /// <summary>
        /// Snapshot of fileslist taken at load; ZipFiles hands this array to the compressor.
        /// </summary>
        private string[] files;
        private List<string> fileslist = new List<string>();
        /// <summary>
        /// Set only by ZipFiles, so it stays empty until the ServerReciviedScore reply arrives
        /// after ScoreDataReceive. AcceptFileName, ReadyToAccept and EndProcess all read it later.
        /// </summary>
        private string zipfilepath = string.Empty;
        /// <summary>
        /// Points at Csfkeyin.mdb in the application base directory through the ACE OLE DB
        /// provider; GetUserData and UpdateTestScore_Student both build connections from it.
        /// </summary>
        private DbConnectionStringBuilder dbconstrbuilder = AccessDbConBuilder.GetBuilderWithPassword("Microsoft.ACE.OLEDB.12.0",
            "<db-password>", AppDomain.CurrentDomain.BaseDirectory + "Csfkeyin.mdb");
        private static IPAddress ipa;
        /// <summary>
        /// Score record built once in the Load handler; it is sent after EnterSeccess, and again if
        /// ServerReciviedScore arrives before ScoreDataReceive.
        /// </summary>
        private StringBuilder sb = new StringBuilder();
        private BackgroundWorker bkw = new BackgroundWorker();
        /// <summary>
        /// The same client is closed by the cancel button and by the error paths, and is reached
        /// from the callbacks through StateObject.Client.
        /// </summary>
        private TcpClient tcpClient = new TcpClient();
        /// <summary>
        /// Per-connection state passed as AsyncState to every callback; the Load handler creates
        /// exactly one instance.
        /// </summary>
        internal class StateObject
        {
            public readonly TcpClient Client;
            /// <summary>
            /// Chunk size for the file upload only; reads use Buffer, whose length comes from the
            /// client's ReceiveBufferSize.
            /// </summary>
            public readonly Int32 BufferSize = 1023;
            public readonly byte[] Buffer;
            public String ReceiveMsg = String.Empty;
            public String SendMsg = String.Empty;
            /// <summary>
            /// Whole archive, filled on ReadyToAccept; scount is the chunk total, remainder the
            /// size of the last chunk, and index the next chunk to send.
            /// </summary>
            public byte[] filebytes;
            public Int32 remainder;
            public Int32 scount;
            public Int32 index = 0;
            public Int32 progressPercent = 0;
            /// <summary>
            /// Set by ScoreDataReceive; decides whether ServerReciviedScore starts the file upload
            /// or resends the score record.
            /// </summary>
            public Boolean isSendScoreData;
            public StateObject(TcpClient client)
            {
                this.Client = client;
                Buffer = new Byte[client.ReceiveBufferSize];
            }
        }
        private CommunicationBase cb = new CommunicationBase();

        private System.ComponentModel.IContainer components = null;
        private Button cancel_btn;
        private ProgressBar progressBar1;
        private Label lab_message;
        #endregion
        #region 視窗初始化
        public ShowUploadProcess()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Positions the window, gathers the files, builds the score record and starts the connect;
        /// any exception here closes the client and shows the cannot-connect text.
        /// </summary>
        private void ShowUploadProcess_Load(object sender, EventArgs e)
        {
            try
            {
                Point winPos = new Point();
                Rectangle rect = Screen.PrimaryScreen.WorkingArea;
                // Centred horizontally, for example a 1920-wide working area and a 630-wide form
                // give X = 960 - 315 = 645; vertically the form sits two form heights above the
                // working-area bottom.
                winPos.X = (rect.Width / 2) - (this.Width / 2);
                winPos.Y = Screen.PrimaryScreen.WorkingArea.Bottom - (this.Height * 2);
                this.Location = winPos;
                //測驗檔、畫面
                string[] filess = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "ExamScr\\", 
                                                                                  ExamArgs.ExamPaperNo.Substring(0, 1) + "*.*");
                foreach (string file in filess)
                {
                    // Screen files (letter + "SCR") are kept only when the name is exactly letter
                    // + "SCR" + seat number, which drops other seats' files; other files are kept
                    // unless the path contains ".zip", so earlier archives are not zipped again.
                    if (file.Contains(ExamArgs.ExamPaperNo.Substring(0, 1) + "SCR"))
                    {
                        if (Path.GetFileName(file) == ExamArgs.ExamPaperNo.Substring(0, 1) + "SCR" + ExamArgs.ExamIndexSeatNo)
                        {
                            this.fileslist.Add(file);
                        }
                    }
                    else if (!file.Contains(".zip"))
                    {
                        this.fileslist.Add(file);
                    }
                }
                files = this.fileslist.ToArray();

                sb.Append("TestScore|" + ExamArgs.UserID + "|");//TestScore|stuid|
                sb.Append(ExamArgs.UserName + "|");// TestScore|stuid|stuname|
                sb.Append(ExamArgs.ExamIndexSeatNo + "|");// TestScore|stuid|stuname|IndexSeatNo|
                sb.Append(ExamArgs.ExamPaperNo + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|
                sb.Append(ExamArgs.keyinMode + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|
                sb.Append(ExamArgs.Score1 + "|");// TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|
                sb.Append(ExamArgs.Err1 + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|
                sb.Append(ExamArgs.Score2 + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|score1|err1|Score2|
                sb.Append(ExamArgs.Err2 + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|Score2|Err2|
                sb.Append(DateTime.Now.ToString("yyyy/MM/dd") + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|Score2|Err2|testday|
                sb.Append(ExamArgs.Score3 + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|Score2|Err2|testday|$score|
                sb.Append(ExamArgs.Err3 + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|Score2|Err2|testday|$score|$errRate|
                sb.Append(ExamArgs.TestRates + "|");//TestScore|stuid|stuname|IndexSeatNo|$testpaperNo|keyinMode|Score1|Err1|Score2|Err2|testday|$score|$errRate|Testrates|
                // Adds an empty field between TestRates and the computer name.
                sb.Append("||");
                sb.Append(System.Environment.GetEnvironmentVariable("COMPUTERNAME") + "|");
                // Last field is the first two characters of the seat number, so a seat number
                // shorter than two characters throws here.
                sb.Append(ExamArgs.ExamIndexSeatNo.Substring(0, 2) + "|");

                StateObject state = new StateObject(tcpClient);
                // GetUserData returns an empty string when the student row is not found, and the
                // message then ends right after "OA_Keyin,".
                state.SendMsg = "[EnterMode] OA_Keyin," + GetUserData();

                // If ServerIP parses as an address it is used directly; otherwise the catch passes
                // the raw string to the host-name overload. Both use port 700.
                try
                {
                    ipa = IPAddress.Parse(ExamArgs.ServerIP);
                    tcpClient.BeginConnect(ipa, 700, new AsyncCallback(EndConnectCallback), state);                  
                }
                catch (Exception)
                {
                    tcpClient.BeginConnect(ExamArgs.ServerIP, 700, new AsyncCallback(EndConnectCallback), state);
                }
            }
            catch (Exception)
            {
                if (tcpClient != null)
                {
                    tcpClient.Close();
                }
                DisplayResults(0, "無法連線至教師機！");

            }
        }
        #endregion
        #region TCP 非同步通訊
        /// <summary>
        /// 建立一個非同步TCP連線,用於傳送成績資料
        /// </summary>
        private void EndConnectCallback(IAsyncResult ar)
        {
            // Finishes the connect and sends the enter-mode message as Big5; its write completion
            // goes to EndWriteCallback, which starts the reply loop.
            StateObject state = (StateObject)ar.AsyncState;
            TcpClient client = state.Client;
            NetworkStream stream = null;
            try
            {
                client.EndConnect(ar);
                if (client.Connected)
                {
                    stream = client.GetStream();
                    if (stream.CanWrite)
                    {
                        Byte[] msg = Encoding.GetEncoding("big5").GetBytes(state.SendMsg);
                        stream.BeginWrite(msg, 0, msg.Length, new AsyncCallback(EndWriteCallback), state);
                    }
                }
            }
            catch (Exception ex)
            {
                // On failure the stream and client are closed, the error goes to the title bar,
                // and a hint to start the teacher's receiving system goes to the label.
                if (stream != null)
                {
                    stream.Flush();
                    stream.Close();
                }
                client.Close();
                DisplayResults(state.progressPercent, string.Format("發生錯誤：(error: {0})", ex.Message));
                NoConnection("無法連線至教師機！請確認教師電腦是否有開啟成績收錄系統！");
            }
        }
        /// <summary>
        /// 傳送資料至主機之程序
        /// </summary>
        private void EndWriteCallback(IAsyncResult ar)
        {           
            // Every write, whether a message or a file chunk, ends here and posts exactly one
            // read, so the exchange alternates strictly between one send and one reply.
            StateObject state = (StateObject)ar.AsyncState;
            TcpClient client = state.Client;
            NetworkStream stream = null;

            try
            {
                stream = client.GetStream();
                stream.EndWrite(ar); //傳送結束點
                if (stream.CanRead)
                {
                    //因為傳送後等待接收主機回覆，所以用BeginRead
                    stream.BeginRead(state.Buffer, 0, state.Buffer.Length, new AsyncCallback(EndReadCallback), state);
                }
            }
            catch (Exception ex)
            {
                if (stream != null)
                {
                    stream.Flush();
                    stream.Close();
                }
                client.Close();
                DisplayResults(state.progressPercent, string.Format("發生錯誤：(error: {0})", ex.Message));
            }
        }
        /// <summary>
        /// 接收主機送來資訊
        /// </summary>
        private void EndReadCallback(IAsyncResult ar)
        {
            // Decodes one server reply, sends the matching next step, then posts the next read.
            StateObject state = (StateObject)ar.AsyncState;
            TcpClient client = state.Client;
            NetworkStream stream = null;
            try
            {
                if (client.Connected)
                {
                    stream = client.GetStream();
                    int bytesRead = stream.EndRead(ar);
                    // A zero-byte read means the server closed the connection; no further read is
                    // posted and the exchange stops.
                    if (bytesRead > 0)
                    {
                        // 接收主機給的msg
                        state.ReceiveMsg = Encoding.GetEncoding("big5").GetString(state.Buffer, 0, bytesRead);
                        switch (state.ReceiveMsg)
                        {
                            case "EnterSeccess":
                                AsynSendMsgToServer("[ScoreSendFromClient] OA_Keyin|" + sb.ToString(), stream, state);
                                break;
                            case "ScoreDataReceive":
                                state.isSendScoreData = true;
                                AsynSendMsgToServer("ClientReadyToSendScoreFile", stream, state);
                                break;
                            case "Waiting":
                                DisplayResults(0, "等待傳送中!.....已進入教師檔案傳送排程，請稍候！請勿關閉視窗!!");
                                break;
                            case "CloseSending":
                                // Marks the record as sent in the local database, then closes the
                                // connection and the form.
                                UpdateTestScore_Student();
                                client.Close();
                                CloseForm();                               
                                break;
                            case "ServerReciviedScore":
                                if (state.isSendScoreData)
                                {
                                    // Compression runs on the callback thread and includes the
                                    // one-second sleep in ZipFiles, so the next send waits for the
                                    // archive to exist.
                                    ZipFiles();
                                    DisplayResults(0, "目前正在繳交測驗檔案至 " + ExamArgs.ServerIP);
                                    AsynSendMsgToServer("SendFile", stream, state);
                                }
                                else
                                {
                                    AsynSendMsgToServer("[ScoreSendFromClient] OA_Keyin|" + sb.ToString(), stream, state);
                                }
                                break;
                            case "AcceptFile":
                                AsynSendMsgToServer("SendFileName", stream, state);
                                break;
                            case "AcceptFileName":
                                // Sends only the part of the archive path after the last
                                // backslash.
                                AsynSendMsgToServer(zipfilepath.Substring(zipfilepath.LastIndexOf("\\") + 1), stream, state);
                                break;
                            case "GetFileName":
                                AsynSendMsgToServer("OpenFileToWrite,"+ExamArgs.ExamIndexSeatNo, stream, state);
                                break;
                            case "ReadyToAccept":
                                // The archive is read into memory once; later chunk commands slice
                                // this array.
                                state.filebytes = File.ReadAllBytes(zipfilepath);
                                AsynSendMsgToServer("Command-Take", stream, state);
                                break;
                            case "GetCommand-Take":
                                // Chunk count rounds up, so a 2500-byte archive gives scount =
                                // ceil(2500 / 1023) = 3 and remainder = 2500 % 1023 = 454; chunks
                                // start at offsets 0, 1023 and 2046, and the last one carries 454
                                // bytes; an exact multiple of 1023 ends with a full chunk.
                                double dcount = Math.Ceiling(state.filebytes.Length / Convert.ToDouble(state.BufferSize));
                                state.remainder = state.filebytes.Length % state.BufferSize;
                                state.scount = Convert.ToInt32(dcount);
                                // Guards against a Command-Take reply that comes after every chunk
                                // has already been sent.
                                if (state.index < state.scount)
                                {
                                    // An archive shorter than 1023 bytes gives scount = 1 and is
                                    // sent in a single write.
                                    if (state.filebytes.Length < state.BufferSize)
                                    {
                                        AsynSendFileToServer(state.filebytes, stream, state);
                                    }
                                    else
                                    {
                                        if (state.index == (state.scount - 1))
                                        {
                                            // A remainder of 0 means the length is an exact
                                            // multiple of 1023, so the last chunk is a full 1023
                                            // bytes.
                                            if (state.remainder == 0)
                                            {
                                                state.remainder = state.BufferSize;
                                            }
                                            byte[] remaindata = new byte[state.remainder];
                                            System.Array.Copy(state.filebytes, state.index * state.BufferSize, remaindata, 0, state.remainder);
                                            AsynSendFileToServer(remaindata, stream, state);
                                        }
                                        else
                                        {
                                            // Every chunk before the last one is a full 1023-byte
                                            // chunk taken at offset index * 1023.
                                            byte[] data = new Byte[state.BufferSize];
                                            System.Array.Copy(state.filebytes, state.index * state.BufferSize, data, 0, data.Length);
                                            AsynSendFileToServer(data, stream, state);
                                        }
                                    }
                                }
                                break;
                            case "GetBinaryData":

                                // Each GetBinaryData acknowledges one chunk, so index counts the
                                // confirmed chunks.
                                state.index++;

                                if (state.index != state.scount)
                                {
                                    AsynSendMsgToServer("Command-Take", stream, state);
                                    // Progress is rounded up; with scount = 3, index 1 gives
                                    // ceil(33.3) = 34 and index 2 gives 67. The bar only reaches
                                    // 100 at EndProcess.
                                    state.progressPercent=Convert.ToInt32(Math.Ceiling(Convert.ToDouble(state.index) / state.scount * 100));
                                    DisplayResults(state.progressPercent, "檔案上傳 " + state.progressPercent + "%");
                                }
                                else
                                { 
                                    AsynSendMsgToServer("TheEnd", stream, state);
                                }
                                break;
                            case "TheEnd":
                                AsynSendMsgToServer("FileSendedSucess", stream, state);
                                break;
                            case "EndProcess":
                                // Deletes the local archive, then sets progress to 100, which
                                // makes DisplayResults close the form.
                                if (System.IO.File.Exists(zipfilepath))
                                { 
                                    System.IO.File.Delete(zipfilepath);
                                }
                                DisplayResults(100, "檔案上傳完成！");
                                stream.Flush();
                                stream.Close();
                                client.Close();
                                break;
                        }
                        // Re-arms the read after each reply except EndProcess, because that case
                        // has already closed the stream.
                        if (state.ReceiveMsg != "EndProcess" && stream.CanRead)
                            stream.BeginRead(state.Buffer, 0, state.Buffer.Length, new AsyncCallback(EndReadCallback), state);
                    }
                }
            }
            catch (Exception ex)
            {
                if (stream != null)
                {
                    stream.Flush();
                    stream.Close();
                }
                client.Close();
                DisplayResults(state.progressPercent, ex.Message);
            }
        }
        /// <summary>
        /// 非同步通訊，通知伺服器資訊
        /// </summary>
        /// <param name="str">傳遞訊息的字串</param>
        /// <param name="stream">NetworkStream</param>
        /// <param name="state">內部類別</param>
        private void AsynSendMsgToServer(string str, NetworkStream stream, StateObject state)
        {
            // Stores the text in SendMsg and writes it as Big5; its completion goes through
            // EndWriteCallback, which then waits for the reply.
            state.SendMsg = str;
            Byte[] msg = Encoding.GetEncoding("big5").GetBytes(str);
            stream.BeginWrite(msg, 0, msg.Length, new AsyncCallback(EndWriteCallback), state);
        }
        /// <summary>
        /// 非同步通訊，通知伺服器傳遞檔案
        /// </summary>
        private void AsynSendFileToServer(byte[] data, NetworkStream stream, StateObject state)
        {
            // Writes raw chunk bytes with no encoding; the same write-then-read cycle waits for
            // GetBinaryData.
            stream.BeginWrite(data, 0, data.Length, new AsyncCallback(EndWriteCallback), state);
        }
        #endregion
        #region 更新進度條畫面
        /// <summary>
        /// 因為跨執行緒時，會無法顯示進度條顯示至畫面上，代理之方法來通知，呼叫設定進度條資料
        /// </summary>
        private void NoConnection(string msg)
        {
            // Callbacks run off the UI thread, so the call is re-posted to the form's thread
            // before the label is touched.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<string>(NoConnection), msg);
            }
            else
            {
                this.lab_message.Text = msg;
            }          
        }
        /// <summary>
        /// Writes the text to the title bar and sets the bar; percent must stay within the bar's
        /// 0–100 range, and reaching 100 closes the form.
        /// </summary>
        private void DisplayResults(Int32 percent ,string text)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<Int32,string>(DisplayResults), percent, text);
            }
            else
            {
                this.Text = text;
                progressBar1.Value = percent;
                if (progressBar1.Value == 100)
                {
                    this.Close();
                }
            }
        }
        #endregion
        #region 更新TestScore_Studetn的IsSending欄位，允許教師端傳輸測驗檔案
        /// <summary>
        ///  第一階段完成時，更新TestScore_Studetn的IsSending欄位，允許教師端傳輸測驗檔案
        /// </summary>
        private void UpdateTestScore_Student()
        {
            // OLE DB fills the ? placeholders in the order the parameters are added, and their
            // names are ignored; null ids become empty strings. This runs on the callback thread.
            OleDbConnection OleDBconn = new OleDbConnection(this.dbconstrbuilder.ConnectionString);
            OleDbCommand dcmd = new OleDbCommand("Update TestScore_Student set IsSended=True,Uploadday=Now() where id=? AND Tno=?", OleDBconn);
            dcmd.Parameters.AddWithValue("@id", ExamArgs.UserID ?? string.Empty);
            dcmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo ?? string.Empty);
            OleDBconn.Open();
            dcmd.ExecuteNonQuery();
            OleDBconn.Close();
        }
        #endregion
        #region CloseForm方法
        /// <summary>
        /// Closes the form on the UI thread, re-posting itself when called from a callback.
        /// </summary>
        private void CloseForm()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(CloseForm));
            }
            else
            {
                this.Close();
            }
        }
        #endregion
        #region 壓縮檔案
        private void ZipFiles()
        {
            // Builds a zip-format archive through the SevenZip wrapper.
            SevenZip.SevenZipCompressor com = new SevenZip.SevenZipCompressor();
            com.ArchiveFormat = SevenZip.OutArchiveFormat.Zip;
            // ExamPaperNo needs at least three characters; for example, paper "ABC12", seat "0105"
            // and user "s1" give ExamScr\ABC_0105_s1.zip.
            zipfilepath = AppDomain.CurrentDomain.BaseDirectory + "ExamScr\\" + ExamArgs.ExamPaperNo.Substring(0, 3) + "_" + ExamArgs.ExamIndexSeatNo + "_" + ExamArgs.UserID + ".zip";
            // An archive left from an earlier run is deleted first, so the new one holds only the
            // current files.
            if (File.Exists(zipfilepath))
            {
                File.Delete(zipfilepath);
            }
            Thread.Sleep(1000);
            com.CompressFiles(zipfilepath, files);
        }
        #endregion
        #region 取得考生資料
        /// <summary>
        /// 取得考生資料，用於判別考生是否有被老師端加入測驗程序
        /// </summary>
        /// <returns></returns>
        private string GetUserData()
        {
            // Looks the student up by id and name; a match yields a comma-separated line, and no
            // match returns an empty string.
            string retStudata = string.Empty;
            OleDbConnection OleDBconn = new OleDbConnection(this.dbconstrbuilder.ConnectionString);
            OleDbCommand dbcmd = new OleDbCommand("select * from Personal_Student where id=? and stuname=?", OleDBconn);
            dbcmd.Parameters.AddWithValue("@id", ExamArgs.UserID ?? string.Empty);
            dbcmd.Parameters.AddWithValue("@stuname", ExamArgs.UserName ?? string.Empty);
            DataTable dt = new DataTable();
            OleDbDataAdapter da = new OleDbDataAdapter(dbcmd);
            da.Fill(dt);
            if (dt.Rows.Count > 0)
            {
                // Computer name, id and name, followed by fixed fields: empty, 1, then six empty.
                retStudata = System.Environment.GetEnvironmentVariable("COMPUTERNAME") +","+ ExamArgs.UserID + "," + ExamArgs.UserName + ",,1,,,,,,";
            }
            return retStudata;
        }
        #endregion
        #region 取消上傳
        /// <summary>
        /// After the user confirms, closes the connection and the form; declining leaves the upload
        /// running.
        /// </summary>
        private void cancel_btn_Click(object sender, EventArgs e)
        {
            DialogResult result = MessageBox.Show("是否確定取消上傳成績？", "cancel", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning);
            if (result == DialogResult.OK)
            {
                if (tcpClient != null)
                {
                    tcpClient.Close();
                }
                this.Close();
            }
        }
        #endregion
        #region 釋放資源
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion
        #region 畫面配置
        /// <summary>
        /// cancel_btn is the form's CancelButton, so Esc also triggers it, and with ControlBox off
        /// it is the only close control on the window; the Load handler is wired here.
        /// </summary>
        private void InitializeComponent()
        {
            this.cancel_btn = new Button();
            this.progressBar1 = new ProgressBar();
            this.lab_message = new Label();
            this.SuspendLayout();
            // 
            // cancel_btn
            // 
            this.cancel_btn.DialogResult = DialogResult.Cancel;
            this.cancel_btn.Font = new Font("微軟正黑體", 12F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(136)));
            this.cancel_btn.Location = new Point(491, 12);
            this.cancel_btn.Name = "cancel_btn";
            this.cancel_btn.Size = new Size(90, 32);
            this.cancel_btn.TabIndex = 3;
            this.cancel_btn.Text = "取消上傳";
            this.cancel_btn.UseVisualStyleBackColor = true;
            this.cancel_btn.Click += new EventHandler(this.cancel_btn_Click);
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new Point(21, 12);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new Size(450, 32);
            this.progressBar1.TabIndex = 2;
            // 
            // lab_message
            // 
            this.lab_message.AutoSize = true;
            this.lab_message.Font = new Font("新細明體", 14.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(136)));
            this.lab_message.ForeColor = Color.Red;
            this.lab_message.Location = new Point(21, 62);
            this.lab_message.Name = "lab_message";
            this.lab_message.Size = new Size(0, 19);
            this.lab_message.TabIndex = 4;
            // 
            // ShowUploadProcess
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.cancel_btn;
            this.ClientSize = new Size(614, 95);
            this.ControlBox = false;
            this.Controls.Add(this.lab_message);
            this.Controls.Add(this.cancel_btn);
            this.Controls.Add(this.progressBar1);
            this.Name = "ShowUploadProcess";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "成績上傳";
            this.TopMost = true;
            this.Load += new EventHandler(this.ShowUploadProcess_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
