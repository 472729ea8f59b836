/*
 * Clicks the download button of the shared main window and then checks the shop database through
 * ProgramFixture's SQL helpers. Some tests first place rows at the head office service through its
 * upload method. Each test starts with SYNC_SCHEDULE and DOWNLOAD_LOG emptied, so no sync time or
 * download log left by an earlier test shapes what the next download requests.
 */
using System;
using Xunit;

namespace PosSync.Tests
{
    /// <summary>
    /// Shares the single ProgramFixture window; xUnit runs the test classes of one collection one
    /// after another, never in parallel.
    /// </summary>
    [Collection("PosSync")]
    public class DownloadTests
    {
        private readonly ProgramFixture app;

        public DownloadTests(ProgramFixture app)
        {
            this.app = app;
            ProgramFixture.Sql("delete from SYNC_SCHEDULE");
            ProgramFixture.Sql("delete from DOWNLOAD_LOG");
        }

        /// <summary>
        /// Null when the product row is absent, which is how the tests check deletions.
        /// </summary>
        private static object Product(string id)
        {
            return ProgramFixture.Scalar("select PRODUCT_NAME from PRODUCT where PRODUCT_ID = '" + id + "'");
        }

        [Fact]
        public void DownloadAllWritesTheHeadOfficeRowsAfterUploadingTheSameClass()
        {
            ProgramFixture.Sql("delete from PRODUCT");
            ProgramFixture.Sql("delete from MEMBER");
            // IS_SYNC '0' marks a shop row that has not been sent; the test expects it to be
            // uploaded during the download run and read back as '1'.
            ProgramFixture.Sql("insert into MEMBER (PARTY_ID, MEMBER_NAME, IS_SYNC) values ('M900', 'Shop member', '0')");

            // Cleared so the log assertion sees only this run's text.
            app.ClearLogTab();
            app.Click("btnDown");

            Assert.NotNull(Product("P001"));
            Assert.NotNull(ProgramFixture.Scalar("select START_TIME from SYNC_SCHEDULE where ENTITY_NAME = 'Product'"));
            // The OPR_LOG row and the log tab are both matched on the completion message of the
            // Product download.
            Assert.NotNull(ProgramFixture.Scalar("select 1 from OPR_LOG where OPR_DETAIL like 'Product完成下载，共下载%'"));
            // The newline between the two messages requires Product's start line and its
            // completion line to sit next to each other.
            Assert.Contains("正在下载Product数据.......\nProduct完成下载，共下载", app.LogTab());
            // The shop's new member went up before the Member download, and came back synced.
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from MEMBER where PARTY_ID = 'M900'"));
            // M001 exists only in the head office data, so its presence shows that the Member
            // download ran as well as the upload.
            Assert.Equal("Li Lei", ProgramFixture.Scalar("select MEMBER_NAME from MEMBER where PARTY_ID = 'M001'"));
            Assert.Contains("完成下载", app.BadgeText());
        }

        [Fact]
        public void ChangedRowsAreUpdatedNewOnesInsertedAndDeletedOnesRemoved()
        {
            app.Click("btnDown");
            // The first click fills PRODUCT. These rows then rename P001, add P004 and flag P002
            // and P404 for deletion, and the shop never had P404.
            ProgramFixture.HeadOffice("product", "[{\"productId\": \"P001\", \"productName\": \"Green tea 1L\", \"price\": \"5.00\"},"
                + " {\"productId\": \"P004\", \"productName\": \"Noodles\", \"price\": \"4.20\"},"
                + " {\"productId\": \"P002\", \"productName\": \"Rice 5kg\", \"price\": \"29.90\", \"isDeleteSync\": \"1\"},"
                + " {\"productId\": \"P404\", \"productName\": \"Never here\", \"price\": \"1\", \"isDeleteSync\": \"1\"}]");

            app.Click("btnDown");

            Assert.Equal("Green tea 1L", Product("P001"));
            Assert.Equal("Noodles", Product("P004"));
            // Flagged rows are removed, and a flag for a row the shop lacks does not stop P001 and
            // P004 from being written.
            Assert.Null(Product("P002"));
            Assert.Null(Product("P404"));
        }

        [Fact]
        public void AllReloadsTheTableButKeepsRowsNotYetSynced()
        {
            ProgramFixture.Sql("delete from PRODUCT_CATEGORY");
            // The third value is IS_SYNC: LOCAL is unsynced and OLD is synced.
            ProgramFixture.Sql("insert into PRODUCT_CATEGORY values ('LOCAL', 'Made in the shop', '0')");
            ProgramFixture.Sql("insert into PRODUCT_CATEGORY values ('OLD', 'Gone at the head office', '1')");

            app.Click("btnDown");

            // Three rows means LOCAL was kept, OLD was removed and the head office supplied two
            // rows, DRINK among them.
            Assert.Equal(3, Convert.ToInt32(ProgramFixture.Scalar("select count(1) from PRODUCT_CATEGORY")));
            Assert.Equal("0", ProgramFixture.Scalar("select IS_SYNC from PRODUCT_CATEGORY where PRODUCT_CATEGORY_ID = 'LOCAL'"));
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from PRODUCT_CATEGORY where PRODUCT_CATEGORY_ID = 'DRINK'"));
            Assert.Null(ProgramFixture.Scalar("select 1 from PRODUCT_CATEGORY where PRODUCT_CATEGORY_ID = 'OLD'"));
        }

