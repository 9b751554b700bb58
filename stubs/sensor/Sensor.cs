// Stand-in for the temperature/humidity/oxygen sensor module: reads AT command lines on stdin and writes
// its replies on stdout, each line ending in CR LF. The raw readings come from the command line
// (temperature humidity oxygen); calibration sets the offsets and the oxygen factor it reads with.
using System;
using System.Globalization;

namespace sensor
{
    static class Sensor
    {
        static void Main(string[] args)
        {
            CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture;
            double[] raw = { 25, 50, 20 };
            for (int i = 0; i < args.Length && i < 3; i++) raw[i] = double.Parse(args[i], CultureInfo.InvariantCulture);
            double[] offset = { 0, 0 };
            double coeff = 1;
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                string[] p = line.Contains("=") ? line.Substring(line.IndexOf('=') + 1).Split(',') : new string[0];
                double value = 0;
                int ch = p.Length > 0 && p[0].Length == 1 ? "01".IndexOf(p[0][0]) : -1;
                bool twoArgs = p.Length == 2 && ch >= 0 && double.TryParse(p[1], NumberStyles.Float, CultureInfo.InvariantCulture, out value);
                string reply = "ERROR";
                if (line == "AT" || line == "AT+SAVE")
                    reply = "OK";
                else if (line == "AT+SENVAL=?")
                    reply = string.Format("Sensor Data = 0,{0:0.0},1,{1:0.0},2,{2:0.0}\r\nOK", raw[0] + offset[0], raw[1] + offset[1], raw[2] * coeff);
                else if (line.StartsWith("AT+SENCALIB=") && twoArgs)
                {
                    offset[ch] = value - raw[ch];
                    reply = "OK";
                }
                else if (line.StartsWith("AT+SENOFFSET=") && twoArgs)
                {
                    offset[ch] = value;
                    reply = "OK";
                }
                else if (line == "AT+SENCOEFF=2")
                {
                    coeff = 20.9 / raw[2];
                    reply = "OK";
                }
                Console.Out.Write(reply + "\r\n");
                Console.Out.Flush();
            }
        }
    }
}
