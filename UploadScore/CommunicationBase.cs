/*
 * Text messages travel over the client's network stream as Big5 bytes, and raw file bytes are
 * written unchanged. Each call fetches the stream again from the TcpClient and neither closes it
 * nor the client, so the caller owns the connection's lifetime.
 */
using System.Text;
using System.Net.Sockets;

namespace UploadScore
{
    class CommunicationBase
    {
        public void SendMsg(string msg, TcpClient tmpTcpClient)
        {
            NetworkStream ns = tmpTcpClient.GetStream();
            if (ns.CanWrite)
            {
                byte[] sendBytes = Encoding.GetEncoding("big5").GetBytes(msg);
                ns.Write(sendBytes, 0, sendBytes.Length);
            }
        }

        /// <summary>
        /// Reads until the stream has no buffered data left, so a message whose later bytes have
        /// not arrived yet is returned in part; the result is empty if the stream is not readable.
        /// </summary>
        public string ReceiveMsg(TcpClient tmpTcpClient)
        {
            string msg = string.Empty;
            byte[] bytes = new byte[tmpTcpClient.ReceiveBufferSize];
            int count = 0;
            NetworkStream ns = tmpTcpClient.GetStream();
            if (ns.CanRead)
            {
                do
                {
                    // Read blocks until at least one byte arrives, or returns 0 once the peer has
                    // closed, which appends nothing and ends the loop.
                    count = ns.Read(bytes, 0, tmpTcpClient.ReceiveBufferSize);
                    msg += Encoding.GetEncoding("big5").GetString(bytes, 0, count);
                } while (ns.DataAvailable);
            }
            return msg;
        }

        public void SendFile(TcpClient tmpTcpClient, byte[] filebytes)
        {
            NetworkStream ns = tmpTcpClient.GetStream();
            if (ns.CanWrite)
            {
                ns.Write(filebytes, 0, filebytes.Length);
            }
        }
    }
}
