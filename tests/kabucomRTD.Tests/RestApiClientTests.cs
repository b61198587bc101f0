using System;
using System.Collections.Generic;
using System.Linq;
using kabucomRTD;
using Newtonsoft.Json.Linq;
using Xunit;

namespace kabucomRTD.Tests
{
    /// <summary>RestApiClient's calls against the stand-in, which keeps the orders it is sent.</summary>
    [Collection("stand-in")]
    public class RestApiClientTests
    {
        private readonly StandIn standIn;

        public RestApiClientTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        private static string OrderId(string result) => (string)JObject.Parse(result)["OrderId"];

        /// <summary>
        /// Single throws when the id is missing or appears twice.
        /// </summary>
        private static JToken Order(string list, string id) => JArray.Parse(list).Single(o => (string)o["orderID"] == id);

        [Fact]
        public void Cash_market_order_shows_in_the_order_execution_and_position_lists()
        {
            string id = OrderId(RestApiClient.OrderStock("7203", "T", 2, 0, 2, 4, 100, 10, 0));
            // The test expects frontOrderState 8 after a market order, 2 for a waiting one and 10
            // after a cancel.
            Assert.Equal(8, (int)Order(RestApiClient.OrderListStock(), id)["frontOrderState"]);
            Assert.Contains(JArray.Parse(RestApiClient.ExecutionListStock()), e => (string)e["orderID"] == id && (double)e["quantity"] == 100);
            Assert.Contains(JArray.Parse(RestApiClient.PositionListStock("7203")), p => (string)p["orderID"] == id && (double)p["leavesQuantity"] == 100);
        }

        [Fact]
        public void Margin_position_is_found_for_closing_and_closed()
        {
            string id = OrderId(RestApiClient.OrderMarginEntry("7203", "T", 1, 2, 4, 0, 100, 10, 0));
            // The margin position's executionID is the id that the close-position list calls
            // positionID.
            string executionId = (string)JArray.Parse(RestApiClient.PositionListMargin("7203")).Single(p => (string)p["orderID"] == id)["executionID"];

            // Filtered to this test's position, because other tests leave their own 7203 margin
            // positions on the server.
            List<RestApiClient.ClosePosition> close = RestApiClient.GetClosePositionListMargin_TargetEexecutionID("7203", "T", 0, 2)
                .Where(c => c.positionID == executionId).ToList();
            Assert.Equal(100, Assert.Single(close).quantity);

            string closeId = OrderId(RestApiClient.OrderMarginClose(close, "7203", "T", 1, 1, 4, 2, 0, 100, 10, 0));
            Assert.Equal(8, (int)Order(RestApiClient.OrderListMargin(), closeId)["frontOrderState"]);
            // A position closed in full drops out of the margin list.
            Assert.DoesNotContain(JArray.Parse(RestApiClient.PositionListMargin("7203")), p => (string)p["executionID"] == executionId);
            // An empty close list comes back with this message text and places no order.
            Assert.Contains("返済するポジション指定なし", RestApiClient.OrderMarginClose(new List<RestApiClient.ClosePosition>(), "7203", "T", 1, 1, 4, 2, 0, 100, 10, 0));
        }

        [Fact]
        public void Waiting_orders_are_cancelled_on_their_own_kind()
        {
            string cash = OrderId(RestApiClient.OrderStock("7203", "T", 2, 0, 2, 4, 100, 20, 1000));
            string margin = OrderId(RestApiClient.OrderMarginEntry("7203", "T", 1, 2, 4, 0, 100, 20, 1000));
            Assert.Equal(2, (int)Order(RestApiClient.OrderListMargin(), margin)["frontOrderState"]);

            Assert.Equal(cash, OrderId(RestApiClient.OrderCancelStock(cash)));
            Assert.Equal(10, (int)Order(RestApiClient.OrderListStock(), cash)["frontOrderState"]);
            // Cancels any waiting margin order on the server and returns a count, which must be
            // above zero because of this test's order.
            Assert.True(RestApiClient.OrderCancelMarginAll() > 0);
            Assert.Equal(10, (int)Order(RestApiClient.OrderListMargin(), margin)["frontOrderState"]);
        }

