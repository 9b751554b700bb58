/*
 * Hosts the calibration form in the test process. Before building the form, it sets the current
 * directory to a new temporary directory and sets the form's static fields by reflection, so log
 * and config files land there and no outside server is reached. Tests read the form's fields by
 * name with Get. They answer the modal dialogs the form opens with Answer, and they wait with
 * Until, which keeps the message loop running so the form's timers and events still fire.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace CalibrationTests
{
    // Shows the tool's form as the program creates it, in a run directory of its own.
    public class FormHost : IDisposable
    {
        public readonly string Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        public readonly calibration.calibration Form;
        public readonly List<string> Messages = new List<string>();
        public string Message => Messages.LastOrDefault();

        public FormHost(Action beforeStart = null)
        {
            Environment.CurrentDirectory = Dir;
            SetStatic("mRunDir", Dir + "\\");
            SetStatic("mAppUrl", "http://127.0.0.1:1/");
            // The callback runs after the defaults are set and before the constructor, so a test
            // can point the static URLs elsewhere, as VersionCheckTests does.
            beforeStart?.Invoke();
            Form = new calibration.calibration();
            Form.Show();
        }

        public static void SetStatic(string name, object value)
        {
            typeof(calibration.calibration).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
        }

        public T Get<T>(string name)
        {
            // Public is included with NonPublic so any instance field of the form, such as a
            // control, can be read by its name.
            return (T)typeof(calibration.calibration).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public).GetValue(Form);
        }

        public string Log => File.ReadAllText(Path.Combine(Dir, "log.txt"));

        // Answers the next dialogs with the given buttons, their texts going to Messages.
        public System.Windows.Forms.Timer Answer(params string[] buttons)
        {
            Messages.Clear();
            HashSet<Form> answered = new HashSet<Form>();
            // A Windows Forms timer ticks on the UI thread, so it still fires while a dialog's
            // modal loop runs inside the click that opened it.
            System.Windows.Forms.Timer t = new System.Windows.Forms.Timer { Interval = 100 };
            t.Tick += (s, e) =>
            {
                // Each open form other than the main one is handled once, because answered.Add
                // gives false for a form already seen.
                foreach (Form o in Application.OpenForms.Cast<Form>().Where(f => f != Form && answered.Add(f)).ToList())
                {
                    Messages.Add((string)o.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o));
                    // The n-th dialog gets the n-th button text. For example, Answer("Yes", "OK")
                    // clicks Yes on the first dialog and OK on the second.
                    o.Controls.OfType<Button>().First(b => b.Text == buttons[Messages.Count - 1]).PerformClick();
                    if (Messages.Count == buttons.Length) t.Stop();
                }
            };
            t.Start();
            return t;
        }

        public void Click(string button)
        {
            // When the click opens no dialog, Messages stays empty and Message is null, which
            // tests assert to mean success. Disposing the timer ends the answering.
            using (Answer("OK")) Get<Button>(button).PerformClick();
        }

        public static bool Until(Func<bool> done, int ms)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!done() && watch.ElapsedMilliseconds < ms)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            // Done is checked once more after the loop so the result reflects the final state.
            // Until(() => false, 3000) just pumps events for 3 s.
            return done();
        }

        public void Dispose()
        {
            Form.Dispose();
        }
    }
}
