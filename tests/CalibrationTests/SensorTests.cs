using System;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Xunit;

namespace CalibrationTests
{
    // Through the sensor stand-in that test.sh starts on /dev/ttyUSB9, reading 24.6 ℃, 48.2 % and 20.4 %.
    public class SensorTests : IDisposable
    {
        private readonly FormHost host = new FormHost();

        public SensorTests()
        {
            host.Get<ComboBox>("comNo").Text = "/dev/ttyUSB9";
            host.Click("btnComOpen");
            // A null Message means opening the port showed no dialog.
            Assert.Null(host.Message);
        }

        public void Dispose()
        {
            if (host.Form.btnComOpen.Text == "关闭") host.Click("btnComOpen");
            host.Dispose();
        }

        private TextBox Box(string name)
        {
            return host.Get<TextBox>(name);
        }

        private void Calibrate(string channel, string value, string status, Color color)
        {
            // A null value leaves the box untouched, as for oxygen, whose calibration takes no
            // typed value.
            if (value != null) Box(channel + "_calib_value").Text = value;
            host.Click("btn_" + channel + "_calib");
            Assert.Null(host.Message);
            Assert.Equal(status, host.Get<Label>(channel + "_status").Text);
            Assert.Equal(color, host.Get<Label>(channel + "_status").ForeColor);
        }

        private void Reads(string channel, string value)
        {
            // Readings arrive from the periodic poll, so the test waits up to 5 s. The failure
            // text shows the last value seen.
            Assert.True(FormHost.Until(() => Box(channel + "_value").Text == value, 5000), channel + " " + Box(channel + "_value").Text);
        }

        // A value makes the channel read it; an empty box clears the calibration back to the raw reading.
        private void CalibrateThenClear(string channel, string value, string raw)
        {
            Calibrate(channel, value, "成功", Color.Green);
            Reads(channel, value);
            Calibrate(channel, "", "成功", Color.Green);
            Reads(channel, raw);
        }

        [Fact]
        public void OpenPortShowsLiveReadingsUntilItIsClosed()
        {
            Reads("t", "24.6");
            Reads("h", "48.2");
            Assert.Matches(@"^\d+\.\d$", Box("o_value").Text);
            Assert.Matches(new Regex(@"^\d{4}年\d\d月\d\d日 \d\d:\d\d:\d\d$"), host.Get<Label>("current_time").Text);
            Assert.Equal("关闭", host.Form.btnComOpen.Text);

            host.Click("btnComOpen");
            Assert.Equal("打开", host.Form.btnComOpen.Text);
            // After closing, 3 s of pumped events must add nothing to the log, which shows that
            // the polling stopped with the port.
            int logged = host.Log.Length;
            FormHost.Until(() => false, 3000);
            Assert.Equal(logged, host.Log.Length);
        }

        [Fact]
        public void TemperatureCalibrationSetsTheReadingAndAnEmptyValueClearsIt()
        {
            CalibrateThenClear("t", "30.1", "24.6");
            // The empty box is sent as a zero offset for channel 0, the temperature channel.
            Assert.Contains("AT+SENOFFSET=0,0", host.Log);
        }

        [Fact]
        public void HumidityAndOxygenCalibration()
        {
            CalibrateThenClear("h", "55.5", "48.2");
            Calibrate("o", null, "成功", Color.Green);
            // The factor becomes 20.9 / 20.4, so the oxygen reading is 20.4 × 20.9 / 20.4 = 20.9.
            Reads("o", "20.9");
        }

        [Fact]
        public void AReplyWithoutOkShowsFailure()
        {
            Calibrate("t", "-", "失败", Color.Red);
        }
    }
}
