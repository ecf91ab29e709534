// The manager's reads of the FLM database: a database made from the service's schema (FLM.sql), filled
// by the service's own SQLiteMethods as it records seats and events.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Xunit;
using Service = DRABERELService_v12.SQLiteMethods;

namespace TalsaTix.Tests
{
    public class SQLiteMethodsTests : IDisposable
    {
        const string Widget = "1012.01.1-01 Garvavia Widget", Export = "MDC Export Pro";
        readonly string db = Path.Combine(Path.GetTempPath(), "TalsaTix.Tests-" + Guid.NewGuid().ToString("N") + ".db");

        public SQLiteMethodsTests() => Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FLM.sql")));

        public void Dispose() => File.Delete(db);

        List<long> Sql(string text, params object[] values)
        {
            using (var connection = new SQLiteConnection("Data Source=" + db))
            {
                connection.Open();
                using (var cmd = new SQLiteCommand(text, connection))
                {
                    for (int i = 0; i < values.Length; i++)
                        cmd.Parameters.AddWithValue("@p" + i, values[i]);
                    var ids = new List<long>();
                    using (var reader = cmd.ExecuteReader())
                        while (reader.Read())
                            ids.Add(reader.GetInt64(0));
                    return ids;
                }
            }
        }

        // Dates the history rows, in ID order, the given numbers of days back (in the service's format).
        string[] Age(params int[] days)
        {
            List<long> ids = Sql("SELECT History_ID FROM History ORDER BY History_ID");
            string[] dates = days.Select(d => DateTime.Now.AddDays(-d).ToString("yyyy-MM-dd HH:mm:ss")).ToArray();
            for (int i = 0; i < days.Length; i++)
                Sql("UPDATE History SET History_Date=@p0 WHERE History_ID=@p1", dates[i], ids[i]);
            return dates;
        }

        static string[] Actions(List<string[]> records) => records.Select(r => r[0]).ToArray();

        [Fact]
        public void ReadCheckoutTable_ListsProductPcAndUserOfEachHeldSeat()
        {
            Service.RevisedAddNewCheckOut(Widget, "alice", "PC1", db);
            Service.RevisedAddNewCheckOut(Export, "bob", "PC2", db);
            Service.RevisedAddNewCheckOut(Widget, "carol", "PC3", db);
            Service.RevisedAddNewCheckIn(Widget, "alice", "PC1", db);   // the walk steps over the freed ID

            Assert.Equal(new[] { new[] { "MDC Export Pro", "PC2", "bob" }, new[] { "Garvavia Widget", "PC3", "carol" } },
                SQLiteMethods.ReadCheckoutTable(db));
        }

        [Fact]
        public void GetCheckoutsCount_CountsSeatsByProductNameWithOrWithoutItemNumber()
        {
            Service.RevisedAddNewCheckOut(Widget, "alice", "PC1", db);
            Service.RevisedAddNewCheckOut(Widget, "bob", "PC2", db);
            Service.RevisedAddNewCheckOut(Export, "bob", "PC2", db);

            Assert.Equal(2, SQLiteMethods.GetCheckoutsCount(db, Widget));
            Assert.Equal(1, SQLiteMethods.GetCheckoutsCount(db, Export));
            Assert.Equal(0, SQLiteMethods.GetCheckoutsCount(db, "1099 Gage Crib"));
        }

        [Fact]
        public void ReadRecordsTable_ListsTheRowsOfTheRangeWithTheirActions()
        {
            Service.AddOtherEvent(0, db);
            Service.RevisedAddNewCheckOut(Widget, "alice", "PC1", db);
            Service.RevisedAddNewCheckIn(Widget, "alice", "PC1", db);
            Service.Shutdown(db);
            string[] dates = Age(80, 20, 3, 0);

            Assert.Equal(new[] { new[] { "Checkin", "Garvavia Widget", "PC1", "alice", dates[2] }, new[] { "Service Stop", "N/A", "N/A", "N/A", dates[3] } },
                SQLiteMethods.ReadRecordsTable(db, HistoryFilter.WEEK));
            Assert.Equal(new[] { "Checkout", "Checkin", "Service Stop" }, Actions(SQLiteMethods.ReadRecordsTable(db, HistoryFilter.MONTH)));
            Assert.Equal(new[] { "Service Start", "Checkout", "Checkin", "Service Stop" }, Actions(SQLiteMethods.ReadRecordsTable(db, HistoryFilter.QUARTER)));
        }

        [Fact]
        public void ReadRecordsTable_NamesFailedAndUnknownActions()
        {
            Service.AddOtherEvent(1, db);
            Service.AddOtherEvent(3, db);
            Service.RevisedAddNewCheckOut(Widget, "alice", "PC1", db);
            foreach (int code in new[] { 7, 9, 6 })
                Sql("INSERT INTO History (Product_ID, PC_ID, User_ID, History_Date, Action_Code) SELECT Product_ID, PC_ID, User_ID, History_Date, @p0 FROM History WHERE Action_Code=5", code);

            List<string[]> records = SQLiteMethods.ReadRecordsTable(db, HistoryFilter.WEEK);
            Assert.Equal(new[] { "Failed Service Start", "Failed Service Stop", "Checkout", "Failed Checkout", "Failed Checkin", "Non-Standard DB Entry" }, Actions(records));
            Assert.Equal(new[] { "N/A", "Garvavia Widget" }, new[] { records[1][1], records[5][1] });
        }

        [Fact]
        public void CleanRecordsTable_RemovesRowsOlderThan90Days()
        {
            for (int i = 0; i < 4; i++)
                Service.AddOtherEvent(0, db);
            Age(100, 91, 89, 0);

            SQLiteMethods.CleanRecordsTable(db);

            Assert.Equal(new long[] { 3, 4 }, Sql("SELECT History_ID FROM History ORDER BY History_ID"));
        }

        [Fact]
        public void MissingDatabase_GivesNothing()
        {
            string missing = Path.Combine(Path.GetTempPath(), "TalsaTix.Tests-missing", "FLM.db");

            SQLiteMethods.CleanRecordsTable(missing);
            Assert.Empty(SQLiteMethods.ReadCheckoutTable(missing));
            Assert.Empty(SQLiteMethods.ReadRecordsTable(missing, HistoryFilter.QUARTER));
            Assert.Equal(0, SQLiteMethods.GetCheckoutsCount(missing, Widget));
        }
    }
}