        [Fact]
        public void A_refused_call_comes_back_as_the_error_envelope()
        {
            // The same call as the cash market order, with 0 where that call passes 100, which the
            // server refuses.
            var error = JObject.Parse(RestApiClient.OrderStock("7203", "T", 2, 0, 2, 4, 0, 10, 0));
            Assert.Equal("original_error", (string)error["error"]);
            Assert.Equal("BadRequest", (string)error["StatusCode"]);
        }

        [Fact]
        public void Symbol_lookup_and_quotes()
        {
            // Preset to "x", so the later check for "" shows the call cleared it.
            string err = "x";
            string found = ClassKabucomEx.GetInstance().DLookupSymbolStock(ref err, "トヨタ");
            Assert.Equal("", err);
            Assert.Equal("7203", (string)JArray.Parse(found).Single()["symbol"]);
            Assert.Equal("", ClassKabucomEx.GetInstance().DLookupSymbolStock(ref err, ""));
            Assert.Contains("original_error", err);

            Assert.True((double)JArray.Parse(RestApiClient.RestAPI_QuotesStock("7203@T")).Single()["price"] > 0);
        }

        [Fact]
        public void Chart_legs_of_the_prices_given()
        {
            standIn.Quote("Stock", "7203", "T", "Price", "3020");
            var legs = JArray.Parse(RestApiClient.ChartLegStock("7203@T", LegType.day.ToString()));
            // Last is used because other tests may also have fed 7203 prices; the newest bar's
            // close must equal the price just fed.
            Assert.Equal(3020, (double)legs.Last["close"]);
        }

        /// <summary>
        /// The date as a number of the form yyyyMMdd, the form the business-day methods return.
        /// </summary>
        private static long Day(DateTime d) => long.Parse(d.ToString("yyyyMMdd"));

        /// <summary>
        /// Moves step days at a time until the day is a weekday: forward with 1, back with −1. A
        /// Saturday with step 1 becomes the Monday after it.
        /// </summary>
        private static DateTime Weekday(DateTime d, int step)
        {
            while (d.DayOfWeek == DayOfWeek.Saturday || d.DayOfWeek == DayOfWeek.Sunday)
            {
                d = d.AddDays(step);
            }
            return d;
        }

        [Fact]
        public void Business_day_arithmetic()
        {
            // Today, or the next weekday when today falls on a weekend; day0 is therefore never a
            // Saturday or Sunday.
            DateTime day0 = Weekday(DateTime.Now.Date, 1);
            Assert.Equal(Day(day0), RestApiClient.GetBussinessDay(0));
            Assert.Equal(Day(Weekday(day0.AddDays(1), 1)), RestApiClient.GetBussinessDay(1));
            Assert.Equal(Day(Weekday(day0.AddDays(-1), -1)), RestApiClient.GetBussinessDay(-1));
            // Monday minus day0's weekday is the offset back to that week's Monday: a Wednesday
            // gives 1 − 3 = −2 days.
            Assert.Equal(Day(day0.AddDays(DayOfWeek.Monday - day0.DayOfWeek)), RestApiClient.GetBussinessDay_1stofWeek(0));
            // The first day of the month, moved forward to a weekday when it falls on a weekend.
            Assert.Equal(Day(Weekday(new DateTime(day0.Year, day0.Month, 1), 1)), RestApiClient.GetBussinessDay_1stofMonth(0));
            // Three business days ahead must count back as 3.
            Assert.Equal(3, RestApiClient.GetDiffBussinessToday(RestApiClient.GetBussinessDay(3)));
            Assert.Equal("OK", RestApiClient.GetStatusCode_GetBussinessDay());
        }
    }
}
