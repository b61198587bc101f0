using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using kabucomRTD;
using Newtonsoft.Json.Linq;
using Xunit;

namespace kabucomRTD.Tests
{
    /// <summary>What PushClient keeps from the streams and the REST poll while the server runs.</summary>
    [Collection("stand-in")]
    public class PushTests
    {
        private readonly StandIn standIn;

        public PushTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        /// <summary>
        /// Calls each, then read, every 300 ms for up to 15 seconds, and stops at the first value
        /// that accept takes. On timeout it returns the last value read, so the caller's assertion
        /// shows what was seen instead of a bare timeout.
        /// </summary>
        private static string Until(Func<string> read, Func<string, bool> accept, Action each = null)
        {
            string value = null;
            for (DateTime end = DateTime.Now.AddSeconds(15); DateTime.Now < end; Thread.Sleep(300))
            {
                each?.Invoke();
                value = read();
                if (accept(value))
                {
                    break;
                }
            }
            return value;
        }

        [Fact]
        public void Order_notify_stream_keeps_each_order()
        {
            using var excel = new Excel();
            var ids = new List<string>();
            // Each round places another order and reads the state of the newest one. The loop ends
            // once the stream has reported a state for the most recent order.
            string state = Until(() => ids.Count == 0 ? "" : PushClient.GetOrderStatefromOrderNotification(ids[ids.Count - 1]), s => s != "",
                () => ids.Add((string)JObject.Parse(RestApiClient.OrderStock("7203", "T", 2, 0, 2, 4, 100, 10, 0))["OrderId"]));
            Assert.Equal("約定-処理済", state);
            DateTime recv = default;
            Assert.True(PushClient.GetRecvDateTimefromOrderNotification(ids[ids.Count - 1], ref recv));
            // The receive time only has to lie within five minutes of now.
            Assert.True(Math.Abs((DateTime.Now - recv).TotalMinutes) < 5);
            // The position list gives the execution id of the newest order, which the pushed
            // position list must also hold.
            string executionId = (string)JArray.Parse(RestApiClient.PositionListStock("7203")).First(p => (string)p["orderID"] == ids[ids.Count - 1])["executionID"];
            Assert.Contains(executionId, PushClient.GetPositionListJson());
            Assert.Contains(ids[ids.Count - 1], PushClient.GetOrderListJson());
        }

        [Fact]
        public void REST_poll_keeps_the_order_lists()
        {
            using var excel = new Excel();
            string id = (string)JObject.Parse(RestApiClient.OrderStock("7203", "T", 2, 0, 2, 4, 100, 20, 1000))["OrderId"];
            // Waits until the poll has picked the order up at all, in any state.
            Assert.Equal("受付-処理済", Until(() => PushClient.GetOrderStatefromRESTAPIDATA(id), s => s != ""));
            Assert.Contains(id, PushClient.GetOrderInfoJsonfromRESTAPIDATA_Stock(id));
            RestApiClient.OrderCancelStock(id);
            // Waits for this exact state, because the poll can still report the earlier state for
            // a while after the cancel.
            Assert.Equal("取消-処理済", Until(() => PushClient.GetOrderStatefromRESTAPIDATA(id), s => s == "取消-処理済"));
        }

        [Fact]
        public void Quote_elements_land_in_their_RTData_slots()
        {
            using var excel = new Excel();
            var volume = excel.Connect("dayvolume", "6758", "T");
            // The three quotes are sent again on each round until the volume topic reads 1000. By
            // then the earlier ask and bid-size elements have also been handled.
            Assert.Equal("1000", excel.WaitFor(volume.Topic, v => "1000".Equals(v), () =>
            {
                standIn.Quote("Stock", "6758", "T", "Ask1", "2001");
                standIn.Quote("Stock", "6758", "T", "BidSize3", "700");
                standIn.Quote("Stock", "6758", "T", "DayVolume", "1000");
            }));
            // The second volume is what the running-total check relies on: 1500 − 1000 = 500.
            Assert.Equal("1500", excel.WaitFor(volume.Topic, v => "1500".Equals(v), () => standIn.Quote("Stock", "6758", "T", "DayVolume", "1500")));
            Assert.Equal("2001", excel.Connect("ask1", "6758", "T").Value);
            Assert.Equal("700", excel.Connect("bidsize3", "6758", "T").Value);
            // The running total counts the volume traded since the first one received.
            Assert.Equal("500", excel.Connect("lastchangedayvolume", "6758", "T").Value);
            // Quotes were fed only for exchange T, so the same element on M has nothing and reads
            // empty.
            Assert.Equal("", excel.Connect("ask1", "6758", "M").Value);
        }
    }
}
