/*
 * Tests the upload button end to end against the local tables and a head office store. Every fact
 * follows the same order: seed rows with raw SQL, click btnUpload through the shared
 * ProgramFixture, then read back the head office rows, the IS_SYNC flags, the history tables,
 * UPLOAD_RESULT, OPR_LOG or the badge text. xUnit builds a new instance for each fact, so the
 * constructor's clean-up runs before every test.
 */
using System;
using Xunit;

namespace PosSync.Tests
{
    /// <summary>
    /// xUnit runs test classes in the same collection one after another, so these facts never
    /// overlap on the shared database.
    /// </summary>
    [Collection("PosSync")]
    public class UploadTests
    {
        private readonly ProgramFixture app;

        public UploadTests(ProgramFixture app)
        {
            this.app = app;
            // Clears each table that a test seeds or asserts on, so rows left by an earlier fact
            // cannot change the counts or flags. OPR_LOG is not in this list.
            foreach (string table in new[] { "SALE_ORDER", "SALE_ORDER_ITEM", "SALE_ORDER_HIS", "SALE_ORDER_ITEM_HIS", "MEMBER", "INVENTORY_ITEM", "PRODUCT_STORE", "UPLOAD_RESULT" })
                ProgramFixture.Sql("delete from " + table);
        }

        /// <summary>
        /// Seeds one unsynced order header and one matching item line with the same timestamp. Both
        /// rows use store '1001', so a PRODUCT_STORE row for '1001' applies to them.
        /// </summary>
        private static void Order(string id, int daysAgo)
        {
            // daysAgo shifts the stamp back from now: 0 gives the current time, 5 gives five days
            // earlier.
            string stamp = DateTime.Now.AddDays(-daysAgo).ToString("yyyy-MM-dd HH:mm:ss");
            ProgramFixture.Sql("insert into SALE_ORDER values ('" + id + "', '1001', 12.5, '" + stamp + "', '0')");
            ProgramFixture.Sql("insert into SALE_ORDER_ITEM values ('" + id + "', 1, 'P001', 2, '" + stamp + "', '0')");
        }

        [Fact]
        public void UploadAllSendsTheUnsyncedRowsAndMarksThem()
        {
            Order("O100", 0);
            ProgramFixture.Sql("insert into MEMBER (PARTY_ID, MEMBER_NAME, IS_SYNC) values ('M100', 'New member', '0')");

            app.Click("btnUpload");

            Assert.Contains("\"orderId\": \"O100\"", ProgramFixture.HeadOfficeRows("saleOrder"));
            Assert.Contains("\"partyId\": \"M100\"", ProgramFixture.HeadOfficeRows("member"));
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from SALE_ORDER where ORDER_ID = 'O100'"));
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from SALE_ORDER_ITEM where ORDER_ID = 'O100'"));
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from MEMBER where PARTY_ID = 'M100'"));
            // Order seeded one header row and one item row, and the expected log text reports 2.
            Assert.NotNull(ProgramFixture.Scalar("select 1 from OPR_LOG where OPR_DETAIL = 'SaleOrder完成上传，共上传2数据'"));
        }

        [Fact]
        public void AClosedStoreSendsNothing()
        {
            Order("O200", 0);
            // The CLOSE row is keyed to the same store '1001' that Order writes, and it is stamped
            // an hour before the click.
            ProgramFixture.Sql("insert into PRODUCT_STORE values ('1001', 'CLOSE', '" + DateTime.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss") + "')");

            app.Click("btnUpload");

            Assert.Equal("0", ProgramFixture.Scalar("select IS_SYNC from SALE_ORDER where ORDER_ID = 'O200'"));
            Assert.DoesNotContain("O200", ProgramFixture.HeadOfficeRows("saleOrder"));
        }

        [Fact]
        public void AFailAnswerIsKeptInUploadResultAndTheRowsStayUnsynced()
        {
            ProgramFixture.Sql("insert into MEMBER (PARTY_ID, MEMBER_NAME, IS_SYNC) values ('M300', 'Member', '0')");

            // The destination table is renamed only for the duration of the click, so the member
            // upload is pointed at a table that does not exist.
            ProgramFixture.WithSetting("UpLoad/member.xml", "<DestinationTable>member<", "<DestinationTable>noSuchTable<", () => app.Click("btnUpload"));

            Assert.Equal("fail", ProgramFixture.Scalar("select RESULT from UPLOAD_RESULT where TABLE_NAME = 'noSuchTable'"));
            Assert.Contains("noSuchTable", (string)ProgramFixture.Scalar("select ERR_MSG from UPLOAD_RESULT"));
            Assert.Equal("0", ProgramFixture.Scalar("select IS_SYNC from MEMBER where PARTY_ID = 'M300'"));
            // The badge shows the failure message rather than a completed count.
            Assert.Equal("Member上传失败", app.BadgeText());
        }

        [Fact]
        public void HisEntriesMoveSyncedRowsOlderThanSyncHisDayAndPurgeOldHistory()
        {
            // O400 is five days old and O401 is one day old. The asserts expect only O400 to be
            // archived, so the history cutoff lies between one and five days.
            Order("O400", 5);
            Order("O401", 1);
            ProgramFixture.Sql("insert into SALE_ORDER_HIS values ('O399', '1001', 1, '" + DateTime.Now.AddDays(-12).ToString("yyyy-MM-dd HH:mm:ss") + "', '1')");
            // Archived now: items (O400, 1) and (O398, 2); (O398, 1) was archived before and stays.
            ProgramFixture.Sql("insert into SALE_ORDER_ITEM values ('O398', 2, 'P001', 1, '" + DateTime.Now.AddDays(-5).ToString("yyyy-MM-dd HH:mm:ss") + "', '0')");
            ProgramFixture.Sql("insert into SALE_ORDER_ITEM_HIS values ('O398', 1, 'P001', 1, '" + DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss") + "', '1')");

            app.Click("btnUpload");

            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from SALE_ORDER_HIS where ORDER_ID = 'O400'"));
            Assert.NotNull(ProgramFixture.Scalar("select 1 from SALE_ORDER_ITEM_HIS where ORDER_ID = 'O400'"));
            Assert.Null(ProgramFixture.Scalar("select 1 from SALE_ORDER where ORDER_ID = 'O400'"));
            Assert.Equal("1", ProgramFixture.Scalar("select IS_SYNC from SALE_ORDER where ORDER_ID = 'O401'"));
            Assert.Null(ProgramFixture.Scalar("select 1 from SALE_ORDER_HIS where ORDER_ID = 'O399'"));
            Assert.NotNull(ProgramFixture.Scalar("select 1 from SALE_ORDER_ITEM_HIS where ORDER_ID = 'O398' and SEQ_ID = 1"));
            Assert.NotNull(ProgramFixture.Scalar("select 1 from SALE_ORDER_ITEM_HIS where ORDER_ID = 'O398' and SEQ_ID = 2"));
        }

        [Fact]
        public void AnItemNotFlaggedTrueIsSentButNotMarked()
        {
            // INVENTORY_ITEM has no IS_SYNC column: marking it would fail the upload.
            ProgramFixture.Sql("insert into INVENTORY_ITEM values ('P001', 40)");

            app.Click("btnUpload");

            // The quantity arrives in the head office row as the string "40", not as a number.
            Assert.Contains("\"quantityOnHand\": \"40\"", ProgramFixture.HeadOfficeRows("inventoryItem"));
            // The badge reports a count of 1, matching the single INVENTORY_ITEM row.
            Assert.Equal("Inventory完成上传，共上传1数据", app.BadgeText());
        }
    }
}
