// Stand-in for the teacher PC's score-collecting program, which is not in this repository: a console program
// that listens on TCP port 700 and answers UploadScore's messages in the order ShowUploadProcess expects, its
// CloseSending and Waiting options (below) choosing the reply to the score line and to the file offer; each
// reply is written alone and Big5-encoded. It keeps what it receives in its folder: each score line appended to
// TestScore.txt, and the uploaded file under the name the client gave; every message is echoed to the console.
// Usage: TeacherPC.exe [folder] [CloseSending | Waiting=seconds]
//   CloseSending  answers the score line with CloseSending (the client marks TestScore_Student.IsSended and ends)
//   Waiting=N     answers ClientReadyToSendScoreFile with Waiting, then after N seconds with ServerReciviedScore
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

static class TeacherPC
{
    static readonly Encoding Big5 = Encoding.GetEncoding("big5");

    static void Main(string[] args)
    {
        string folder = args.Length > 0 ? args[0] : ".";
        bool closeSending = Array.IndexOf(args, "CloseSending") >= 0;
        string waiting = Array.Find(args, a => a.StartsWith("Waiting="));
        Directory.CreateDirectory(folder);
        TcpListener listener = new TcpListener(IPAddress.Any, 700);
        listener.Start();
        Console.WriteLine("Listening on port 700");
        while (true)
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                try
                {
                    Serve(client.GetStream(), folder, closeSending, waiting == null ? 0 : Math.Max(1, int.Parse(waiting.Substring(8))));
                }
                catch (IOException ex)
                {
                    Console.WriteLine("Connection lost: " + ex.Message);
                }
            }
            Console.WriteLine("Client closed");
        }
    }

    static void Serve(NetworkStream ns, string folder, bool closeSending, int waitSeconds)
    {
        byte[] buffer = new byte[8192];
        string lastReply = string.Empty;
        string fileName = null;
        FileStream file = null;
        int count;
        while ((count = ns.Read(buffer, 0, buffer.Length)) > 0)
        {
            string msg = Big5.GetString(buffer, 0, count);
            string reply;
            if (lastReply == "GetCommand-Take")
            {
                // One read is one chunk: the client sends nothing more until it has this reply.
                file.Write(buffer, 0, count);
                Console.WriteLine("Chunk of " + count + " bytes");
                reply = "GetBinaryData";
            }
            else if (lastReply == "AcceptFileName")
            {
                Console.WriteLine(msg);
                fileName = Path.GetFileName(msg);
                reply = "GetFileName";
            }
            else
            {
                Console.WriteLine(msg);
                if (msg.StartsWith("[EnterMode]"))
                    reply = "EnterSeccess";
                else if (msg.StartsWith("[ScoreSendFromClient]"))
                {
                    File.AppendAllText(Path.Combine(folder, "TestScore.txt"), msg + Environment.NewLine, Big5);
                    reply = closeSending ? "CloseSending" : "ScoreDataReceive";
                }
                else if (msg == "ClientReadyToSendScoreFile")
                {
                    if (waitSeconds > 0)
                    {
                        Send(ns, "Waiting");
                        Thread.Sleep(waitSeconds * 1000);
                    }
                    reply = "ServerReciviedScore";
                }
                else if (msg == "SendFile")
                    reply = "AcceptFile";
                else if (msg == "SendFileName")
                    reply = "AcceptFileName";
                else if (msg.StartsWith("OpenFileToWrite,"))
                {
                    file = File.Create(Path.Combine(folder, fileName));
                    reply = "ReadyToAccept";
                }
                else if (msg == "Command-Take")
                    reply = "GetCommand-Take";
                else if (msg == "TheEnd")
                {
                    file.Close();
                    Console.WriteLine("Kept " + Path.Combine(folder, fileName));
                    reply = "TheEnd";
                }
                else if (msg == "FileSendedSucess")
                    reply = "EndProcess";
                else
                    continue;
            }
            Send(ns, reply);
            lastReply = reply;
        }
        if (file != null)
            file.Close();
    }

    static void Send(NetworkStream ns, string reply)
    {
        byte[] bytes = Big5.GetBytes(reply);
        ns.Write(bytes, 0, bytes.Length);
        Console.WriteLine("  -> " + reply);
    }
}
