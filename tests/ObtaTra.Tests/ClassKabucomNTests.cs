using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ObtaTra.Tests
{
    /// <summary>ClassKabucomN's REST jobs against the broker API stand-in; each test uses its own symbol.</summary>
    [Collection("stand-in server")]
    public class ClassKabucomNTests
    {
        /// <summary>
        /// The same token and key the fixture started the server with; the error test swaps in
        /// "wrong" to get Unauthorized.
        /// </summary>
        private const string T = StandInServer.Token, K = StandInServer.ApiKey;
        private const int 売 = 1, 買 = 2, 成行 = 10, 指値 = 20;
        private readonly StandInServer m_server;
        /// <summary>
        /// xUnit builds a new test-class instance for each test, so each test gets its own
        /// ClassKabucomN.
        /// </summary>
        private readonly ClassKabucomN m_kabucom = new ClassKabucomN();

        public ClassKabucomNTests(StandInServer server)
        {
            m_server = server;
        }

        /// <summary>
        /// Returns the one element whose field equals value, or null when none does;
        /// SingleOrDefault throws when two match, and the Cast needs every element to be an object.
        /// A null result makes the caller's next indexer throw instead of failing an assertion.
        /// </summary>
        private static JObject Find(string list, string field, string value)
        {
            return JArray.Parse(list).Cast<JObject>().SingleOrDefault(o => (string)o[field] == value);
        }

        [Fact]
        public void OrderStock_shows_waiting_in_the_stock_order_list()
        {
            // The response names the id "OrderId" while list entries use "orderID". The exchange
            // is passed as "t", yet the list is expected to show "T".
            string orderId = (string)JObject.Parse(m_kabucom.RestAPI_OrderStock(T, K, "1301", "t", 買, 0, 2, 4, 100, 指値, 500))["OrderId"];

            JObject order = Find(m_kabucom.RestAPI_OrderListStock(T), "orderID", orderId);
            Assert.Equal("T", (string)order["exchange"]);
            // All 100 still left means nothing filled, which is what the test name calls waiting;
            // no quote is fed for 1301 here.
            Assert.Equal(100, (double)order["leavesQuantity"]);
        }

        [Fact]
        public void OrderPetitStock_executes_at_the_last_price_into_executions_positions_and_cash()
        {
            // Read first because the wallet belongs to the shared server, so only the change this
            // order causes is checked.
            double cash = (double)JObject.Parse(m_kabucom.RestAPI_WalletCash(T, K, "", ""))["stockAccountWallet"];
            m_server.Quote("Stock", "1332", "T", 800);
            string orderId = (string)JObject.Parse(m_kabucom.RestAPI_OrderPetitStock(T, K, "1332", 買, 2, 4, 5))["OrderId"];

            Assert.Equal(800, (double)Find(m_kabucom.RestAPI_ExecutionListStock(T, K), "orderID", orderId)["price"]);
            // Single holds because no other test trades 1332.
            Assert.Equal(5, (double)JArray.Parse(m_kabucom.RestAPI_PositionListStock(T, K, "1332")).Single()["leavesQuantity"]);
            // 5 shares at the fed price of 800 are 5 × 800 = 4000 taken from the wallet.
            Assert.Equal(cash - 4000, (double)JObject.Parse(m_kabucom.RestAPI_WalletCash(T, K, "", ""))["stockAccountWallet"]);
        }

        [Fact]
        public void OrderMarginClose_sends_the_queued_positions()
        {
            m_server.Quote("Stock", "1605", "T", 1500);
            string entryId = (string)JObject.Parse(m_kabucom.RestAPI_OrderMarginEntry(T, K, "1605", "T", 1, 買, 4, 2, 0, 300, 成行, 0))["OrderId"];
            // The entry's executionID is the position id used to close it; the final assertion
            // finds the position by the same field.
            string positionId = (string)Find(m_kabucom.RestAPI_ExecutionListMargin(T, K), "orderID", entryId)["executionID"];

            // Queues 100 of the 300 held before the close call, which sends what is queued.
            m_kabucom.RestAPI_OrderMarginClose_AddClosePosition(positionId, 100);
            string closeId = (string)JObject.Parse(m_kabucom.RestAPI_OrderMarginClose(T, K, "1605", "T", 1, 売, 4, 2, 0, 100, 成行, 0))["OrderId"];

            Assert.Equal(100, (double)Find(m_kabucom.RestAPI_OrderListMargin(T), "orderID", closeId)["cumQuantity"]);
            // 300 bought minus 100 closed leaves 200 on the position.
            Assert.Equal(200, (double)Find(m_kabucom.RestAPI_PositionListMargin(T, K, "1605"), "executionID", positionId)["leavesQuantity"]);
        }

        [Fact]
        public void OrderMarginClose_after_ClrClosePosition_sends_nothing()
        {
            m_kabucom.RestAPI_OrderMarginClose_AddClosePosition("E1", 100);
            m_kabucom.RestAPI_OrderMarginClose_ClrClosePosition();

            // With the queue cleared, the close call comes back with this error JSON, whose
            // StatusCode is empty. A refusal from the server instead carries the HTTP status name,
            // as the error-status test checks.
            Assert.Equal("{\"error\":\"original_error\",\"StatusCode\":\"\",\"result\":\"ORG0001\"}",
                m_kabucom.RestAPI_OrderMarginClose(T, K, "1605", "T", 1, 売, 4, 2, 0, 100, 成行, 0));
        }

        [Fact]
        public void OrderReceipt_turns_a_margin_buy_into_stock_held_and_OrderDelivery_closes_a_margin_sell_with_it()
        {
            m_server.Quote("Stock", "1721", "T", 2000);
            m_kabucom.RestAPI_OrderMarginEntry(T, K, "1721", "T", 1, 買, 4, 2, 0, 200, 成行, 0);
            m_kabucom.RestAPI_OrderMarginEntry(T, K, "1721", "T", 1, 売, 4, 2, 0, 50, 成行, 0);

            // Receipt takes the 200 bought on margin into stock held; Delivery then uses 50 of
            // that stock to close the 50 sold on margin.
            Assert.Contains("OrderId", m_kabucom.RestAPI_OrderReceipt(T, K, "1721", "T", 200, 4, 4));
            Assert.Contains("OrderId", m_kabucom.RestAPI_OrderDelivery(T, K, "1721", "T", 50, 4, 4));

            // 200 received minus 50 delivered leaves 150 held, and both margin positions end at
            // zero.
            Assert.Equal(150, JArray.Parse(m_kabucom.RestAPI_PositionListStock(T, K, "1721")).Sum(p => (double)p["leavesQuantity"]));
            Assert.Equal(0, JArray.Parse(m_kabucom.RestAPI_PositionListMargin(T, K, "1721")).Sum(p => (double)p["leavesQuantity"]));
        }

        [Fact]
        public void OrderFutureEntry_executes_into_a_position_and_CancelOrderFuture_ends_a_waiting_one()
        {
            m_server.Quote("Future", "161060023", "2", 38000);
            // The market order fills against the fed 38000; the 指値 order at 37000 for 2 is the one
            // expected to wait.
            string filledId = (string)JObject.Parse(m_kabucom.RestAPI_OrderFutureEntry(T, K, "161060023", "2", 買, 0, 1, 成行, 1, 0))["OrderId"];
            string waitingId = (string)JObject.Parse(m_kabucom.RestAPI_OrderFutureEntry(T, K, "161060023", "2", 買, 0, 2, 指値, 1, 37000))["OrderId"];

            // The cancel reply is only checked for holding the id.
            Assert.Contains(waitingId, m_kabucom.RestAPI_CancelOrderFuture(T, K, waitingId));

            Assert.Equal(2, (double)Find(m_kabucom.RestAPI_OrderListFuture(T, K), "orderID", waitingId)["cancelQuantity"]);
            // Single shows that only the market order executed; the cancelled one left no
            // execution.
            Assert.Equal(filledId, (string)JArray.Parse(m_kabucom.RestAPI_ExecutionListFuture(T, K)).Single()["orderID"]);
            Assert.Equal(1, (double)JArray.Parse(m_kabucom.RestAPI_PositionListFuture(T, K, "161060023")).Single()["leavesQuantity"]);
        }

        [Fact]
        public void An_error_status_comes_back_wrapped_in_the_error_json()
        {
            // An id the server never issued, so it answers with an error status.
            JObject error = JObject.Parse(m_kabucom.RestAPI_CancelOrderOption(T, K, "NOSUCHORDER"));

            Assert.Equal("original_error", (string)error["error"]);
            Assert.Equal("BadRequest", (string)error["StatusCode"]);
            // result carries the server's error body as a string, so it is parsed a second time.
            Assert.NotNull(JObject.Parse((string)error["result"])["Message"]);   // the server's own error body
            Assert.Equal("Unauthorized", (string)JObject.Parse(m_kabucom.RestAPI_OrderListMarginchange("wrong", K))["StatusCode"]);
        }

        [Fact]
        public void Option_lists_hold_no_option_orders()
        {
            // No test in this class places an option order, so all three lists are expected to be
            // empty.
            Assert.Empty(JArray.Parse(m_kabucom.RestAPI_OrderListOption(T, K)));
            Assert.Empty(JArray.Parse(m_kabucom.RestAPI_ExecutionListOption(T, K)));
            Assert.Empty(JArray.Parse(m_kabucom.RestAPI_PositionListOption(T, K)));
        }

        [Fact]
        public void ChartLegIndex_makes_a_bar_of_the_prices_given()
        {
            // Four prices for 101 on OD, which no other test quotes, so they should form a single
            // bar.
            foreach (double price in new[] { 2700.0, 2750.0, 2690.0, 2720.0 })
            {
                m_server.Quote("Index", "101", "OD", price);
            }

            JObject leg = (JObject)JArray.Parse(m_kabucom.RestAPI_ChartLegIndex(T, K, "101@OD", "day")).Single();
            // Open is the first price (2700), high the largest (2750), low the smallest (2690) and
            // close the last (2720).
            Assert.Equal(new[] { 2700.0, 2750.0, 2690.0, 2720.0 }, new[] { (double)leg["open"], (double)leg["high"], (double)leg["low"], (double)leg["close"] });
        }
    }
}
