using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Ixlarix.LorraNor.ClientApplication;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
[assembly: Ixlarix.LorraNor.ClientApplication.Tests.UiThreadFirst]

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// Before any test, the window's thread makes the first control, so WinForms posts its
    /// asynchronous work there (see Ui.Run).
    /// </summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    public class UiThreadFirst : Xunit.Sdk.BeforeAfterTestAttribute
    {
        public override void Before(MethodInfo methodUnderTest)
        {
            Ui.Run(ui => new Control().Dispose());
        }
    }

    /// <summary>
    /// Runs the main window on a thread of its own, on a new registry profile, and answers its
    /// modal dialogs from a timer as a user would.
    /// </summary>
    public class Ui
    {
        /// <summary>
        /// Mono keeps the registry in ~/.mono/registry; each test gets a new folder instead, so the
        /// real profile is untouched.
        /// </summary>
        public static string NewProfile()
        {
            string folder = Path.Combine(Path.GetTempPath(), "lorranor-tests-" + Guid.NewGuid().ToString("N"));
            Type keyHandler = typeof(RegistryKey).Assembly.GetType("Microsoft.Win32.KeyHandler");
            keyHandler.GetField("user_store", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, folder);
            ((System.Collections.Hashtable)keyHandler.GetField("key_to_handler", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null)).Clear();
            ((System.Collections.Hashtable)keyHandler.GetField("dir_to_handler", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null)).Clear();
            return folder;
        }

        /// <summary>
        /// stubs/xdg-open, first on PATH, writes the page the window hands it to this file.
        /// </summary>
        static readonly string opened = OpenerStandIn();

        static string OpenerStandIn()
        {
            string stubs = Path.GetFullPath(Path.Combine(Ixlarix.LorraNor.Server.Tests.Host.Folder, "..", "..", "stubs"));
            Environment.SetEnvironmentVariable("PATH", stubs + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
            string file = Path.Combine(Path.GetTempPath(), "lorranor-opened-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("XDG_OPEN_LOG", file);
            return file;
        }

        /// <summary>
        /// The URL that the opener got from this click.
        /// </summary>
        public static string PageOpenedBy(Action click)
        {
            File.Delete(opened);
            click();
            OnlineTests.Until(() => File.Exists(opened) && File.ReadAllText(opened).EndsWith("\n"));
            return File.ReadAllText(opened).TrimEnd('\n');
        }

        public static object RegistryValue(string name)
        {
            return Registry.CurrentUser.GetValue(@"Software\LorraNor.it\LorraNor\" + name);
        }

        /// <summary>
        /// SoundManager plays Sounds\*.wav, ChatPanel and the score dialogs read Themes\*.xsl beside
        /// the program, here the test runner: the folders missing there are copied before a window,
        /// and those made here are removed when the tests' domain unloads.
        /// </summary>
        static void CopyProgramFiles()
        {
            foreach (string folder in new string[] { "Sounds", "Themes" })
            {
                string beside = Path.Combine(Application.StartupPath, folder);
                if (Directory.Exists(beside))
                    continue;
                Directory.CreateDirectory(beside);
                foreach (string file in Directory.GetFiles(Path.Combine(Ixlarix.LorraNor.Server.Tests.Host.Folder, folder)))
                    File.Copy(file, Path.Combine(beside, Path.GetFileName(file)));
                AppDomain.CurrentDomain.DomainUnload += (sender, e) => Directory.Delete(beside, true);
            }
        }

        /// <summary>
        /// Runs a test body on the one STA thread of the tests, with a timer that answers its
        /// dialogs. One thread serves every test: Mono's WinForms marshals posted work (e.g. a
        /// WebClient's completion) to the first thread that used it.
        /// </summary>
        public static void Run(Action<Ui> body)
        {
            CopyProgramFiles();
            Exception failure = null;
            ManualResetEvent done = new ManualResetEvent(false);
            lock (bodies)
            {
                bodies.Enqueue(() =>
                {
                    Ui ui = new Ui();
                    try { body(ui); }
                    catch (Exception exc) { failure = exc; }
                    finally { ui.Stop(); done.Set(); }
                });
                if (uiThread == null)
                {
                    uiThread = new Thread(RunBodies);
                    uiThread.IsBackground = true;
                    uiThread.SetApartmentState(ApartmentState.STA);
                    uiThread.Start();
                }
                Monitor.Pulse(bodies);
            }
            if (!done.WaitOne(120000))
                throw new TimeoutException("the window did not finish");
            if (failure != null)
                throw new Exception(failure.Message, failure);
        }

        private static Queue<Action> bodies = new Queue<Action>();
        private static Thread uiThread;

        private static void RunBodies()
        {
            while (true)
            {
                Action next;
                lock (bodies)
                {
                    while (bodies.Count == 0)
                        Monitor.Wait(bodies);
                    next = bodies.Dequeue();
                }
                next();
            }
        }

        private System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
        private List<KeyValuePair<Func<Form, bool>, Action<Form>>> answers = new List<KeyValuePair<Func<Form, bool>, Action<Form>>>();

        /// <summary>
        /// The dialogs answered so far, by their title.
        /// </summary>
        public List<string> Seen = new List<string>();

        private Ui()
        {
            timer.Interval = 100;
            timer.Tick += delegate { Answer(); };
            timer.Start();
        }

        private void Stop()
        {
            timer.Stop();
            foreach (Form form in new List<Form>(OpenForms()))
                form.Dispose();
        }

        private static IEnumerable<Form> OpenForms()
        {
            List<Form> forms = new List<Form>();
            foreach (Form form in Application.OpenForms)
                forms.Add(form);
            return forms;
        }

        /// <summary>
        /// The next dialog the test expects: the first visible open form that matches gets the
        /// answer, after the timer's tick (a dialog may open another from its handlers).
        /// </summary>
        public void Expect(Func<Form, bool> match, Action<Form> answer)
        {
            answers.Add(new KeyValuePair<Func<Form, bool>, Action<Form>>(form => form.Visible && match(form), answer));
        }

        /// <summary>
        /// Expects a form of type T (or, with a title, the message box of that title) and presses
        /// its button of that name, or closes it.
        /// </summary>
        public void Expect<T>(string button) where T : Form
        {
            Expect(form => form is T, form => Press(form, button));
        }

        public void ExpectMessageBox(string title)
        {
            Expect(form => form.GetType().FullName.Contains("MessageBox") && form.Text == title, form => Press(form, null));
        }

        public static void Press(Form form, string button)
        {
            if (button == null)
                form.Close();
            else
                ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        }

        /// <summary>
        /// Presses the button of a message box that has this text ("Yes", "No").
        /// </summary>
        public static void PressText(Form form, string text)
        {
            foreach (Control control in form.Controls)
            {
                if (control is Button && control.Text == text)
                    ((Button)control).PerformClick();
            }
        }

        private void Answer()
        {
            if (answers.Count == 0)
                return;
            foreach (Form form in OpenForms())
            {
                if (answers[0].Key(form))
                {
                    Action<Form> answer = answers[0].Value;
                    Seen.Add(form.Text);
                    answers.RemoveAt(0);
                    form.BeginInvoke(new MethodInvoker(() => answer(form)));
                    return;
                }
            }
        }

        /// <summary>
        /// Starts the main window on the current profile; on a new one it answers the licence with
        /// "Accetto" and closes the member form once, as the first start asks.
        /// </summary>
        public LorraNorMainWnd Start(bool firstStart)
        {
            if (firstStart)
            {
                Expect<LicenseDialog>("cmdAccetto");
                Expect<DialogSocio>(null);
                ExpectMessageBox("Scheda socio non compilata");
            }
            LorraNorMainWnd window = NewWindow();
            window.Show();
            Assert(answers.Count == 0, "dialogs not shown: " + answers.Count);
            return window;
        }

        /// <summary>
        /// The main window. Mono's WebBrowser has no engine here: now and then the designer's
        /// "Url =" of the window's browsers finds its stand-in not ready and throws a
        /// NullReferenceException; the window is then made again.
        /// </summary>
        public static LorraNorMainWnd NewWindow()
        {
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    return new LorraNorMainWnd();
                }
                catch (NullReferenceException)
                {
                    if (attempt == 5)
                        throw;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    Application.DoEvents();
                }
            }
        }

        /// <summary>
        /// Lets the dialogs expected so far come and be answered.
        /// </summary>
        public void Wait()
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (answers.Count > 0 && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert(answers.Count == 0, "dialogs not shown: " + answers.Count);
        }

        private static void Assert(bool condition, string message)
        {
            if (!condition)
                throw new Exception(message);
        }

        public static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public).GetValue(owner);
        }
    }
}
