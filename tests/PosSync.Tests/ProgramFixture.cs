using System;
using System.Collections;
using System.Data;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace PosSync.Tests
{
    /// <summary>
    /// One PosSync main window for the whole run, on its own UI thread as Program.Main runs it,
    /// against the stand-ins that the test command starts. One instance only: the window owns
    /// the "syncAll" pipe, and closing it ends the process.
    /// </summary>
    public class ProgramFixture
    {
        public MainForm Form { get; private set; }

        public ProgramFixture()
        {
            ManualResetEvent shown = new ManualResetEvent(false);
            Thread ui = new Thread(() =>
            {
                Form = new MainForm();
                Form.Shown += (s, e) => shown.Set();
                Application.Run(Form);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.IsBackground = true;
            ui.Start();
            Assert.True(shown.WaitOne(TimeSpan.FromSeconds(60)), "PosSync's main window did not open");
        }

        /// <summary>Runs action on the UI thread, as a click or a timer would.</summary>
        public void OnUi(Action action)
        {
            Form.Invoke(action);
        }

        public T Field<T>(string name)
        {
            return (T)typeof(MainForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Form);
        }

        public void Click(string button)
        {
            OnUi(() => Field<Button>(button).PerformClick());
        }

        /// <summary>What the 日志 tab shows, read on the UI thread after what it had queued.</summary>
        public string LogTab()
        {
            string text = null;
            OnUi(() => text = Field<RichTextBox>("rtbLog").Text);
            return text;
        }

        public void ClearLogTab()
        {
            OnUi(() => Field<RichTextBox>("rtbLog").Clear());
        }

        public Label BadgeLabel()
        {
            frmTopMost badge = Field<frmTopMost>("myTopMost");
            return (Label)typeof(frmTopMost).GetField("label1", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(badge);
        }

        public string BadgeText()
        {
            return BadgeLabel().Text;
        }

        /// <summary>Runs body with one line of a shipped settings file replaced, then restores it.</summary>
        public static void WithSetting(string file, string from, string to, Action body)
        {
            string path = AppDomain.CurrentDomain.BaseDirectory + file;
            string original = System.IO.File.ReadAllText(path);
            Assert.Contains(from, original);
            System.IO.File.WriteAllText(path, original.Replace(from, to));
            try
            {
                body();
            }
            finally
            {
                System.IO.File.WriteAllText(path, original);
            }
        }

        public static int Sql(string sql)
        {
            return new DataBase().update(sql);
        }

        public static object Scalar(string sql)
        {
            return new DataBase().ExecuteScalar(sql);
        }

        /// <summary>The rows of a table that the head office stand-in holds, as its JSON answer.</summary>
        public static string HeadOfficeRows(string table)
        {
            Hashtable param = new Hashtable();
            param.Add("inJsonParam", "{\"tableName\": \"" + table + "\", \"syncTime\": \"1900-01-01 10:00:00\"}");
            return WebSvcCaller.QuerySoapWebServiceList(param, "http://127.0.0.1:8765/PosService.asmx", "DownLoadData")[0].Value;
        }

        /// <summary>Puts rows into the head office stand-in through its upload method.</summary>
        public static string HeadOffice(string table, string rowsJson)
        {
            Hashtable param = new Hashtable();
            param.Add("inJsonParam", "{\"data\": {\"" + table + "\": " + rowsJson + "}}");
            return WebSvcCaller.QuerySoapWebServiceList(param, "http://127.0.0.1:8765/PosService.asmx", "UpLoadData")[0].Value;
        }
    }

    [CollectionDefinition("PosSync")]
    public class PosSyncCollection : ICollectionFixture<ProgramFixture>
    {
    }
}
