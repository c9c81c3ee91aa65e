/*
 * Serves one accepted connection: it receives one message, prints it to the console and sends back
 * one fixed Big5 reply.
 */
using System;
using System.Net.Sockets;

namespace UploadScore
{
    class HandleClient
    {
        private TcpClient mTcpClient;

        public HandleClient(TcpClient _tmpTcpClient)
        {
            mTcpClient = _tmpTcpClient;
        }

        /// <summary>
        /// On success the connection stays open; any exception closes it and then blocks on console
        /// input.
        /// </summary>
        public void Communicate()
        {
            try
            {
                CommunicationBase cmb = new CommunicationBase();
                string TalkMsg = cmb.ReceiveMsg(mTcpClient);
                Console.WriteLine(TalkMsg + "\n");
                cmb.SendMsg("主機回傳測試", mTcpClient);
            }
            catch
            {
                Console.WriteLine("客戶端強制關閉連線!");
                mTcpClient.Close();
                Console.Read();
            }
        }
    }
}
