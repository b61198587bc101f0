/*
 * Builds and sends ObtaTra's order and order-list requests on the REST API. The Order methods
 * assemble a JSON body as text and pass it to Post, while the OrderList methods build a query and
 * a GET. Both end in Send, which blocks on the shared HttpClient and turns a non-200 answer into
 * an error JSON. Every request carries the Bearer token it is given, and the base URL and client
 * are static and shared with ClassKabucomN, whose init copies them.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace ObtaTra
{
    /// <summary>
    /// ObtaTra's calls on the broker's REST API that ClassKabucomN hands on. Unlike kabucomRTD.RestApiClient,
    /// which fetches its own token, each call takes the caller's token (and API key where the caller has one).
    /// </summary>
    internal static class RestApiClient
    {
        // The base URL of the REST API, ending in "/". The setting KABUCOM_RESTAPI_URL (an environment
        // variable) points it elsewhere, for example at the stand-in server on this machine.
        internal static readonly string RESTAPI_URL = kabucomRTD.Option.GetSetting("KABUCOM_RESTAPI_URL", "https://prod.rest.api.kabu.co.jp/v1/");

        /// <summary>
        /// One client serves every request here, and ClassKabucomN.init copies this same instance
        /// rather than making its own.
        /// </summary>
        internal static readonly HttpClient http_client = new HttpClient();

        // The API key of the calls whose caller hands in none (the order lists), as in kabucomRTD.RestApiClient.
        private const string APIKEY = "YOUR_API_KEY";

        private static kabucomRTD.ClassLog log = kabucomRTD.ClassLog.GetInstance();

        /// <summary>
        /// The exchange code of a stock order as the API takes it ("t " -> "T").
        /// </summary>
        public static string NormalizeStockOrderExchange(string exchange)
        {
            // A null exchange becomes "" rather than throwing, and surrounding spaces go before
            // upper-casing, so " t " is sent as "T".
            return (exchange ?? "").Trim().ToUpperInvariant();
        }

        //現物株の発注
        public static string Order現物(string accessToken, string apikey, string symbol, string exchange, int buySell, int expireDate, int deliveryType, int accountType, double quantity, int frontOrderType, double price
                                     , string comment
                                     , int triggerSec_r, double triggerPrice_r, int underOver_r, int afterHitOrderType_r, double afterHitPrice_r //反対指値
                                     , double beforeHitPrice_w, int triggerSec_w, double triggerPrice_w, int underOver_w, int afterHitOrderType_w, double afterHitPrice_w //ダブル指値
                                     , double plusMinusPrice_u) //ｕターン執行値段
        {
            log.Info("", "Order現物");
            // The body is plain text concatenation: each field after the first is appended with a
            // leading comma, and expireDate is written as a quoted string while the other numbers
            // are left bare.
            String body = "{";
            body = body + "\"symbol\":\"" + symbol + "\" ";
            body = body + ",\"exchange\":\"" + NormalizeStockOrderExchange(exchange) + "\" ";
            body = body + ",\"buySell\":" + buySell.ToString() + " ";
            body = body + ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            body = body + ",\"deliveryType\":" + deliveryType.ToString() + " ";
            body = body + ",\"accountType\":" + accountType.ToString() + " ";
            body = body + ",\"quantity\":" + quantity.ToString() + " ";
            body = body + ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            body = body + ",\"price\":" + price.ToString() + " ";
            body = body + ",\"comment\":\"" + comment + "\" ";
            // Each optional block is written only when its key value is nonzero; with
            // triggerPrice_r 0 no reverseLimitOrder goes out, whatever the other _r arguments
            // hold.
            if (triggerPrice_r != 0)
            {
                body = body + ",\"reverseLimitOrder\":{\"triggerSec\":" + triggerSec_r.ToString() + " ,\"triggerPrice\":" + triggerPrice_r.ToString()
                    + " ,\"underOver\":" + underOver_r.ToString() + " ,\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ,\"afterHitPrice\":" + afterHitPrice_r.ToString() + " }";
            }
            if (beforeHitPrice_w != 0)
            {
                body = body + ",\"doubleLimitOrder\":{\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ,\"triggerSec\":" + triggerSec_w.ToString() + " ,\"triggerPrice\":" + triggerPrice_w.ToString()
                    + " ,\"underOver\":" + underOver_w.ToString() + " ,\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ,\"afterHitPrice\":" + afterHitPrice_w.ToString() + " }";
            }
            // The U-turn block always sends frontOrderType 90, whatever frontOrderType the main
            // order has.
            if (plusMinusPrice_u != 0)
            {
                body = body + ",\"uTurnOrder\":{\"frontOrderType\":90,\"executionPlusMinusLimit\":{\"plusMinusPrice\":" + plusMinusPrice_u.ToString() + " }}";
            }
            body = body + "}";
            // The caller's own API key goes into the header here, unlike OrderList.
            return Post("order/stock/", accessToken, apikey, body, "Order現物");
        }

        //プチ株（単元未満株）の発注
        public static string Orderプチ株(string accessToken, string apikey, string symbol, int buySell, int deliveryType, int accountType, double quantity, string comment, int pointUseAmount, int orderExecType)
        {
            log.Info("", "Orderプチ株");
            // Same text building as Order現物, but with no exchange, price or optional blocks.
            String body = "{";
            body = body + "\"symbol\":\"" + symbol + "\" ";
            body = body + ",\"buySell\":" + buySell.ToString() + " ";
            body = body + ",\"deliveryType\":" + deliveryType.ToString() + " ";
            body = body + ",\"accountType\":" + accountType.ToString() + " ";
            body = body + ",\"quantity\":" + quantity.ToString() + " ";
            body = body + ",\"comment\":\"" + comment + "\" ";
            body = body + ",\"pointUseAmount\":" + pointUseAmount.ToString() + " ";
            body = body + ",\"orderExecType\":" + orderExecType.ToString() + " ";
            body = body + "}";
            return Post("order/petit/", accessToken, apikey, body, "Orderプチ株");
        }

        public static string OrderList現物(string accessToken, int systemDayFrom, int systemDayTo)
        {
            return OrderList("order-list/stock", accessToken, systemDayFrom, systemDayTo);
        }

        public static string OrderList信用(string accessToken, int systemDayFrom, int systemDayTo)
        {
            return OrderList("order-list/margin", accessToken, systemDayFrom, systemDayTo);
        }

        private static string OrderList(string path, string accessToken, int systemDayFrom, int systemDayTo)
        {
            log.Info("", path);
            String query = "";
            // A zero day leaves that bound out, and each kept one starts with "&". The first "&"
            // is cut when the URL is built, so setting only systemDayTo=5 gives "?systemDayTo=5".
            if (systemDayFrom != 0)
            {
                query = query + "&systemDayFrom=" + systemDayFrom.ToString();
            }
            if (systemDayTo != 0)
            {
                query = query + "&systemDayTo=" + systemDayTo.ToString();
            }
            HttpRequestMessage requestMessage = new HttpRequestMessage(HttpMethod.Get, RESTAPI_URL + path + (query == "" ? "" : "?" + query.Substring(1)));
            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            // The order lists use the class's own APIKEY, since their callers hand in none.
            requestMessage.Headers.Add("x-api-key", APIKEY);
            return Send(requestMessage, path);
        }

        private static string Post(string path, string accessToken, string apikey, string body, string where)
        {
            // Each POST gets a fresh requestId, a GUID in "N" form (32 hex digits without dashes),
            // so no two calls share one.
            HttpRequestMessage requestMessage = new HttpRequestMessage(HttpMethod.Post, RESTAPI_URL + path + "?requestId=" + Guid.NewGuid().ToString("N"));
            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", apikey);
            requestMessage.Content = new StringContent(body, Encoding.UTF8, @"application/json");
            return Send(requestMessage, where);
        }

        // 200 returns the body as it came; any other status the error JSON that wraps it.
        private static string Send(HttpRequestMessage requestMessage, string where)
        {
            // Blocks the calling thread until the answer and its body are read; the status and the
            // body both go to the log under the caller's name.
            var response = http_client.SendAsync(requestMessage);
            response.Wait();
            String result = response.Result.Content.ReadAsStringAsync().Result;
            log.Info(response.Result.StatusCode.ToString(), where);
            log.Info(result, where);
            if (response.Result.StatusCode == HttpStatusCode.OK)
            {
                return result;
            }
            // Quotes in the body are backslash-escaped so it fits in a string field: a 400 with
            // body {"a":1} becomes
            // {"error":"original_error","StatusCode":"BadRequest","result":"{\"a\":1}"}.
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + result.Replace("\"", "\\\"") + "\"}";
        }
    }
}
