/*
 * Exercises the main window's background work: the syncAll named pipe that a till reads, the Ok
 * button, the interval and daily timer entries, the badge's blinking colours, and restoring the
 * minimized window. The tests change TimerModel entries and private fields through reflection and
 * put them back in finally blocks, because every test class of the collection shares the same
 * window. Within polls a condition so timers and UI work have time to catch up.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Pipes;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace PosSync.Tests
{
    [Collection("PosSync")]
    public class TillTimerBadgeTests
    {
        private readonly ProgramFixture app;

        public TillTimerBadgeTests(ProgramFixture app)
        {
            this.app = app;
            // Each test starts with no saved sync times, so a SYNC_SCHEDULE row shows that a
            // download ran during the test.
            ProgramFixture.Sql("delete from SYNC_SCHEDULE");
        }

        private static string AskLikeTheTill()
        {
            // Read-only on this side: the window writes one line per connection, which the tests
            // expect to be "True" or "False".
            using (NamedPipeClientStream pipe = new NamedPipeClientStream(".", "syncAll", PipeDirection.In))
            {
                // Waits up to 10 seconds for the pipe server and throws TimeoutException if none
                // answers.
                pipe.Connect(10000);
                return new StreamReader(pipe).ReadLine();
            }
        }

        private static bool Within(int seconds, Func<bool> condition)
        {
            // Polls every 200 ms until the deadline; for a positive number of seconds the
            // condition is tried at least once.
            for (DateTime end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(200))
            {
                if (condition())
                    return true;
            }
            return false;
        }

        [Fact]
        public void TheTillsPipeAnswersTrueAfterUploadAndDownloadAndServesTheNextRequest()
        {
            app.ClearLogTab();
            // The pipe's thread leaves the badge's window to the badge's own UI thread.
            bool checkedBefore = Control.CheckForIllegalCrossThreadCalls;
            // With the check on, WinForms throws InvalidOperationException when a control is
            // touched from a thread other than the one that created it.
            Control.CheckForIllegalCrossThreadCalls = true;
            try
            {
                Assert.Equal("True", AskLikeTheTill());
            }
            finally
            {
                Control.CheckForIllegalCrossThreadCalls = checkedBefore;
            }
            // Both the upload and the download ran before the till got its answer.
            Assert.Contains("正在上传SaleOrder数据.......", app.LogTab());
            Assert.NotNull(ProgramFixture.Scalar("select 1 from SYNC_SCHEDULE where ENTITY_NAME = 'Product'"));

            // While another download runs, the till's downloads are not done, and it is told so.
            FieldInfo downloading = typeof(MainForm).GetField("isDownRun", BindingFlags.Instance | BindingFlags.NonPublic);
            downloading.SetValue(app.Form, true);
            try
            {
                Assert.Equal("False", AskLikeTheTill());
            }
            finally
            {
                downloading.SetValue(app.Form, false);
            }

            // The broken product mapping makes the till's download fail, and the till is expected
            // to get "False".
            ProgramFixture.WithSetting("product.xml", "<DestinationColumn>PRICE<", "<DestinationColumn>NO_SUCH_COLUMN<", () =>
            {
                ProgramFixture.Sql("delete from SYNC_SCHEDULE");
                Assert.Equal("False", AskLikeTheTill());
            });
        }

        [Fact]
        public void OkRunsOnlyTheTickedEntries()
        {
            List<TimerModel> down = null;
            app.OnUi(() => down = (List<TimerModel>)app.Field<DataGridView>("dgvDown").DataSource);
            // Ticks only the first download entry; the tick is cleared even if the click throws,
            // because the grid's list is shared.
            down[0].IsExcuted = true;
            try
            {
                app.Click("btnOK");
            }
            finally
            {
                down[0].IsExcuted = false;
            }
            Assert.NotNull(ProgramFixture.Scalar("select 1 from SYNC_SCHEDULE where ENTITY_NAME = 'Product'"));
            // ProductCategory, the second entry, was not ticked and left no schedule row.
            Assert.Null(ProgramFixture.Scalar("select 1 from SYNC_SCHEDULE where ENTITY_NAME = 'ProductCategory'"));
        }

        [Fact]
        public void AnIntervalEntryRunsByItselfWhenDueAndRestartsItsCount()
        {
            TimerModel product = null;
            app.OnUi(() => product = app.Field<List<TimerModel>>("stepList").Find(t => t.ClassName == "Product"));
            DateTime before = DateTime.Now;
            // A value short enough for the 20-second wait below to see a run; 600 puts back a long
            // interval afterwards.
            app.OnUi(() => product.TimerInfo = "2");
            try
            {
                Assert.True(Within(20, () => ProgramFixture.Scalar("select 1 from SYNC_SCHEDULE where ENTITY_NAME = 'Product'") != null));
            }
            finally
            {
                app.OnUi(() => product.TimerInfo = "600");
            }
            // PreExcTime moved to the time of the run, allowing one second for clock rounding,
            // which shows the entry's count restarted.
            Assert.True(product.PreExcTime >= before.AddSeconds(-1));
        }

        [Fact]
        public void ADailyEntryIsMarkedOnlyInItsSecond()
        {
            TimerModel daily = null;
            app.OnUi(() => daily = app.Field<List<TimerModel>>("dateList")[0]);
            string original = daily.TimerInfo;
            // An hour ahead: after 2.5 seconds of ticks the entry must still be unmarked.
            app.OnUi(() => daily.TimerInfo = DateTime.Now.AddHours(1).ToString("HH:mm:ss"));
            Thread.Sleep(2500);
            Assert.False(daily.IsExcuted);
            // Two seconds ahead, in the same HH:mm:ss form, so the mark is expected within the
            // next 5 seconds.
            app.OnUi(() => daily.TimerInfo = DateTime.Now.AddSeconds(2).ToString("HH:mm:ss"));
            try
            {
                Assert.True(Within(5, () => daily.IsExcuted));
            }
            finally
            {
                // Restores the time and clears the mark so other tests see the entry as it was
                // loaded.
                app.OnUi(() => { daily.TimerInfo = original; daily.IsExcuted = false; });
            }
        }

        [Fact]
        public void TheBadgeBlinksRedAfterAFailureAndBlackAfterASuccess()
        {
            frmTopMost badge = app.Field<frmTopMost>("myTopMost");
            Label label = app.BadgeLabel();
            Color color = Color.Empty;
            // Polls the label colour on the UI thread for up to five seconds; a blink shows up as
            // each expected colour being seen in turn.
            Func<Color, bool> shows = c => Within(5, () => { app.OnUi(() => color = label.ForeColor); return color == c; });

            // After the failure message the label is expected to show red and then yellow; after
            // the completion message below, black.
            app.OnUi(() => badge.changeLabel("Product下载失败"));
            Assert.True(shows(Color.Red));
            Assert.True(shows(Color.Yellow));

            app.OnUi(() => badge.changeLabel("Product完成下载，共下载1数据"));
            Assert.True(shows(Color.Black));
        }

        /// <summary>Minimizes the main window as its minimize button does, then clicks as the user would.</summary>
        private bool ComesBackAfterMinimizing(Action click)
        {
            FormWindowState state = FormWindowState.Normal;
            Func<FormWindowState, bool> shows = s => Within(5, () => { app.OnUi(() => state = app.Form.WindowState); return state == s; });
            // The window is confirmed minimized before the click, so a pass can come only from the
            // click restoring it.
            app.OnUi(() => app.Form.WindowState = FormWindowState.Minimized);
            Assert.True(shows(FormWindowState.Minimized));
            app.OnUi(click);
            return shows(FormWindowState.Normal);
        }

        [Fact]
        public void AMinimizedMainWindowComesBackOnTheBadgesDoubleClickAndOnTheTrayIcon()
        {
            BindingFlags hidden = BindingFlags.Instance | BindingFlags.NonPublic;
            Label label = app.BadgeLabel();
            NotifyIcon tray = app.Field<NotifyIcon>("notifyIcon1");

            // OnDoubleClick and OnMouseClick are non-public, so reflection calls them to raise the
            // same events as a real double-click on the badge or a left click on the tray icon.
            Assert.True(ComesBackAfterMinimizing(() => typeof(Control).GetMethod("OnDoubleClick", hidden).Invoke(label, new object[] { EventArgs.Empty })));
            Assert.True(ComesBackAfterMinimizing(() => typeof(NotifyIcon).GetMethod("OnMouseClick", hidden).Invoke(tray, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0) })));
        }
    }
}
