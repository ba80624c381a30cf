using System;
using System.Windows.Forms;

namespace NT318校时工具
{
    /// <summary>
    /// The program's entry point, and the IoT API's reply that API_AllocationBarCode deserializes.
    /// </summary>
    public class Program
    {
        public bool IsOk { get; set; }
        public object Message { get; set; }
        public int Status { get; set; }
        public DeviceInfo Response { get; set; }

        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new Form1());
        }
    }

    /// <summary>
    /// The device record in the API's reply: the client id and secret key written to the device.
    /// </summary>
    public class DeviceInfo
    {
        public int ClientId { get; set; }
        public string SecretKey { get; set; }
    }
}
