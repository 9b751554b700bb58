/*
 * Each test gets its own form and directory, because xUnit builds a new instance of the class for
 * each test and disposes it afterwards. The tests check the title and START log line, the restore
 * on a second start, the port list, the key filter of the calibration boxes, and the dialogs shown
 * when a port cannot be opened or none is open.
 */
using System;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace CalibrationTests
{
    public class FormTests : IDisposable
    {
        private readonly FormHost host = new FormHost();

        public void Dispose()
        {
            host.Dispose();
        }

        [Fact]
        public void StartShowsTitleLogsStartAndBringsBackTheWindowForASecondInstance()
        {
            Assert.Equal("V3版 校准工具  V1.3.3", host.Form.Text);
            Assert.Contains("====================== START =========================", host.Log);

            host.Form.WindowState = FormWindowState.Minimized;
            // This is the message number Program posts from a second instance. A true result from
            // the filter means the form consumed the message.
            Message msg = new Message { Msg = 45232 };
            Assert.True(host.Form.PreFilterMessage(ref msg));
            Assert.Equal(FormWindowState.Normal, host.Form.WindowState);
        }

        [Fact]
        public void PortListIsFilledAtStartAndWhenItDropsDown()
        {
            ComboBox comNo = host.Get<ComboBox>("comNo");
            // The test needs at least one serial port on the machine, since First throws on an
            // empty list.
            Assert.Equal(SerialPort.GetPortNames(), comNo.Items.Cast<string>());
            Assert.Equal(SerialPort.GetPortNames().First(), comNo.Text);

            comNo.Items.Clear();
            // OnDropDown is protected, so it is invoked by reflection to raise DropDown as opening
            // the list would. Clearing the items first shows that the list is refilled.
            typeof(ComboBox).GetMethod("OnDropDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(comNo, new object[] { EventArgs.Empty });
            Assert.Equal(SerialPort.GetPortNames(), comNo.Items.Cast<string>());
        }

        [Fact]
        public void CalibrationBoxesTakeDigitsOnePointMinusAndBackspace()
        {
            // Calling the protected OnKeyPress raises KeyPress, so the form's handler runs. A
            // Handled value of true means the key was refused.
            MethodInfo onKeyPress = typeof(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (string box in new[] { "t_calib_value", "h_calib_value" })
            {
                TextBox t = host.Get<TextBox>(box);
                Func<string, char, bool> refused = (text, c) =>
                {
                    t.Text = text;
                    KeyPressEventArgs e = new KeyPressEventArgs(c);
                    onKeyPress.Invoke(t, new object[] { e });
                    return e.Handled;
                };
                // The character code goes into the failure text because backspace does not print.
                foreach (char c in "0123456789-\b") Assert.False(refused("", c), box + " " + (int)c);
                foreach (char c in "a +,e") Assert.True(refused("1", c), box + " " + c);
                // A point is accepted once after digits ("12" then '.'), refused as a second point
                // ("1.2"), and refused as the first character.
                Assert.False(refused("12", '.'), box);
                Assert.True(refused("1.2", '.'), box);
                Assert.True(refused("", '.'), box);
            }
        }

        [Fact]
        public void OpeningAMissingPortOrCalibratingWithoutAnOpenPortIsRefused()
        {
            // Clearing the selection first leaves the typed name of a port that does not exist as
            // the only choice.
            host.Get<ComboBox>("comNo").SelectedIndex = -1;
            host.Get<ComboBox>("comNo").Text = "/dev/ttyNONE";
            host.Click("btnComOpen");
            Assert.Equal("打开串口失败", host.Message);
            Assert.Equal("打开", host.Form.btnComOpen.Text);

            // Each calibration button needs an open port before anything else happens.
            foreach (string button in new[] { "btn_t_calib", "btn_h_calib", "btn_o_calib" })
            {
                host.Click(button);
                Assert.Equal("请先打开串口", host.Message);
            }
        }
    }
}
