// Stand-in for the maker's wyUart library over the form's SerialPort. Mono never raises DataReceived,
// so while the port is open a thread of its own hands what arrives to the callback.
using System;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;

namespace wyUart
{
    public delegate void RecvCallBack(byte[] recvData, int recvLen);

    public class Uart
    {
        private readonly SerialPort mPort;
        private readonly RecvCallBack mCallBack;
        private readonly object mSync = new object();

        public Uart(SerialPort port, RecvCallBack callBack)
        {
            mPort = port;
            mCallBack = callBack;
        }

        public void Refresh(ComboBox box)
        {
            box.Items.Clear();
            box.Items.AddRange(SerialPort.GetPortNames());
            if (box.Items.Count > 0) box.SelectedIndex = 0;
        }

        public bool Open(string name)
        {
            try
            {
                mPort.PortName = name;
                mPort.Open();
            }
            catch (Exception)
            {
                return false;
            }
            new Thread(() =>
            {
                while (mPort.IsOpen)
                {
                    Receive();
                    Thread.Sleep(20);
                }
            }) { IsBackground = true }.Start();
            return true;
        }

        public void Close()
        {
            lock (mSync) mPort.Close();
        }

        public bool IsOpen()
        {
            return mPort.IsOpen;
        }

        public void Send(string text)
        {
            mPort.Write(text);
        }

        public void Receive()
        {
            lock (mSync)
            {
                if (!mPort.IsOpen || mPort.BytesToRead == 0) return;
                byte[] data = new byte[mPort.BytesToRead];
                mCallBack(data, mPort.Read(data, 0, data.Length));
            }
        }

        public string WaitReceDataString(int ms)
        {
            string text = "";
            lock (mSync)
            {
                DateTime end = DateTime.Now.AddMilliseconds(ms);
                while (DateTime.Now < end && !text.EndsWith("\n"))
                {
                    if (mPort.BytesToRead > 0) text += mPort.ReadExisting();
                    else Thread.Sleep(10);
                }
            }
            return text;
        }
    }
}