        [Fact]
        public void DeleteInsertReplacesRowsByKeyAndLeavesTheOthers()
        {
            ProgramFixture.Sql("delete from GOOD_IDENTIFICATION");
            // 6901234567890 comes back from the head office under P001 and is replaced;
            // 2000000000001 does not come back and stays.
            ProgramFixture.Sql("insert into GOOD_IDENTIFICATION values ('6901234567890', 'OLD')");
            ProgramFixture.Sql("insert into GOOD_IDENTIFICATION values ('2000000000001', 'LOCAL')");

            app.Click("btnDown");

            Assert.Equal("P001", ProgramFixture.Scalar("select PRODUCT_ID from GOOD_IDENTIFICATION where ID_VALUE = '6901234567890'"));
            Assert.Equal("LOCAL", ProgramFixture.Scalar("select PRODUCT_ID from GOOD_IDENTIFICATION where ID_VALUE = '2000000000001'"));
            // Four rows means the head office sent three barcodes and the kept LOCAL row makes the
            // fourth.
            Assert.Equal(4, Convert.ToInt32(ProgramFixture.Scalar("select count(1) from GOOD_IDENTIFICATION")));
        }

        [Fact]
        public void TheSavedSyncTimeLessTwentyNineMinutesIsSentNextTime()
        {
            app.Click("btnDown");
            // The saved time is expected to fall within one minute of the test machine's clock.
            DateTime saved = (DateTime)ProgramFixture.Scalar("select START_TIME from SYNC_SCHEDULE where ENTITY_NAME = 'Product'");
            Assert.True(Math.Abs((DateTime.Now - saved).TotalMinutes) < 1);
            ProgramFixture.HeadOffice("product", "[{\"productId\": \"P003\", \"productName\": \"Soy sauce 2\", \"price\": \"8.00\"}]");

            // Changed now, so not after a saved time of 40 minutes ahead less 29 minutes.
            ProgramFixture.Sql("update SYNC_SCHEDULE set START_TIME = '" + DateTime.Now.AddMinutes(40).ToString("yyyy-MM-dd HH:mm:ss") + "' where ENTITY_NAME = 'Product'");
            app.Click("btnDown");
            Assert.NotEqual("Soy sauce 2", Product("P003"));

            // But after a saved time of 20 minutes ahead less 29 minutes.
            ProgramFixture.Sql("update SYNC_SCHEDULE set START_TIME = '" + DateTime.Now.AddMinutes(20).ToString("yyyy-MM-dd HH:mm:ss") + "' where ENTITY_NAME = 'Product'");
            app.Click("btnDown");
            Assert.Equal("Soy sauce 2", Product("P003"));
        }

        [Fact]
        public void PromotionsWaitForTheStoresDownloadLogWhichIsThenDeleted()
        {
            ProgramFixture.Sql("delete from PRODUCT_PROMO");

            app.Click("btnDown");
            // Without a DOWNLOAD_LOG row, PR01 is not written.
            Assert.Null(ProgramFixture.Scalar("select PROMO_NAME from PRODUCT_PROMO where PRODUCT_PROMO_ID = 'PR01'"));

            // A DOWNLOAD_LOG row dated now lets the next download fetch the promotions and their
            // details.
            ProgramFixture.Sql("insert into DOWNLOAD_LOG values ('1001', GETDATE())");
            app.Click("btnDown");
            Assert.Equal("Tea week", ProgramFixture.Scalar("select PROMO_NAME from PRODUCT_PROMO where PRODUCT_PROMO_ID = 'PR01'"));
            Assert.Equal(2.9m, ProgramFixture.Scalar("select PROMO_PRICE from PRODUCT_PROMO_CP_DETAIL where PRODUCT_ID = 'P001'"));
            // That download also removes the log row.
            Assert.Equal(0, Convert.ToInt32(ProgramFixture.Scalar("select count(1) from DOWNLOAD_LOG")));
        }

        [Fact]
        public void AFailureRollsBackTurnsTheBadgeRedAndStopsTheLoop()
        {
            app.Click("btnDown");
            // Clears the times saved by the first click, so the final check sees only what the
            // failing run saved.
            ProgramFixture.Sql("delete from SYNC_SCHEDULE");
            ProgramFixture.HeadOffice("product", "[{\"productId\": \"P001\", \"productName\": \"Not written\", \"price\": \"1\"}]");
            ProgramFixture.HeadOffice("product", "[{\"productId\": \"P003\", \"productName\": \"Soy sauce\", \"price\": \"8\", \"isDeleteSync\": \"1\"}]");

            // Mapping PRICE to a column that does not exist makes the product write fail partway
            // through the run; WithSetting restores the file afterwards.
            ProgramFixture.WithSetting("product.xml", "<DestinationColumn>PRICE<", "<DestinationColumn>NO_SUCH_COLUMN<", () => app.Click("btnDown"));

            // P001 keeps its old name and P003 is still there, so the run's earlier writes were
            // rolled back, not only the failing statement.
            Assert.NotEqual("Not written", Product("P001"));
            Assert.NotNull(Product("P003"));
            Assert.Equal("Product下载失败:网络异常，请稍后再试", app.BadgeText());
            // ProductCategory, the entry after Product, saved no time, which shows the loop
            // stopped at the failure.
            Assert.Null(ProgramFixture.Scalar("select START_TIME from SYNC_SCHEDULE where ENTITY_NAME = 'ProductCategory'"));
        }
    }
}
