using System;
using System.Collections.Generic;

namespace NT318校时工具
{
    /// <summary>
    /// Tracks one outgoing command, its retries and the replies gathered for it.
    /// </summary>
    public class SendNode
    {
        public DateTime SendTime { get; set; }
        public byte[] SendData { get; set; }
        public int SendCount { get; set; }
        public int SendTimeout { get; set; }
        public int SendStatus { get; set; }

        public int RecvStatus { get; set; }
        public List<byte[]> RecvDataList { get; set; } = new List<byte[]>();

        public object ApiReply { get; set; }

        /// <summary>
        /// Reply list and SendCount are kept, so replies from earlier use of the node stay in the list.
        /// </summary>
        public void SetSendData(byte[] Mysenddata)
        {
            SendData = Mysenddata;
            SendTimeout = 1000;
            RecvStatus = 0;
            SendStatus = 0;
        }

        public void AddRecvData(byte[] RecvData)
        {
            if (RecvDataList == null)
                RecvDataList = new List<byte[]>();
            RecvDataList.Add(RecvData);
        }

        /// <summary>
        /// Status 0 means never sent, so it returns true. Sent and unanswered returns true once
        /// SendTimeout ms pass, while SendCount is 0 to 2. At SendCount 3 both statuses become 2, and
        /// from then on it returns false.
        /// </summary>
        public bool NeedResend()
        {
            if (SendStatus == 1 && RecvStatus == 1) return false;
            if (SendStatus == 2) return false;

            if (SendStatus == 1)
            {
                if (SendCount < 3)
                    return SendTime.AddMilliseconds(SendTimeout) < DateTime.Now;
                RecvStatus = 2;
                SendStatus = 2;
                return false;
            }
            return true;
        }

        public void ResendRefresh()
        {
            SendStatus = 1;
            SendCount = SendCount + 1;
            SendTime = DateTime.Now;
        }

        /// <summary>
        /// Setting RecvStatus to 1 makes NeedResend return false for this node.
        /// </summary>
        public void RecvRefresh(byte[] RecvData)
        {
            AddRecvData(RecvData);
            RecvStatus = 1;
        }
    }
}
