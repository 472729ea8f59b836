/*
 * Checks what the main window shows once it has opened. The download and upload grids are bound to
 * lists of TimerModel in the order of the config, and the badge window is visible. The lists are
 * read on the window's own UI thread through OnUi.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Xunit;

namespace PosSync.Tests
{
    [Collection("PosSync")]
    public class StartTests
    {
        private readonly ProgramFixture app;

        public StartTests(ProgramFixture app)
        {
            this.app = app;
        }

        [Fact]
        public void StartListsTheConfigEntriesAndShowsTheBadge()
        {
            List<string> down = new List<string>(), up = new List<string>();
            app.OnUi(() =>
            {
                foreach (TimerModel tm in (List<TimerModel>)app.Field<DataGridView>("dgvDown").DataSource)
                    down.Add(tm.ClassName);
                foreach (TimerModel tm in (List<TimerModel>)app.Field<DataGridView>("dgvUpload").DataSource)
                    up.Add(tm.ClassName);
            });
            Assert.Equal(new[] { "Product", "ProductCategory", "GoodIdentification", "Member", "ProductPromo", "ProductPromoCPDetail" }, down);
            // Member appears in both grids, once for each TmType.
            Assert.Equal(new[] { "SaleOrder", "Member", "Inventory" }, up);

            Form badge = app.Field<frmTopMost>("myTopMost");
            Assert.True(badge.Visible);
        }
    }
}
