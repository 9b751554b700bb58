/*
 * A WinForms tool that drives a sensor device over a serial port with AT commands, shows its three
 * readings and calibrates each one. Opening the port starts timer_read, which polls with
 * AT+SENVAL=? every two seconds. Replies arrive on the SerialPort event thread, reach
 * UartRecvCallBack, and have the text after "Sensor Data = " handed to UpdateValue, which moves
 * onto the UI thread to fill the three reading boxes. Each calibrate button pauses polling, sends
 * one command, waits up to a second for an OK, then sends AT+SAVE and a fresh read before polling
 * resumes. A separate timerCheckVer compares a downloaded version config with a local copy and may
 * launch an external updater.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO.Ports;
using System.Text;
using System.Threading;
using System.Diagnostics;
using wyCommon;
using wyLog;
using wyProfile;
using wyUpgrade;
using wyUart;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using System.Linq;
using System.IO;

namespace calibration
{
    /// <summary>
    /// Implements IMessageFilter so it sees messages from the application's message loop before
    /// dispatch; the constructor registers it.
    /// </summary>
    public class calibration : DevExpress.XtraEditors.XtraForm, IMessageFilter
    {
        #region 自定义成员变量

        /// <summary>
        /// The constructor appends SW_VER_NAME to this to form the window title.
        /// </summary>
        private const string TITLE_NAME = "V3版 校准工具  V";

        #region 版本检测升级相关
        /// <summary>
        /// Compared in timerCheckVer_Tick with AppVerCode from the downloaded config; a larger
        /// remote value leads to the upgrade prompt.
        /// </summary>
        private const int SW_VER_CODE = 3;
        private const String SW_VER_NAME = "1.3.3";

        /// <summary>
        /// Section and keys are read from both config copies: mIniName holds the local record and
        /// mIniName_ the freshly downloaded one.
        /// </summary>
        private const String INI_VER_SECTION = "VERSION";
        private const String APP_VERCODE_KEY = "AppVerCode";
        private const String APP_UPDATES = "Updates";
        private const String UPGRADE_VERCODE_KEY = "UpgradeVerCode";
        private const String UPGRADE_VERNAME_KEY = "UpgradeVerName";

        /// <summary>
        /// Set once from the process current directory, which can differ from the executable's
        /// folder; every file path below is built by concatenation with it, so the trailing
        /// backslash is required.
        /// </summary>
        private static String mRunDir = Environment.CurrentDirectory + "\\";
        private static String mUpgradeExeUrl = "http://site.woyatech.example/pcTools/upgrade/";
        private static String mAppUrl = "http://site.woyatech.example/pcTools/loraTools/";
        private static String mUpgradeName = "upgrade.exe";
        private static String mAppName = "calibration.exe";
        private static String mIniName = "config.ini";
        /// <summary>
        /// The downloaded config is saved under this name, kept apart from mIniName so the two
        /// version records can be compared.
        /// </summary>
        private static String mIniName_ = "config_.ini";
        /// <summary>
        /// 600000 ms. After the first check the version timer switches to this interval, and that
        /// switch is also how later ticks tell themselves apart from the first.
        /// </summary>
        private static int TIMER_INTERVAL = 10 * 60000; //10分钟刷新一次
        /// <summary>
        /// Lets UpdateValue queue itself through BeginInvoke when called off the UI thread.
        /// </summary>
        private delegate void UpdateValueDelegate(string recvData);
        #endregion

        //共用对象相关
        Common mCommon = null;
        Log mLog = null;
        Upgrade mUpgrade = new Upgrade(mRunDir);
        private wyProfile.Profile mProfile = new Profile();
        /// <summary>
        /// Built in the constructor rather than here because it needs serialPort1, which exists
        /// only after InitializeComponent.
        /// </summary>
        Uart mUart = null;

        /// <summary>
        /// Adds an extended window style bit to the set computed by the base form; it is read when
        /// the window handle is created.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x02000000;
                return cp;
            }
        }

        #endregion

        #region 成员函数
        /// <summary>
        /// Order matters: InitializeComponent must run before Uart is built, because serialPort1
        /// and comNo only exist after it. Refresh(comNo) is the same call made each time the port
        /// list drops down.
        /// </summary>
        public calibration()
        {
            // Enables double-buffered painting, so resize redraws are composed off-screen.
            this.SetStyle(ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
            this.UpdateStyles();

            InitializeComponent();

            // 添加消息过滤器
            Application.AddMessageFilter(this);

            // 设置标题栏信息
            this.Text = TITLE_NAME + SW_VER_NAME;


            mCommon = new Common();
            mLog = new Log();
            mUart = new Uart(serialPort1, new RecvCallBack(UartRecvCallBack));
            mUart.Refresh(comNo);
            mLog.Write("====================== START =========================", MsgType.Information);
        }

        /// <summary>
        /// Only a user close is intercepted: it is cancelled and ApplicationExit ends the process
        /// instead. Closes for other reasons proceed normally.
        /// </summary>
        private void calibration_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;

                ApplicationExit();
            }
        }

        /// <summary>
        /// Logs the END marker, disposes the form, then calls Environment.Exit(0), which ends the
        /// process even if foreground threads remain. StartUpgradeProcess also calls it after
        /// launching the updater.
        /// </summary>
        public void ApplicationExit()
        {
            mLog.Write("====================== END ========================", MsgType.Information);
            Dispose(true);  //(必须)主动释放窗体上的所有资源

            Application.Exit();
            Environment.Exit(0);
        }

        /// <summary>
        /// Filters keystrokes in the two editable calibration boxes. Digits, backspace, '.' and '-'
        /// pass. A '.' is refused as the first character or when one is already present, so "12.5"
        /// can be typed but ".5" cannot. A '-' is accepted at any position, and pasted text does
        /// not raise KeyPress.
        /// </summary>
        private void value_KeyPress(object sender, KeyPressEventArgs e)
        {
            TextBox t = (TextBox)sender;
            if (!(Char.IsNumber(e.KeyChar)) && e.KeyChar != '\b' && e.KeyChar != '.' && e.KeyChar != '-')
            {
                e.Handled = true;
            }
            else
            {
                if (e.KeyChar == '.')
                {
                    if ((t.Text.Length == 0) || (t.Text.Contains('.')))
                    {
                        e.Handled = true;
                    }
                }
            }
        }
        /// <summary>
        /// When called from the serial thread, it queues itself on the UI thread and returns. The
        /// payload splits on commas and CR into label/value pairs; e.g. "0,23.5,1,45.2,2,20.9\r"
        /// sets t_value 23.5, h_value 45.2 and o_value 20.9. The boxes are blanked first, so a
        /// channel absent from the payload shows empty.
        /// </summary>
        private void UpdateValue(String recvData)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new UpdateValueDelegate(UpdateValue), new object[] { recvData });
                return;
            }
            h_value.Text = "";
            t_value.Text = "";
            o_value.Text = "";
            string[] vals = recvData.Split(new char[] { ',', '\r' });
            int i = 0;

            for (i = 0; i < vals.Length; i++)
            {
                // After a match, i++ skips the value so the next pass lands on a label token;
                // unmatched tokens are stepped over one at a time.
                if (vals[i].Equals("0"))
                {
                    t_value.Text = vals[i + 1];
                    i++;
                }
                else if (vals[i].Equals("1"))
                {
                    h_value.Text = vals[i + 1];
                    i++;
                }
                else if (vals[i].Contains("2"))
                {
                    o_value.Text = vals[i + 1];
                    i++;
                }
            }
            current_time.Text = DateTime.Now.ToString("yyyy年MM月dd日 HH:mm:ss");
        }
        /// <summary>
        /// Decodes with the system default code page, strips NUL padding and logs every chunk. Only
        /// text after the first "Sensor Data = " is forwarded; other replies, such as OK, are just
        /// logged here.
        /// </summary>
        private void UartRecvCallBack(byte[] recvData, int recvLen)
        {
            String data = Encoding.Default.GetString(recvData, 0, recvLen).Trim('\0');
            mLog.Write(data, MsgType.Information);
            String prefix = "Sensor Data = ";
            if (data.Contains(prefix))
            {
                int startIndex = data.IndexOf(prefix);
                UpdateValue(data.Substring(startIndex + prefix.Length));
             }
        }
        #endregion


        #region UI事件处理
        /// <summary>
        /// SerialPort raises this on a worker thread, which is why UpdateValue must marshal back to
        /// the UI thread.
        /// </summary>
        public void serialPort1_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            mUart.Receive();
        }

        /// <summary>
        /// Closing: waits until timer_read is enabled, stops it, then pauses 150 ms so an in-flight
        /// poll can finish before Close. Opening: sends AT twice, 100 ms apart, then starts polling
        /// with a 100 ms first tick; the tick handler stretches later ticks to 2000 ms.
        /// </summary>
        private void btnComOpen_Click(object sender, EventArgs e)
        {
            if (mUart.IsOpen())
            {
                // The tick and calibration handlers re-enable timer_read before returning on this
                // same UI thread, so it is normally enabled by the time this is reached.
                while (!timer_read.Enabled)
                {
                    Thread.Sleep(50);
                }
                timer_read.Stop();
                Thread.Sleep(150);
                mUart.Close();

                // 恢复参数信息
                btnComOpen.Text = "打开";
                comNo.Enabled = true;
            }
            else
            {
                if (!mUart.Open(comNo.Text))
                {
                    MessageBox.Show("打开串口失败", "提示");
                    return;
                }
                mUart.Send("AT\r\n");
                Thread.Sleep(100);
                mUart.Send("AT\r\n");
                Thread.Sleep(100);

                timer_read.Interval = 100;
                timer_read.Start();

                // 恢复参数信息
                btnComOpen.Text = "关闭";
                comNo.Enabled = false;
            }
        }

        /// <summary>
        /// Rescans ports each time the list opens, so devices plugged in after launch appear.
        /// </summary>
        private void comNo_DropDown(object sender, EventArgs e)
        {
            mUart.Refresh(comNo);
        }

        /// <summary>
        /// Stops the timer while sending so ticks cannot stack, then re-arms at 2000 ms. This also
        /// replaces the 1000 ms set by the calibration handlers after their first tick.
        /// </summary>
        private void timer_read_Tick(object sender, EventArgs e)
        {
            timer_read.Stop();
            if (mUart.IsOpen()) mUart.Send("AT+SENVAL=?\r\n");
            timer_read.Interval = 2000;
            timer_read.Start();
        }

        /// <summary>
        /// Calibrates channel 0 and blocks the UI thread throughout. Polling pauses and 200 ms
        /// passes for pending replies. An empty box then sends AT+SENOFFSET=0,0, and a value v
        /// sends AT+SENCALIB=0,v. On success AT+SAVE, a 500 ms wait and a fresh read follow; either
        /// way polling resumes one second later.
        /// </summary>
        private void btn_t_calib_Click(object sender, EventArgs e)
        {
            String data = "";
            String str = "";

            if (!mUart.IsOpen())
            {
                MessageBox.Show("请先打开串口", "提示");
                return;
            }
            t_status.Text = "校准...";
            t_status.ForeColor = Color.Black;
            // Repaints the label now, because the message loop is blocked until this handler
            // returns.
            t_status.Update();
            btn_t_calib.Enabled = false;
            while (!timer_read.Enabled)
            {
                Thread.Sleep(50);
            }
            timer_read.Stop();
            Thread.Sleep(200);
            if (t_calib_value.Text.Length == 0)
            {
                data = "AT+SENOFFSET=0,0\r\n";
            }
            else
            {
                data = "AT+SENCALIB=0," + t_calib_value.Text + "\r\n";
            }
            mUart.Send(data);
            mLog.Write(data, MsgType.Information);
            // Only a reply containing OK counts as success; anything else takes the failure
            // branch.
            str = mUart.WaitReceDataString(1000);
            if (str.Contains("OK"))
            {
                data = "AT+SAVE\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                Thread.Sleep(500);
                data = "AT+SENVAL=?\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                t_status.Text = "成功";
                t_status.ForeColor = Color.Green;
            }
            else
            {
                t_status.Text = "失败";
                t_status.ForeColor = Color.Red;
            }
            t_value.Text = "";
            timer_read.Interval = 1000;
            timer_read.Start();
            btn_t_calib.Enabled = true;
        }

        /// <summary>
        /// Same sequence as btn_t_calib_Click for channel 1 with the h_ controls: an empty box
        /// sends AT+SENOFFSET=1,0, a value v sends AT+SENCALIB=1,v.
        /// </summary>
        private void btn_h_calib_Click(object sender, EventArgs e)
        {
            String data = "";
            String str = "";
            if (!mUart.IsOpen())
            {
                MessageBox.Show("请先打开串口", "提示");
                return;
            }
            h_status.Text = "校准...";
            h_status.ForeColor = Color.Black;
            h_status.Update();
            btn_h_calib.Enabled = false;
            while (!timer_read.Enabled)
            {
                Thread.Sleep(50);
            }
            timer_read.Stop();
            Thread.Sleep(200);
            if (h_calib_value.Text.Length == 0)
            {
                data = "AT+SENOFFSET=1,0\r\n";
            }
            else
            {
                data = "AT+SENCALIB=1," + h_calib_value.Text + "\r\n";
            }
            mUart.Send(data);
            mLog.Write(data, MsgType.Information);
            str = mUart.WaitReceDataString(1000);
            if (str.Contains("OK"))
            {
                data = "AT+SAVE\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                Thread.Sleep(500);
                data = "AT+SENVAL=?\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                h_status.Text = "成功";
                h_status.ForeColor = Color.Green;
            }
            else
            {
                h_status.Text = "失败";
                h_status.ForeColor = Color.Red;
            }
            h_value.Text = "";
            timer_read.Interval = 1000;
            timer_read.Start();
            btn_h_calib.Enabled = true;
        }

        /// <summary>
        /// Same flow for channel 2, but no typed value is sent. o_calib_value is read-only and
        /// preset to 20.9, so it normally sends AT+SENCOEFF=2; an empty box sends plain AT, and an
        /// OK to that still leads to AT+SAVE.
        /// </summary>
        private void btn_o_calib_Click(object sender, EventArgs e)
        {
            String data = "";
            String str="";
            if (!mUart.IsOpen())
            {
                MessageBox.Show("请先打开串口", "提示");
                return;
            }
            o_status.Text = "校准...";
            o_status.ForeColor = Color.Black;
            o_status.Update();
            btn_o_calib.Enabled = false;
            while (!timer_read.Enabled)
            {
                Thread.Sleep(50);
            }
            timer_read.Stop();
            Thread.Sleep(200);
            if (o_calib_value.Text.Length == 0)
            {
                data = "AT\r\n";
            }
            else
            {
                data = "AT+SENCOEFF=2\r\n";
            }
            mUart.Send(data);
            mLog.Write(data, MsgType.Information);
            str = mUart.WaitReceDataString(1000);
            if (str.Contains("OK"))
            {
                data = "AT+SAVE\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                Thread.Sleep(500);
                data = "AT+SENVAL=?\r\n";
                mUart.Send(data);
                mLog.Write(data, MsgType.Information);
                o_status.Text = "成功";
                o_status.ForeColor = Color.Green;
            }
            else
            {
                o_status.Text = "失败";
                o_status.ForeColor = Color.Red;
            }
            o_value.Text = "";
            timer_read.Interval = 1000;
            timer_read.Start();
            btn_o_calib.Enabled = true;
        }


        #endregion
        #region 资源释放
        /// <summary>
        /// Owns the timers, serial port and tool tip created in InitializeComponent, and disposing
        /// it disposes them.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// ApplicationExit calls this with true, which disposes the component container before the
        /// base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        #region 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(calibration));
            this.timerCheckVer = new System.Windows.Forms.Timer(this.components);
            this.serialPort1 = new System.IO.Ports.SerialPort(this.components);
            this.btnComOpen = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.comNo = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.t_value = new System.Windows.Forms.TextBox();
            this.h_value = new System.Windows.Forms.TextBox();
            this.o_value = new System.Windows.Forms.TextBox();
            this.o_calib_value = new System.Windows.Forms.TextBox();
            this.t_calib_value = new System.Windows.Forms.TextBox();
            this.h_calib_value = new System.Windows.Forms.TextBox();
            this.btn_t_calib = new System.Windows.Forms.Button();
            this.btn_h_calib = new System.Windows.Forms.Button();
            this.btn_o_calib = new System.Windows.Forms.Button();
            this.label8 = new System.Windows.Forms.Label();
            this.current_time = new System.Windows.Forms.Label();
            this.timer_read = new System.Windows.Forms.Timer(this.components);
            this.h_image = new System.Windows.Forms.PictureBox();
            this.o_image = new System.Windows.Forms.PictureBox();
            this.t_image = new System.Windows.Forms.PictureBox();
            this.t_status = new System.Windows.Forms.Label();
            this.h_status = new System.Windows.Forms.Label();
            this.o_status = new System.Windows.Forms.Label();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.h_image)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.o_image)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.t_image)).BeginInit();
            this.SuspendLayout();
            // 
            // timerCheckVer
            // 
            this.timerCheckVer.Enabled = true;
            this.timerCheckVer.Interval = 3000;
            this.timerCheckVer.Tick += new System.EventHandler(this.timerCheckVer_Tick);
            // 
            // serialPort1
            // 
            this.serialPort1.BaudRate = 115200;
            this.serialPort1.ReadBufferSize = 2048;
            this.serialPort1.ReadTimeout = 20;
            this.serialPort1.WriteTimeout = 50;
            this.serialPort1.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(this.serialPort1_DataReceived);
            // 
            // btnComOpen
            // 
            this.btnComOpen.BackColor = System.Drawing.Color.Transparent;
            this.btnComOpen.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnComOpen.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(32)))), ((int)(((byte)(31)))), ((int)(((byte)(53)))));
            this.btnComOpen.Location = new System.Drawing.Point(137, 14);
            this.btnComOpen.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.btnComOpen.Name = "btnComOpen";
            this.btnComOpen.Size = new System.Drawing.Size(57, 25);
            this.btnComOpen.TabIndex = 52;
            this.btnComOpen.Text = "打开";
            this.btnComOpen.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnComOpen.UseVisualStyleBackColor = false;
            this.btnComOpen.Click += new System.EventHandler(this.btnComOpen_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(10, 18);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(41, 17);
            this.label1.TabIndex = 51;
            this.label1.Text = "串口:";
            // 
            // comNo
            // 
            this.comNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comNo.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.comNo.FormattingEnabled = true;
            this.comNo.Location = new System.Drawing.Point(53, 14);
            this.comNo.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.comNo.Name = "comNo";
            this.comNo.Size = new System.Drawing.Size(76, 25);
            this.comNo.TabIndex = 50;
            this.comNo.DropDown += new System.EventHandler(this.comNo_DropDown);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(39, 125);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(63, 17);
            this.label2.TabIndex = 57;
            this.label2.Text = "温度(℃):";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(210, 125);
            this.label3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(65, 17);
            this.label3.TabIndex = 58;
            this.label3.Text = "湿度(%):";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label4.Location = new System.Drawing.Point(383, 125);
            this.label4.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(65, 17);
            this.label4.TabIndex = 59;
            this.label4.Text = "氧气(%):";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.Location = new System.Drawing.Point(369, 162);
            this.label5.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(79, 17);
            this.label5.TabIndex = 62;
            this.label5.Text = "校准值(%):";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label6.Location = new System.Drawing.Point(196, 162);
            this.label6.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(79, 17);
            this.label6.TabIndex = 61;
            this.label6.Text = "校准值(%):";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label7.Location = new System.Drawing.Point(25, 162);
            this.label7.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(77, 17);
            this.label7.TabIndex = 60;
            this.label7.Text = "校准值(℃):";
            // 
            // t_value
            // 
            this.t_value.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.t_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.t_value.Location = new System.Drawing.Point(102, 122);
            this.t_value.Name = "t_value";
            this.t_value.ReadOnly = true;
            this.t_value.Size = new System.Drawing.Size(63, 24);
            this.t_value.TabIndex = 63;
            this.t_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // h_value
            // 
            this.h_value.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.h_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.h_value.Location = new System.Drawing.Point(275, 122);
            this.h_value.Name = "h_value";
            this.h_value.ReadOnly = true;
            this.h_value.Size = new System.Drawing.Size(63, 24);
            this.h_value.TabIndex = 64;
            this.h_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // o_value
            // 
            this.o_value.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.o_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.o_value.Location = new System.Drawing.Point(448, 122);
            this.o_value.Name = "o_value";
            this.o_value.ReadOnly = true;
            this.o_value.Size = new System.Drawing.Size(63, 24);
            this.o_value.TabIndex = 65;
            this.o_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // o_calib_value
            // 
            this.o_calib_value.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.o_calib_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.o_calib_value.Location = new System.Drawing.Point(448, 159);
            this.o_calib_value.Name = "o_calib_value";
            this.o_calib_value.ReadOnly = true;
            this.o_calib_value.Size = new System.Drawing.Size(63, 24);
            this.o_calib_value.TabIndex = 66;
            this.o_calib_value.Text = "20.9";
            this.o_calib_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.toolTip.SetToolTip(this.o_calib_value, "放置空气中    ");
            // 
            // t_calib_value
            // 
            this.t_calib_value.BackColor = System.Drawing.Color.White;
            this.t_calib_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.t_calib_value.Location = new System.Drawing.Point(102, 159);
            this.t_calib_value.MaxLength = 7;
            this.t_calib_value.Name = "t_calib_value";
            this.t_calib_value.Size = new System.Drawing.Size(63, 24);
            this.t_calib_value.TabIndex = 67;
            this.t_calib_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.toolTip.SetToolTip(this.t_calib_value, "为空时清除校准");
            this.t_calib_value.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.value_KeyPress);
            // 
            // h_calib_value
            // 
            this.h_calib_value.BackColor = System.Drawing.Color.White;
            this.h_calib_value.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.h_calib_value.Location = new System.Drawing.Point(275, 159);
            this.h_calib_value.MaxLength = 7;
            this.h_calib_value.Name = "h_calib_value";
            this.h_calib_value.Size = new System.Drawing.Size(63, 24);
            this.h_calib_value.TabIndex = 68;
            this.h_calib_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.toolTip.SetToolTip(this.h_calib_value, "为空时清除校准");
            this.h_calib_value.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.value_KeyPress);
            // 
            // btn_t_calib
            // 
            this.btn_t_calib.BackColor = System.Drawing.Color.SteelBlue;
            this.btn_t_calib.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btn_t_calib.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btn_t_calib.ForeColor = System.Drawing.Color.White;
            this.btn_t_calib.Location = new System.Drawing.Point(102, 215);
            this.btn_t_calib.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.btn_t_calib.Name = "btn_t_calib";
            this.btn_t_calib.Size = new System.Drawing.Size(63, 32);
            this.btn_t_calib.TabIndex = 69;
            this.btn_t_calib.Text = "校准";
            this.btn_t_calib.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btn_t_calib.UseVisualStyleBackColor = false;
            this.btn_t_calib.Click += new System.EventHandler(this.btn_t_calib_Click);
            // 
            // btn_h_calib
            // 
            this.btn_h_calib.BackColor = System.Drawing.Color.SteelBlue;
            this.btn_h_calib.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btn_h_calib.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btn_h_calib.ForeColor = System.Drawing.Color.White;
            this.btn_h_calib.Location = new System.Drawing.Point(275, 215);
            this.btn_h_calib.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.btn_h_calib.Name = "btn_h_calib";
            this.btn_h_calib.Size = new System.Drawing.Size(63, 32);
            this.btn_h_calib.TabIndex = 70;
            this.btn_h_calib.Text = "校准";
            this.btn_h_calib.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btn_h_calib.UseVisualStyleBackColor = false;
            this.btn_h_calib.Click += new System.EventHandler(this.btn_h_calib_Click);
            // 
            // btn_o_calib
            // 
            this.btn_o_calib.BackColor = System.Drawing.Color.SteelBlue;
            this.btn_o_calib.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btn_o_calib.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btn_o_calib.ForeColor = System.Drawing.Color.White;
            this.btn_o_calib.Location = new System.Drawing.Point(448, 215);
            this.btn_o_calib.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.btn_o_calib.Name = "btn_o_calib";
            this.btn_o_calib.Size = new System.Drawing.Size(63, 32);
            this.btn_o_calib.TabIndex = 71;
            this.btn_o_calib.Text = "校准";
            this.btn_o_calib.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btn_o_calib.UseVisualStyleBackColor = false;
            this.btn_o_calib.Click += new System.EventHandler(this.btn_o_calib_Click);
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label8.Location = new System.Drawing.Point(238, 19);
            this.label8.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(69, 17);
            this.label8.TabIndex = 72;
            this.label8.Text = "最后读取:";
            // 
            // current_time
            // 
            this.current_time.AutoSize = true;
            this.current_time.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.current_time.Location = new System.Drawing.Point(306, 19);
            this.current_time.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.current_time.Name = "current_time";
            this.current_time.Size = new System.Drawing.Size(24, 17);
            this.current_time.TabIndex = 73;
            this.current_time.Text = "    ";
            // 
            // timer_read
            // 
            this.timer_read.Interval = 3000;
            this.timer_read.Tick += new System.EventHandler(this.timer_read_Tick);
            // 
            // h_image
            // 
            this.h_image.Image = ((System.Drawing.Image)(resources.GetObject("h_image.Image")));
            this.h_image.Location = new System.Drawing.Point(284, 69);
            this.h_image.Name = "h_image";
            this.h_image.Size = new System.Drawing.Size(44, 44);
            this.h_image.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.h_image.TabIndex = 56;
            this.h_image.TabStop = false;
            // 
            // o_image
            // 
            this.o_image.Image = ((System.Drawing.Image)(resources.GetObject("o_image.Image")));
            this.o_image.Location = new System.Drawing.Point(457, 69);
            this.o_image.Name = "o_image";
            this.o_image.Size = new System.Drawing.Size(44, 44);
            this.o_image.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.o_image.TabIndex = 55;
            this.o_image.TabStop = false;
            // 
            // t_image
            // 
            this.t_image.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.t_image.Image = ((System.Drawing.Image)(resources.GetObject("t_image.Image")));
            this.t_image.Location = new System.Drawing.Point(112, 69);
            this.t_image.Name = "t_image";
            this.t_image.Size = new System.Drawing.Size(44, 44);
            this.t_image.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.t_image.TabIndex = 54;
            this.t_image.TabStop = false;
            // 
            // t_status
            // 
            this.t_status.AutoSize = true;
            this.t_status.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.t_status.ForeColor = System.Drawing.Color.Black;
            this.t_status.Location = new System.Drawing.Point(115, 193);
            this.t_status.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.t_status.Name = "t_status";
            this.t_status.Size = new System.Drawing.Size(0, 17);
            this.t_status.TabIndex = 74;
            // 
            // h_status
            // 
            this.h_status.AutoSize = true;
            this.h_status.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.h_status.ForeColor = System.Drawing.Color.Black;
            this.h_status.Location = new System.Drawing.Point(288, 193);
            this.h_status.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.h_status.Name = "h_status";
            this.h_status.Size = new System.Drawing.Size(0, 17);
            this.h_status.TabIndex = 75;
            // 
            // o_status
            // 
            this.o_status.AutoSize = true;
            this.o_status.Font = new System.Drawing.Font("Tahoma", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.o_status.ForeColor = System.Drawing.Color.Black;
            this.o_status.Location = new System.Drawing.Point(461, 193);
            this.o_status.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.o_status.Name = "o_status";
            this.o_status.Size = new System.Drawing.Size(0, 17);
            this.o_status.TabIndex = 76;
            // 
            // toolTip
            // 
            this.toolTip.AutoPopDelay = 9000;
            this.toolTip.BackColor = System.Drawing.Color.PeachPuff;
            this.toolTip.ForeColor = System.Drawing.SystemColors.ScrollBar;
            this.toolTip.InitialDelay = 100;
            this.toolTip.IsBalloon = true;
            this.toolTip.ReshowDelay = 500;
            // 
            // calibration
            // 
            this.Appearance.Options.UseFont = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(565, 261);
            this.Controls.Add(this.o_status);
            this.Controls.Add(this.h_status);
            this.Controls.Add(this.t_status);
            this.Controls.Add(this.current_time);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.btn_o_calib);
            this.Controls.Add(this.btn_h_calib);
            this.Controls.Add(this.btn_t_calib);
            this.Controls.Add(this.h_calib_value);
            this.Controls.Add(this.t_calib_value);
            this.Controls.Add(this.o_calib_value);
            this.Controls.Add(this.o_value);
            this.Controls.Add(this.h_value);
            this.Controls.Add(this.t_value);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.h_image);
            this.Controls.Add(this.o_image);
            this.Controls.Add(this.t_image);
            this.Controls.Add(this.btnComOpen);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.comNo);
            this.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(581, 300);
            this.MinimumSize = new System.Drawing.Size(581, 300);
            this.Name = "calibration";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.calibration_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.h_image)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.o_image)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.t_image)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Enabled at design time with a 3000 ms interval, so the first version check runs three
        /// seconds after launch.
        /// </summary>
        private System.Windows.Forms.Timer timerCheckVer;
        private System.IO.Ports.SerialPort serialPort1;
        public System.Windows.Forms.Button btnComOpen;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comNo;
        private System.Windows.Forms.PictureBox t_image;
        private System.Windows.Forms.PictureBox o_image;
        private System.Windows.Forms.PictureBox h_image;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.TextBox t_value;
        private System.Windows.Forms.TextBox h_value;
        private System.Windows.Forms.TextBox o_value;
        /// <summary>
        /// Read-only and preset to 20.9; btn_o_calib_Click only checks whether it is empty.
        /// </summary>
        private System.Windows.Forms.TextBox o_calib_value;
        private System.Windows.Forms.TextBox t_calib_value;
        private System.Windows.Forms.TextBox h_calib_value;
        public System.Windows.Forms.Button btn_t_calib;
        public System.Windows.Forms.Button btn_h_calib;
        public System.Windows.Forms.Button btn_o_calib;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label current_time;
        /// <summary>
        /// Disabled at design time; only opening the port starts it.
        /// </summary>
        private System.Windows.Forms.Timer timer_read;
        private System.Windows.Forms.Label t_status;
        private System.Windows.Forms.Label h_status;
        private System.Windows.Forms.Label o_status;
        private System.Windows.Forms.ToolTip toolTip;
        #endregion

        #region 窗口栏最小化响应
        // 下边实现窗口栏最小化响应 
        public bool PreFilterMessage(ref Message msg)
        {
            // 收到运行第二实例的消息
            if (msg.Msg == 45232)
            {
                // Only a minimized window is restored; in every state the message is consumed.
                if (WindowState == FormWindowState.Minimized)
                {
                    Show();

                    // 显示主窗口到前台
                    WindowState = FormWindowState.Normal;
                    this.Focus();
                }

                // Returning true keeps the message from being dispatched further.
                return true;
            }            

            return false;
        }

        #endregion

        #region 模块升级
        /// <summary>
        /// Passes the updater the app URL, app name and both config names joined by '|', then
        /// exits. If upgrade.exe is absent, it only shows a notice and the app keeps running.
        /// </summary>
        private void StartUpgradeProcess()
        {
            String paramString = mAppUrl + "|" + mAppName + "|" + mIniName + "|" + mIniName_;

            if (File.Exists(mRunDir + mUpgradeName))
            {
                Process.Start(mRunDir + mUpgradeName, paramString);

                ApplicationExit();
            }
            else
            {
                MessageBox.Show("升级文件缺失，无法完成版本升级。",
                    "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Stops itself so a slow download cannot overlap another tick. It downloads the remote
        /// config as mIniName_, and on the first run copies it to mIniName as the local record. If
        /// the remote UpgradeVerCode exceeds the local one, upgrade.exe is fetched, and the local
        /// record is updated only if that succeeds, so a failed fetch is retried next time.
        /// </summary>
        private void timerCheckVer_Tick(object sender, EventArgs e)
        {
            timerCheckVer.Stop();

            // 下载监测配置文件
            if (mUpgrade.Upgrade_Download(mAppUrl, mIniName, mIniName_))
            {
                // 首次创建
                if (!File.Exists(mRunDir + mIniName))
                {
                    // The copy makes both records equal, so upgrade.exe is never fetched on the
                    // run that creates the local config.
                    File.Copy(mRunDir + mIniName_, mRunDir + mIniName, true);
                }

                // 检测升级控制程序 程序
                Boolean bUpdated;
                int cachedUpgradeVerCode = mProfile.ReadIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, mRunDir + mIniName);
                int newUpgradeVerCode = mProfile.ReadIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, mRunDir + mIniName_);
                if (cachedUpgradeVerCode < newUpgradeVerCode)
                {
                    bUpdated = mUpgrade.Upgrade_Download(mUpgradeExeUrl, mUpgradeName, mUpgradeName);

                    // 升级最新记录
                    if (bUpdated)
                    {
                        mProfile.WriteIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, newUpgradeVerCode, mRunDir + mIniName);
                        mProfile.WriteStringValue(INI_VER_SECTION, UPGRADE_VERNAME_KEY,
                            mProfile.ReadStringValue(INI_VER_SECTION, UPGRADE_VERNAME_KEY, mRunDir + mIniName_), mRunDir + mIniName);
                    }
                }

                // E.g. a remote AppVerCode of 4 beats SW_VER_CODE 3. The prompt appears only while
                // the interval is still the design-time 3000 ms, that is on the first check; later
                // checks never ask.
                if (SW_VER_CODE < mProfile.ReadIntValue(INI_VER_SECTION, APP_VERCODE_KEY, mRunDir + mIniName_))
                {
                    if (timerCheckVer.Interval != TIMER_INTERVAL)
                    {
                        // 程序升级
                        String updates = mProfile.ReadStringValue(INI_VER_SECTION, APP_UPDATES, mRunDir + mIniName_);
                        if (DialogResult.Yes ==
                            MessageBox.Show("发现新版本，是否立即升级？\r\n更新点:\r\n" + updates,
                            "询问", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            StartUpgradeProcess();
                        }
                    }
                }
            }

            // Runs whether or not the download succeeded, so a failed first check also rules out
            // any later prompt.
            timerCheckVer.Interval = TIMER_INTERVAL;
            timerCheckVer.Start();
        }
        #endregion
    }
}
