using System;
using kabucomRTD;
using Xunit;

namespace kabucomRTD.Tests
{
    /// <summary>The ConnectData topics, through kabucomRTDServer as Excel calls it.</summary>
    [Collection("stand-in")]
    public class TopicTests
    {
        private readonly StandIn standIn;

        public TopicTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void Option_sets_a_value_and_is_not_a_cell()
        {
            using var excel = new Excel();
            Assert.Equal("", excel.Connect("option", "dataupdcycle_ms", "300").Value);
            Assert.Equal(300, Option.m_opt_dataupdcycle_ms);
            Assert.Equal(1L, excel.Connect("rtdcellcnt").Value);
        }

        [Fact]
        public void Master_fields_come_from_the_stock_and_index_master()
        {
            using var excel = new Excel();
            Assert.Equal("トヨタ自動車", excel.Connect("symbolname", "7203", "T").Value);
            Assert.Equal(100L, excel.Connect("tradeunit", "7203", "T").Value);
            // No market: the primary one is looked up, as "primarket" does.
            Assert.Equal("ソフトバンクグループ", excel.Connect("symbolname", "9984", "").Value);
            Assert.Equal("M", excel.Connect("primarket", "9984").Value);
            Assert.Equal("", excel.Connect("limitup", "9984", "T").Value);
            Assert.Equal("日経平均", excel.Connect("symbolname", "101", "").Value);
            Assert.Equal("エラー(非対応)", excel.Connect("symbolname", "12345", "T").Value);
            Assert.NotEqual("", excel.Connect("smupdate").Value);
        }

        [Fact]
        public void Counters_and_version()
        {
            using var excel = new Excel();
            Assert.StartsWith("Ver ", (string)excel.Connect("ver").Value);
            var status = excel.Connect("serverstatus");
            Assert.Equal("OK", "OK".Equals(status.Value) ? status.Value : excel.WaitFor(status.Topic, v => "OK".Equals(v)));
            Assert.InRange((long)excel.Connect("callrestapicnt").Value, 1, long.MaxValue);
            Assert.Equal(DateTime.Now.ToString().Length, ((string)excel.Connect("now").Value).Length);
            Assert.Equal(4L, excel.Connect("rtdcellcnt").Value);
        }

        [Fact]
        public void Live_stock_value_reaches_the_cell_after_UpdateNotify()
        {
            using var excel = new Excel();
            var price = excel.Connect("price", "7203", "T");
            Assert.Equal("3010", excel.WaitFor(price.Topic, v => "3010".Equals(v), () => standIn.Quote("Stock", "7203", "T", "Price", "3010")));
            Assert.True(excel.Notified > 0);
            Assert.Equal("Recived", excel.Connect("state_pq").Value);
        }

        [Fact]
        public void Live_index_value_reaches_idx_and_the_three_letter_code()
        {
            using var excel = new Excel();
            var idx = excel.Connect("idx", "price", "101");
            Assert.Equal("38000.5", excel.WaitFor(idx.Topic, v => "38000.5".Equals(v), () => standIn.Quote("Index", "101", "Indices", "Price", "38000.5")));
            Assert.Equal("38000.5", excel.Connect("price", "101", "").Value);
            Assert.Equal("Recived", excel.Connect("state_pi").Value);
        }

        [Fact]
        public void Cell_limit_refuses_a_cell_until_one_is_disconnected()
        {
            using var excel = new Excel();
            var first = excel.Connect("now");
            excel.Connect("option", "rtcellmaxcnt", "2");
            try
            {
                excel.Connect("rtdcellcnt");
                Assert.Equal("エラー(セル登録数限界突破)", excel.Connect("now").Value);
                excel.Server.DisconnectData(first.Topic);
                Assert.Equal(2L, excel.Connect("rtdcellcnt").Value);
            }
            finally
            {
                Option.SetOption("rtcellmaxcnt", "10000");
            }
        }

        [Fact]
        public void RefreshData_hands_only_changed_topics_once()
        {
            using var excel = new Excel();
            var now = excel.Connect("now");
            excel.Connect("ver");
            Assert.NotNull(excel.WaitFor(now.Topic, v => !now.Value.Equals(v)));
            int count = 0;
            Array values = excel.Server.RefreshData(ref count);
            Assert.Equal(0, count);
            Assert.Equal(0, values.GetLength(1));
        }

        [Fact]
        public void Token_reflash_signs_in_anew_and_without_a_browser_clears_the_tokens()
        {
            try
            {
                using var excel = new Excel();
                Assert.Equal("", excel.Connect("token_reflash").Value);
                Assert.Equal("", ACGAccessToken.Get(false, "account wallet order").Item1);
            }
            finally
            {
                // After ServerTerminate, so that no REST poll finds the tokens gone and stores "" again.
                standIn.SignIn();
            }
        }
    }
}
