using System;
using System.Configuration;
using Games.Tests;
using SelvoNor.Interface;
using SqlServerStandIn;
using Xunit;

namespace SelvoNor.MessageSample.Tests
{
    public class ExampleClassTests
    {
        /// <summary>
        /// Reading StandIn.Server starts the shared server on first use, before any handler
        /// connects to it.
        /// </summary>
        readonly Server server = StandIn.Server;

        [Fact]
        public void TwoMessagesAreStoredAndSucceed()
        {
            IWebMessage handler = new ExampleClass();
            // Rows stored by earlier tests stay in the shared list, so this test looks for its new
            // rows from this count on.
            int before = server.WebMessageOrders.Count;
            Assert.Equal(WebMessageReturn.SUCCESS, handler.Process("Order 1", "two widgets", 7));
            Assert.Equal(WebMessageReturn.SUCCESS, handler.Process("Order 2", "three gears", 8));
            handler.Release();
            Assert.Equal(new object[] { "Order 1", "two widgets", 7 }, server.WebMessageOrders[before]);
            Assert.Equal(new object[] { "Order 2", "three gears", 8 }, server.WebMessageOrders[before + 1]);
        }

        [Fact]
        public void StoppedServerGivesRetryAndAnInformationEntry()
        {
            object result = null;
            string entry = Assert.Single(StandIn.NewEntries(() => result = StandIn.WithSetting("SqlConnection", StandIn.StoppedConnection(), () => new ExampleClass().Process("Order 3", "one bolt", 9))));
            Assert.Equal(WebMessageReturn.RETRY, result);
            Assert.Contains("EntryType: 4", entry);
            Assert.Contains("Source: SelvoNor.MessageExample", entry);
        }

        [Fact]
        public void MissingSettingGivesFailAndAnErrorEntry()
        {
            object result = null;
            string entry = Assert.Single(StandIn.NewEntries(() => result = StandIn.WithSetting("SqlConnection", null, () => new ExampleClass().Process("Order 4", "two nuts", 10))));
            Assert.Equal(WebMessageReturn.FAIL, result);
            Assert.Contains("EntryType: 1", entry);
            Assert.Contains("ConnectionString", entry);
        }

        [Fact]
        public void SqlErrorAbove16GivesFailAndAnErrorEntryAndFreesTheConnection()
        {
            // Once the name is missing from Procedures, the server answers each insert with error
            // 2812 at class 16.
            server.Procedures.Remove("usp_insert_webmessageorder");
            try
            {
                // With a pool of one connection, the second call gets it only if the first gave it back.
                object result = null;
                string[] entries = StandIn.NewEntries(() => result = StandIn.WithSetting("SqlConnection", ConfigurationManager.AppSettings["SqlConnection"] + ";Max Pool Size=1", () =>
                {
                    var handler = new ExampleClass();
                    handler.Process("Order 5", "a washer", 11);
                    return handler.Process("Order 6", "a nut", 12);
                }));
                Assert.Equal(WebMessageReturn.FAIL, result);
                // Each of the two calls must write its own error entry.
                Assert.Equal(2, entries.Length);
                Assert.All(entries, entry => Assert.Contains("EntryType: 1", entry));
                Assert.All(entries, entry => Assert.Contains("Could not find stored procedure 'usp_insert_webmessageorder'", entry));
            }
            finally
            {
                // The procedure is put back even if an assert fails, so later tests on the shared
                // server can still store rows.
                server.Procedures.Add("usp_insert_webmessageorder");
            }
        }
    }
}
