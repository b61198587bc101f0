/*
 * Wraps a brokerage REST API in blocking static calls that return the response body as a string.
 * Each call builds a query string or a hand-assembled JSON body, sends it through one shared
 * HttpClient with a bearer token and an x-api-key header, and waits for the result. Order,
 * position and execution calls get their token from ACGAccessToken and, on a 401, call Refresh and
 * retry once. Market-data calls use CCGAccessToken and call Disable before their single retry.
 * Most failures come back as a JSON string carrying error "original_error", the status code and
 * the escaped body, not as exceptions. The shared state is a request counter and a lock-guarded
 * business-day table, and the bulk-cancel and close-position helpers build on the list calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Quanolor.ApiNext.Dist.GRPCProto;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using Codeplex.Data;
using FlaUI.Core;
using FlaUI.Core.AutomationElements;
using Microsoft.Win32;
using log4net.Appender;
using FileAppender = log4net.Appender.FileAppender;

namespace kabucomRTD
{
    /// <summary>
    /// Every member is static, so all callers share one HttpClient, one request counter and one
    /// business-day table for the life of the process.
    /// </summary>
    public static class RestApiClient
    {
        /// <summary>
        /// Sent unchanged as the x-api-key header on every request built in this class, alongside
        /// the bearer token.
        /// </summary>
        private const string APIKEY = "YOUR_API_KEY";
        /// <summary>
        /// Each method appends its relative path and query to this base by plain string
        /// concatenation. A configured value therefore needs the same trailing slash as the default
        /// for paths such as "quotes/stock" to land under it.
        /// </summary>
        private static string RESTAPI_URL = Option.GetSetting("KABUCOM_RESTAPI_URL", "https://prod.rest.api.kabu.co.jp/v1/");

        //コールカウンタのログクラス
        static ClassLog log = ClassLog.GetInstance(); //20230912 add

        //200 ok
        //"erro":source api ソース元API(配当、市況、iboarder など）からエラーが発生

        //400 invalid
        //404 symbol not exist
        //1002006 stock response cannot get
        //1002016 option repsonse cannot get
        //"erro":original エラーが発生した場合
        //1000002    予期せぬエラー
        //1000005    証券コードが不正です。
        //1001008    アクセストークンが空です。
        //1001004    アクセストークンが未検証です。
        //1001006    アクセストークンの検証に失敗しました。

        //401 unforther
        //4001001    現物アクセストークンの認証エラー
        //4002001    信用アクセストークンの認証エラ－

        //403 forbiden
        //4011002    現物パスワードが一致しません。
        //4021002    信用パスワードが一致しません。

        //500 inner situation error

        static readonly HttpClient http_client = new();

        /// <summary>
        /// Raised by one after each SendAsync and read back by GetCallApiCnt. Each 401 retry sends
        /// a second request, so it adds a second count, and a send whose wait later throws has
        /// still been counted.
        /// </summary>
        private static long m_callrestapi_cnt = 0; //20230912 add

        //HTTP REST API
        public static string OrderList(string sendurl , int systemDayFrom=0, int systemDayTo=0 , bool bReTry = false)
        {
            // Shared GET helper for every order-list endpoint. It takes an ACG token, appends the
            // optional day filters, sends the request, and on a first 401 refreshes the token and
            // calls itself once more with bReTry set.
            log.Info("", "OrderList"); //240215/add

            // The unmodified path is kept because sendurl is extended with the query below. The
            // retry must start from the bare path, or the day filters would be appended a second
            // time.
            String orgurl = sendurl;

            (String accessToken, String errmsg) =
                ACGAccessToken.Get(false, "account wallet order"); //実物全権
              
            // With no token, nothing is sent and the counter is not raised. The caller gets the
            // usual error JSON with StatusCode "0" and a fixed authentication-error message.
            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            // Records whether a '?' has been written, so that the first parameter gets '?' and any
            // later one gets '&'. For example, from=1 and to=2 give
            // "?systemDayFrom=1&systemDayTo=2", only to=2 gives "?systemDayTo=2", and both zero
            // add no query at all.
            bool firstopt = false ;

            // A zero value is treated as "not given", so the parameter is left out entirely. A
            // caller therefore cannot send a literal 0 as a filter.
            if (systemDayFrom!=0)
            {
                if( !firstopt)
                {
                    sendurl = sendurl + "?";
                }else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "systemDayFrom=" + systemDayFrom.ToString();
            }

            if (systemDayTo != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "systemDayTo=" + systemDayTo.ToString() ;
            }
            // The base URL, the path and the query are joined as one string, and the Uri
            // constructor throws here if that result is not a valid absolute URI.
            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            // A new HttpRequestMessage is built per call, so these headers are set on the request
            // rather than on the shared client's default headers.
            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);
            
            // SendAsync is started and the counter is raised before waiting, so the count also
            // covers requests whose wait then throws.
            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add

            // Wait blocks the calling thread until the response arrives. A network failure
            // surfaces here as an AggregateException, which this method does not catch, so it
            // reaches the caller.
            response.Wait();

            // The status code is logged on every path, before the body is read or any decision is
            // made.
            log.Info(response.Result.StatusCode.ToString(), "OrderList"); //240215/add

            // Only 200 counts as success and returns the raw body. Every other status ends in the
            // error JSON, whose result field is the body with each double quote escaped, so the
            // wrapper stays valid JSON even when the server's body is itself JSON.
            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }else if (response.Result.StatusCode == System.Net.HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // This retry happens only on the first attempt. If Refresh returns an empty
                // string, the 401 falls through to the error JSON, and the retried call has bReTry
                // true, so it can never retry again.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.OrderList(orgurl, systemDayFrom, systemDayTo, true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }
        /// <summary>
        /// The order-list wrappers differ only in the path they pass. Each one logs its own name
        /// before OrderList logs again, and all of them send no day filter unless the caller gives
        /// one.
        /// </summary>
        public static string OrderListStock(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListStock"); //240215/add
            return RestApiClient.OrderList( "/order-list/stock", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Same as the stock wrapper but aimed at the margin order list. OrderCancelMarginAll reads
        /// its output to find the orders to cancel.
        /// </summary>
        public static string OrderListMargin(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListMargin"); //240215/add
            return RestApiClient.OrderList("/order-list/margin", systemDayFrom, systemDayTo);
        }
        /// <summary>
        /// Reaches the margin-change order list through the shared helper, which adds the same
        /// token handling and single 401 retry.
        /// </summary>
        public static string OrderListMarginChange(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListMarginChange"); //240215/add
            return RestApiClient.OrderList("/order-list/marginchange", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// The path segment "Fund" is passed with its capital letter exactly as written here.
        /// </summary>
        public static string OrderListFund(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListFund"); //240215/add
            return RestApiClient.OrderList("/order-list/Fund", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Reaches the future order list, with the same optional day filters as the other wrappers.
        /// </summary>
        public static string OrderListFuture(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListFuture"); //240215/add
            return RestApiClient.OrderList("/order-list/future", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Reaches the option order list. Zero day arguments leave the query empty.
        /// </summary>
        public static string OrderListOption(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "OrderListOption"); //240215/add
            return RestApiClient.OrderList("/order-list/option", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Cancels the listed stock orders first and then the margin orders, and returns the sum of
        /// the two counts. Each helper catches its own exceptions and returns its partial count, so
        /// a failure in the stock pass does not stop the margin pass.
        /// </summary>
        public static int OrderCancelAll() {
            int cancelCnt = 0;

            try
            {

                cancelCnt += OrderCancelStockAll();
                cancelCnt += OrderCancelMarginAll();

            }catch(Exception ex)
            {
                // Reached only by an exception that escapes both helpers. The count gathered so
                // far is still returned.
                log.Warn(ex.ToString(), "OrderCancelAll"); //240215/add
            }


            return cancelCnt;
        }
        /// <summary>
        /// Fetches the unfiltered stock order list and sends one cancel per element. The result
        /// counts cancel calls that returned without throwing, not cancellations the server
        /// confirmed, since OrderCancel itself turns errors into strings.
        /// </summary>
        public static int OrderCancelStockAll() {
            int cancelCnt = 0;

            try {

                String Result = RestApiClient.OrderListStock();
                // An error reply from OrderList is still valid JSON, a single object, so parsing
                // succeeds and the array check below filters it out.
                dynamic parsed = DynamicJson.Parse(Result);

                // Only an array reply is walked. The error object and any non-array reply lead to
                // a count of zero.
                if (parsed.IsArray)
                {
                    foreach (var data in parsed)
                    {
                        try
                        {
                            // Each element's orderID is cast to a string and passed to the stock
                            // cancel endpoint. An exception for one order is swallowed by the
                            // empty catch, so the loop continues with the next one.
                            RestApiClient.OrderCancelStock((String)data.orderID);
                            cancelCnt++;
                        }
                        catch { }
                    }
                }

            }
            catch(Exception ex) {
                log.Warn(ex.ToString(), "OrderCancelStockAll"); //240215/add
            }
            return cancelCnt;
        }
        /// <summary>
        /// Same walk as the stock version, but it reads the margin order list and sends each
        /// orderID to the margin cancel endpoint.
        /// </summary>
        public static int OrderCancelMarginAll() {
            int cancelCnt = 0;

            try {

                String Result = RestApiClient.OrderListMargin();
                dynamic parsed = DynamicJson.Parse(Result);

                if (parsed.IsArray)
                {
                    foreach (var data in parsed)
                    {
                        try
                        {
                            // A throw skips only this order's increment. A non-OK cancel reply is
                            // not an exception, so it is still counted.
                            RestApiClient.OrderCancelMargin((String)data.orderID);
                            cancelCnt++;

                        }
                        catch { }
                    }
                }

            }
            catch(Exception ex) {
                log.Warn(ex.ToString(), "OrderCancelMarginAll"); //240215/add
            }
            return cancelCnt;
        }

        /// <summary>
        /// Shared POST helper for the cancel endpoints. The body is {"orderId":...}, the token
        /// comes from ACG with one refresh-and-retry on 401, and any exception is logged and turned
        /// into an empty string, which callers can tell apart from the error JSON.
        /// </summary>
        public static string OrderCancel(string sendurl , String aOrderID, bool bReTry = false)
        {
            try
            {

                //オーダーIDキャンセル
                log.Info("", "OrderCancel"); //240215/add

                (String accessToken, String errmsg) =
                    ACGAccessToken.Get(false, "account wallet order"); //実物全権
              
                // A missing token returns the error JSON without sending anything and without
                // touching the counter.
                if (accessToken == "")
                {
                    return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
                }

                HttpRequestMessage requestMessage = new HttpRequestMessage();
                requestMessage.Method = HttpMethod.Post;
                // Cancel paths are passed without a leading slash and with no query, so the retry
                // can reuse sendurl as it stands.
                String url = RESTAPI_URL + sendurl;

                requestMessage.RequestUri = new Uri(url);

                requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
                requestMessage.Headers.Add("x-api-key", APIKEY);

                // The body is assembled by concatenation, and the ID is inserted as given. For
                // example, aOrderID "X1" gives {"orderId":"X1" }, where the space before the brace
                // is harmless JSON whitespace.
                String body = "{";
                body = body + "\"orderId\":\"" + aOrderID + "\" ";
                body = body + "}";

                var content = new StringContent(
                    body,
                    Encoding.UTF8,
                    @"application/json"
                );

                requestMessage.Content = content;

                // The counter is raised once per attempt, so a cancel that retries after a 401
                // adds two.
                var response = http_client.SendAsync(requestMessage);
                m_callrestapi_cnt++;
                response.Wait();

                log.Info(response.Result.StatusCode.ToString(), "OrderCancel"); //240215/add
                // The body is logged as well as the status, and it is read again below for the
                // return value.
                log.Info(response.Result.Content.ReadAsStringAsync().Result, "OrderCancel"); //240215/add

                if (response.Result.StatusCode == HttpStatusCode.OK)
                {
                    return response.Result.Content.ReadAsStringAsync().Result;
                }
                else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
                {
                    // On a first 401, a successful refresh leads to one more attempt with bReTry
                    // true. A failed refresh falls through to the error JSON.
                    if (ACGAccessToken.Refresh("") != "")
                    {
                        //リフレッシュ成功したので、リトライ
                        return RestApiClient.OrderCancel(sendurl, aOrderID, true);
                    }
                }

                //エラーならば　original
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }catch(Exception ex) {
                log.Warn(ex.ToString(), "OrderCancel"); //240215/add
            }
            // Reached only from the catch block. The empty string means an exception occurred, as
            // opposed to an HTTP error reply.
            return "";
        }

        /// <summary>
        /// The cancel wrappers pass bReTry false explicitly, so each call from outside starts with
        /// one retry available.
        /// </summary>
        public static string OrderCancelStock( String aOrderID)
        {
            log.Info("", "OrderCancelStock"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/stock",aOrderID , false);
        }
        /// <summary>
        /// This is the margin cancel entry point used by OrderCancelMarginAll for each listed
        /// order.
        /// </summary>
        public static string OrderCancelMargin(String aOrderID)
        {
            log.Info("", "OrderCancelMargin"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/margin",aOrderID , false);
        }
        /// <summary>
        /// Sends the cancel to the margin-change path through the shared helper.
        /// </summary>
        public static string OrderCancelMarginChange(String aOrderID)
        {
            log.Info("", "OrderCancelMarginChange"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/marginchange",aOrderID , false);
        }
        /// <summary>
        /// The capitalised "Fund" path segment is kept as written, matching the fund order-list
        /// wrapper.
        /// </summary>
        public static string OrderCancelFund(String aOrderID)
        {
            log.Info("", "OrderCancelFund"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/Fund",aOrderID, false);
        }
        /// <summary>
        /// Sends the cancel to the future path. The result is the body, the error JSON, or "" after
        /// an exception.
        /// </summary>
        public static string OrderCancelFuture(String aOrderID)
        {
            log.Info("", "OrderCancelFuture"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/future",aOrderID, false);
        }
        /// <summary>
        /// Sends the cancel to the option path through the same helper.
        /// </summary>
        public static string OrderCancelOption(String aOrderID)
        {
            log.Info("", "OrderCancelOption"); //240215/add
            return RestApiClient.OrderCancel("cancel-order/option",aOrderID , false);
        }


        //銘柄コードを返す ダウ　￥　ドル　で問い合わせを行う　直近の日付のライブで銘柄コードを返す
        public static string LookupSymbolStock(String keyword)
        {
            // Looks up a symbol by keyword using a CCG token. Unlike most other calls, it has no
            // empty-token check and no 401 retry, so any non-OK status goes straight to the error
            // JSON.
            log.Info("", "LookupSymbolStock"); //240215/add
            String accessToken = CCGAccessToken.Get();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "lookup-symbol/stock";

            // Nothing can set firstopt before this test, so the '?' branch is always taken and the
            // keyword is always sent. For example, keyword "K" yields
            // "lookup-symbol/stock?keyword=K".
            bool firstopt = false;

            if (!firstopt)
            {
                sendurl = sendurl + "?";
            }
            else
            {
                sendurl = sendurl + "&";
            }
            firstopt = true;

            {
                // The keyword is appended as given, with no encoding done in this method.
                sendurl = sendurl + "keyword=" + keyword;
            }
            
            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            // Waits synchronously like every other sender, and raises the shared counter before
            // the wait.
            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            // Both the status and the full body are logged before the result is chosen.
            log.Info(response.Result.StatusCode.ToString(), "LookupSymbolStock"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "LookupSymbolStock"); //240215/add

            // Only 200 returns the raw body. Everything else returns the error JSON built from
            // this single response.
            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }

              
            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        /// <summary>
        /// Sends the quote request and returns the Task that has already been waited on, so the
        /// caller can read Result without blocking and decide whether to retry. Token caching and
        /// invalidation are left to CCGAccessToken.
        /// </summary>
        private static Task<HttpResponseMessage> RestAPI_QuotesStock_Main(string ticket, string addElementGroup = "fourprice,depth")
        {
            // The token is fetched on every call, so a Disable issued by the caller between two
            // calls makes the next call get a fresh token.
            String accessToken = CCGAccessToken.Get();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "quotes/stock";

            // The ticket is always sent first with '?'. With the default group this gives
            // "quotes/stock?ticket=T&addElementGroup=fourprice,depth", and an empty group gives
            // just "quotes/stock?ticket=T".
            bool firstopt = false;

            if (!firstopt)
            {
                sendurl = sendurl + "?";
            }
            else
            {
                sendurl = sendurl + "&";
            }
            firstopt = true;

            {
                sendurl = sendurl + "ticket=" + ticket;
            }

            // An empty string drops addElementGroup from the query, so the server's own default
            // applies instead of "fourprice,depth".
            if (addElementGroup != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                {
                    sendurl = sendurl + "addElementGroup=" + addElementGroup;
                }
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "RestAPI_QuotesStock_Main"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "RestAPI_QuotesStock_Main"); //240215/add

            // The Task is already complete here, so the caller's reads of Result return at once.
            return response;
        }

        /// <summary>
        /// Returns the quote body on 200. On 401 it disables the cached CCG token and issues
        /// exactly one more request, and the error JSON then reflects that second response.
        /// </summary>
        public static string RestAPI_QuotesStock(string ticket, string addElementGroup = "fourprice,depth")
        {

            var response = RestApiClient.RestAPI_QuotesStock_Main(ticket , addElementGroup);

            if( response.Result.StatusCode == System.Net.HttpStatusCode.OK )
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }

            //401でキャッシュを無効にして1回だけリトライしてみる
            if (response.Result.StatusCode == System.Net.HttpStatusCode.Unauthorized) //401
            {
                // Disable comes before the second call, so RestAPI_QuotesStock_Main fetches a
                // token again instead of reusing the one that was rejected.
                CCGAccessToken.Disable();
                response = RestApiClient.RestAPI_QuotesStock_Main(ticket, addElementGroup);
                if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
                {
                    return response.Result.Content.ReadAsStringAsync().Result;
                }

            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";

        }


        //指定した日付のどっから離れているかを返す。-1：昨日、1：明日 
        public static long GetDiffBussinessToday( long targetyyyyMMdd )
        {



            //今日の日付を求める
            RestApiClient.GetBussinessDay(0);

            // GetBussinessDay(0) has just been called only for its side effect of loading the
            // table. The loop then searches for the offset whose stored yyyyMMdd equals the
            // target; for example, a target stored under key -1 returns -1.
            foreach (var pair in m_GetBussinessDay_dic)
            {
                if(pair.Value == targetyyyyMMdd )
                {
                    return pair.Key;
                }
            }

            // Returned when no entry matches, which includes dates outside the loaded range and
            // the case where the table could not be loaded at all.
            return -9999;
        }


        /// <summary>
        /// Builds the business-day query from two offsets, leaving out whichever is zero. For
        /// example, (-365, 365) gives "date/businessday?tminus=-365&amp;tplus=365", and (0, 5)
        /// gives "date/businessday?tplus=5".
        /// </summary>
        private static Task<HttpResponseMessage> GetBussinessDay_Main(long tminus = 0, long tplus = 0)
        {
            String accessToken = CCGAccessToken.Get();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "date/businessday";

            bool firstopt = false;

            // A zero tminus is not sent, so the call cannot ask explicitly for zero days back.
            if (tminus != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                sendurl = sendurl + "tminus=" + tminus.ToString();
            }

            if (tplus != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                {
                    sendurl = sendurl + "tplus=" + tplus.ToString();
                }
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            // This is a plain request with no retry of its own. GetBussinessDay handles a 401 by
            // disabling the token and calling this method again.
            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "GetBussinessDay_Main"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "GetBussinessDay_Main"); //240215/add

            // The completed Task is returned so the caller can branch on its StatusCode.
            return response;
        }

        /// <summary>
        /// Holds the text of the status from the latest fetch attempt. It stays "" until
        /// GetBussinessDay first fetches, and GetStatusCode_GetBussinessDay exposes it.
        /// </summary>
        private static string StatusCode_GetBussinessDay = "";
        /// <summary>
        /// Starts at DateTime(0), so the 60-second gate passes on the first call. It is updated
        /// only when a fetch gets a 503.
        /// </summary>
        private static DateTime last_GetBussinessDay_dt = new DateTime(0);

        /// <summary>
        /// Holds the yyyyMMdd day of the latest fetch attempt as a number. Its starting value is
        /// below any current day, so the first call always fetches.
        /// </summary>
        private static long m_GetBussinessDay_AccessDay = 20000101;
        /// <summary>
        /// Maps a business-day offset (0 for the current day, -1 for the previous, 1 for the next)
        /// to that day as a yyyyMMdd number. Only GetBussinessDay fills it, and the week, month and
        /// diff helpers read it.
        /// </summary>
        private static Dictionary<int,long> m_GetBussinessDay_dic  = new Dictionary<int, long>();

        /// <summary>
        /// Serialises the check, the fetch and the read in GetBussinessDay, so two threads cannot
        /// load the table at the same moment.
        /// </summary>
        private static object lockGetBussinessDay = new object(); //20230912 add


        /// <summary>
        /// Exposes the last fetch status text. It is "" before any fetch has been made.
        /// </summary>
        public static string GetStatusCode_GetBussinessDay()
        {
            return StatusCode_GetBussinessDay;
        }

        //-1:昨日 1:明日
        public static long GetBussinessDay(int aRelativeDay) //20240325/modify
        {
            // Stays 0 unless the lookup below succeeds, so every failure path returns 0.
            long ret = 0;
            try
            {

                // The whole check, fetch and lookup runs under the lock, including the network
                // wait, so concurrent callers queue behind a slow fetch.
                lock (lockGetBussinessDay)
                {
                    // Today's number comes from Global.GetJSTNow, while the 60-second gate below
                    // uses DateTime.Now. The two clocks serve different purposes.
                    int currentDay = int.Parse(Global.GetJSTNow().ToString("yyyyMMdd"));
                    // A refetch is considered only once 60 seconds have passed since
                    // last_GetBussinessDay_dt. That stamp moves only on a 503, so after a 503
                    // every call in the next minute serves the existing table without fetching.
                    if( 60 <= (DateTime.Now - last_GetBussinessDay_dt).TotalSeconds)
                    {
                        // A refetch happens when the day has advanced or the table is empty. The
                        // access day is recorded before the request, so a failed fetch is not
                        // retried the same day while the table still holds entries.
                        if (m_GetBussinessDay_AccessDay < currentDay || m_GetBussinessDay_dic.Count == 0)
                        {

                            m_GetBussinessDay_AccessDay = currentDay;
                            //今日の日付を求める
                            var response = RestApiClient.GetBussinessDay_Main(-365, 365);

                            // A 401 disables the cached CCG token and fetches once more. A 503
                            // instead records the time, which holds off further fetches for 60
                            // seconds. Only the first response is checked for either case.
                            if (response.Result.StatusCode == System.Net.HttpStatusCode.Unauthorized) //401
                            {
                                CCGAccessToken.Disable();
                                response = RestApiClient.GetBussinessDay_Main(-365, 365);
                            }
                            else if (response.Result.StatusCode == System.Net.HttpStatusCode.ServiceUnavailable)
                            {
                                //今日取れなかった場合は、次回コールするまで、取得しない。
                                last_GetBussinessDay_dt = DateTime.Now;

                            }

                            // Records the status of the final response, which is the retried one
                            // after a 401.
                            StatusCode_GetBussinessDay = response.Result.StatusCode.ToString();

                            // On 200, each element's t and day are upserted into the table.
                            // Offsets missing from the new reply keep their old values instead of
                            // being removed.
                            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
                            {
                                var result = response.Result.Content.ReadAsStringAsync().Result;
                                dynamic parsed = DynamicJson.Parse(result);

                                foreach (var data in parsed)
                                {
                                    int t = (int)data.t;
                                    // The day arrives as a string and is parsed to a long, so a
                                    // malformed value throws and ends in the catch that returns 0.
                                    long day = long.Parse(data.day);

                                    if (!m_GetBussinessDay_dic.ContainsKey(t))
                                    {
                                        m_GetBussinessDay_dic.Add(t, day);
                                    }
                                    else
                                    {
                                        m_GetBussinessDay_dic[t] = day;
                                    }
                                }
                            }
                            else
                            {
                                // A non-200 fetch logs the body and returns 0 from inside the
                                // lock. The lock is still released on the way out.
                                log.Info( "GetBussinessDay()でエラー({0})" , response.Result.Content.ReadAsStringAsync().Result );

                                //エラーならば　安全に0で返しておく
                                return 0;
                            }
                        }
                    }

                    // A missing offset throws KeyNotFoundException, which the catch turns into 0.
                    // For example, asking for 400 when only ±365 was loaded returns 0.
                    ret = m_GetBussinessDay_dic[aRelativeDay];
                }
            }
            catch
            {
                // Any exception, from parsing, network waits or a missing key, yields 0 and a log
                // line. It is not passed on to the caller.
                ret = 0;
                log.Info("GetBussinessDay()で例外発生"); //240215/add
            }

            return ret;
        }

        //今週の最初の営業日を求める　
        public static long GetBussinessDay_1stofWeek(int aRelativeDay) //20240325/modify
        {
            // This helper does not load the table itself, so GetBussinessDay must have filled it
            // first. Otherwise the result is 0 with a warning.
            if (m_GetBussinessDay_dic.Count == 0)
            {
                log.Warn("m_GetBussinessDay_ht.Count=0", "GetBussinessDay_1stofWeek"); //240215/add
                return 0;
            }

            // Holds the most recent day accepted while walking backwards. Only the walk below
            // updates it.
            long ret = 0;

            //日曜日からスタートして、一番若い土曜日がかえってくればいいはず
            DayOfWeek idofw = DayOfWeek.Saturday;

            // Here aRelativeDay counts backwards: i becomes key -i, so 0 starts from the current
            // day and 2 starts from two business days earlier. The walk stops at Count/2; with 731
            // entries, for example, i stays below 365.
            for (int i = aRelativeDay; i < m_GetBussinessDay_dic.Count / 2; i++)
            {
                int aRelative = i * -1;

                // This read is outside any try or lock, so a missing key throws
                // KeyNotFoundException to the caller.
                long llday = m_GetBussinessDay_dic[aRelative];
                DateTime wdateTime = DateTime.ParseExact("" + llday, "yyyyMMdd", null);

                // The starting day is always accepted. After that, the walk stops when the earlier
                // day's DayOfWeek is not less than the later one, meaning it has crossed into the
                // previous week. For example, starting on a Wednesday it takes Tuesday and Monday,
                // then stops at the prior Friday and returns Monday; if Monday is a holiday,
                // Tuesday is returned.
                if (i != aRelativeDay)
                {
                    //土より前→土以降　で　終了
                    if (idofw <= wdateTime.DayOfWeek)
                    {
                        break;
                    }
                }
                // The current day is accepted as the earliest one in the week so far, and its
                // weekday becomes the value the next day is compared against.
                ret = llday;
                idofw = wdateTime.DayOfWeek;
            }


            return ret;
        }

        //今月の最初の営業日を求める
        public static long GetBussinessDay_1stofMonth(int aRelativeDay) //20240325/modify
        {
            // The month version relies on the same preloaded table as the week version, and
            // returns 0 with a warning when the table is empty.
            if (m_GetBussinessDay_dic.Count == 0)
            {
                log.Warn("m_GetBussinessDay_ht.Count=0", "GetBussinessDay_1stofMonth"); //240215/add
                return 0;
            }

            long ret = 0;

            var prevMonth = 0L;

            // As in the week version, i is negated, so a larger aRelativeDay starts further in the
            // past and the walk moves backwards through earlier business days.
            for (int i = aRelativeDay; i < m_GetBussinessDay_dic.Count / 2; i++)
            {
                var b = m_GetBussinessDay_dic[i * -1];
                // Dividing a yyyyMMdd number by 100 drops the day, and the remainder modulo 100
                // keeps the month. For example, a value ending in 0315 gives 3.
                var wMonth = (b / 100) % 100;

                // The starting day is always accepted. The first earlier day whose month differs
                // ends the walk, so ret holds the earliest business day found in the starting
                // day's month.
                if (i != aRelativeDay)
                {
                    if (prevMonth != wMonth)
                    {
                        break;
                    }
                }

                ret = b;
                prevMonth = wMonth;
            }

            return ret;
        }

        //特定の銘柄の指数系情報

        public static string SymbolIndex(string symbol = "" , bool bReTry=false )
        {
            // Requests index data with a CCG token. On a first 401 it disables the token and calls
            // itself with bReTry true, so a second 401 returns the error JSON.
            String accessToken = CCGAccessToken.Get();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "symbol/index";

            bool firstopt = false;

            // An empty symbol sends the bare "symbol/index" path with no query.
            if (symbol != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                {
                    sendurl = sendurl + "symbol=" + symbol;
                }
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            // The log entry here carries an empty message and no status.
            log.Info("" , "SymbolIndex"); //240215/add

            if( response.Result.StatusCode == System.Net.HttpStatusCode.OK )
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }

            // Unlike the ACG methods, this retry does not depend on any refresh result. Disable is
            // always followed by one more attempt.
            if(response.Result.StatusCode == System.Net.HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                CCGAccessToken.Disable();
                return RestApiClient.SymbolIndex(symbol, true); //リトライ
            }
            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        //特定の銘柄の株価情報
        public static string SymbolStock(string symbol = "", bool limitFlag = true , bool bReTry=false)
        {
            // Requests stock data for one symbol with a CCG token and a single disable-and-retry
            // on 401, passing limitFlag through to the retry.
            String accessToken = CCGAccessToken.Get();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "symbol/stock";

            bool firstopt = false;

            // With symbol "S" and the default limitFlag this yields
            // "symbol/stock?symbol=S&limitFlag=true". An empty symbol yields
            // "symbol/stock?limitFlag=true".
            if (symbol != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                {
                    sendurl = sendurl + "symbol=" + symbol;
                }
            }

            // A false limitFlag is not sent as "false". The parameter is simply left out, so the
            // server's default applies.
            if (limitFlag == true)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;

                {
                    sendurl = sendurl + "limitFlag=true" ;
                }
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info("", "SymbolStock"); //240215/add

            if( response.Result.StatusCode == System.Net.HttpStatusCode.OK )
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            // The retry keeps the same symbol and limitFlag, so both attempts ask the same
            // question.
            if (response.Result.StatusCode == System.Net.HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                CCGAccessToken.Disable();
                return RestApiClient.SymbolStock(symbol, limitFlag, true); //リトライ
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }


        //注文日時、約定日時を一意にするためのリクエストIDの作成　MAX Size:256byte
        private static string MakeRequestID()
        {
            // No encryption is performed. The AES object is used only to create a random 16-byte
            // IV and a random 32-byte key, whose Base64 forms (24 plus 44 characters) are joined
            // into a 68-character string.
            int blockSize = 128;
            int keySize = 256;
            //IV作成：128bit = 16byte
            //Key作成：256bit = 32byte
            AesCryptoServiceProvider aes = new AesCryptoServiceProvider();
            aes.BlockSize = blockSize; // 128;
            aes.KeySize = keySize; // 256;
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            aes.GenerateIV();
            aes.GenerateKey();
            var iv = Convert.ToBase64String(aes.IV); //24文字
            var key = Convert.ToBase64String(aes.Key); // 44文字
            var str = iv + key;

            // These replacements map the three Base64 symbols '/', '+' and '=' to letters, so the
            // ID contains only letters and digits. That matters because '+' and '=' carry meaning
            // in the query string where the ID is sent. The trailing "==" and "=" padding become
            // "CC" and "C".
            str = str.Replace("/", "A");
            str = str.Replace("+", "B");
            str = str.Replace("=", "C");

            if (256 <= str.Length)
            {
                str = str.Substring(0, 256);
            }

            return str;
        }


        //現物株の発注
        public static string OrderStock(string symbol, string exchange, int buySell, int expireDate, int deliveryType, int accountType, double quantity, int frontOrderType, double price
                                        , string comment = ""  //メモ欄
                                     , int triggerSec_r = 0 //反対指値パラメータトリガー銘柄
                                     , double triggerPrice_r = 0 //反対指値パラメータトリガー値段
                                     , int underOver_r = 0 //反対指値パラメータトリガー判定演算子
                                     , int afterHitOrderType_r = 0 //反対指値パラメータ執行条件
                                     , double afterHitPrice_r = 0 //反対指値パラメータ執行値段
                                     , double beforeHitPrice_w = 0 //ダブル指値パラメータ通常執行値段
                                     , int triggerSec_w = 0 //ダブル指値パラメータトリガー銘柄
                                     , double triggerPrice_w = 0 //ダブル指値パラメータトリガー値段
                                     , int underOver_w = 0 //ダブル指値パラメータトリガー判定演算子 
                                     , int afterHitOrderType_w = 0 //ダブル指値パラメータ執行条件
                                     , double afterHitPrice_w = 0 //ダブル指値パラメータ執行値段
                                     , double plusMinusPrice_u = 0 //ｕターン執行値段
                                     , bool bReTry = false
            )
        {
            // Places a cash-stock order. It takes an ACG token, makes a fresh request ID, builds
            // the JSON body from the arguments, and on a first 401 refreshes the token and
            // re-enters itself with bReTry true.
            log.Info("", "OrderStock"); //240215/add
            //オーダー
            (String accessToken, String errmsg) =
            ACGAccessToken.Get(false, "account wallet order"); //実物全権
              
            // A missing token returns the error JSON before any request ID is made or any request
            // is sent.
            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }

            //リクエスト文字列を作成する
            String requestId = RestApiClient.MakeRequestID();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Post;
            // The request ID travels in the query. A 401 retry re-enters the method and creates a
            // new ID, so the two attempts carry different IDs.
            String url = RESTAPI_URL + "order/stock/?requestId=" + requestId;

            requestMessage.RequestUri = new Uri(url);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            // Scalar fields are written in a fixed order. Numbers are unquoted, while symbol,
            // exchange, expireDate and comment are wrapped in quotes, and string arguments are
            // inserted as given.
            String body = "{";
            body = body + "\"symbol\":\"" + symbol + "\" ";
            body = body + ",\"exchange\":\"" + exchange + "\" ";
            body = body + ",\"buySell\":" + buySell.ToString() + " ";
            body = body + ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            body = body + ",\"deliveryType\":" + deliveryType.ToString() + " ";
            body = body + ",\"accountType\":" + accountType.ToString() + " ";
            body = body + ",\"quantity\":" + quantity.ToString() + " ";
            body = body + ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            body = body + ",\"price\":" + price.ToString() + " ";
            body = body + ",\"comment\":\"" + comment + "\" ";

            // The nested reverseLimitOrder object is added only when triggerPrice_r is non-zero.
            // The other _r arguments are ignored otherwise, even if they were set.
            if (triggerPrice_r != 0)
            {
                body = body + ",\"reverseLimitOrder\":{";
                body = body + "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_r.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                body = body + "}";

            }

            // The doubleLimitOrder object depends only on beforeHitPrice_w being non-zero,
            // regardless of the other _w values.
            if (beforeHitPrice_w != 0)
            {
                body = body + ",\"doubleLimitOrder\":{";
                body = body + "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                body = body + ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_w.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                body = body + "}";
            }

            // The U-turn block is added when plusMinusPrice_u is non-zero. It holds a fixed
            // frontOrderType of 90 and a nested object carrying the price.
            if (plusMinusPrice_u != 0)
            {
                body = body + ",\"uTurnOrder \":{";
                body = body + "\"frontOrderType\":" + "90"; //ｕターン！！
                body = body + ",\" executionPlusMinusLimit \":{";
                body = body + "\"plusMinusPrice\":" + plusMinusPrice_u.ToString() + " ";
                body = body + "}";

                body = body + "}";
            }

            // This closes the top-level object that was opened with the first "{" of the body.
            body = body + "}";

            // The body is sent as UTF-8 with an application/json content type.
            var content = new StringContent(
                body,
                Encoding.UTF8,
                @"application/json"
            );

            requestMessage.Content = content;

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            // The status and the body are both logged, so the server's order reply appears in the
            // log whatever the outcome.
            log.Info(response.Result.StatusCode.ToString(), "OrderStock"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "OrderStock"); //240215/add


            if (response.Result.StatusCode == HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // Every argument is passed back unchanged except bReTry, so the retried order
                // matches the first apart from its request ID.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.OrderStock(symbol, exchange, buySell, expireDate, deliveryType, accountType, quantity, frontOrderType, price, comment
                                        , triggerSec_r
                                        , triggerPrice_r
                                        , underOver_r
                                        , afterHitOrderType_r
                                        , afterHitPrice_r
                                        , beforeHitPrice_w
                                        , triggerSec_w
                                        , triggerPrice_w
                                        , underOver_w
                                        , afterHitOrderType_w 
                                        , afterHitPrice_w
                                        , plusMinusPrice_u    
                                        , true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        //信用取引の新規発注
        public static string OrderMarginEntry(string symbol, string exchange, int marginTradeType,int buySell, int accountType, int expireDate, double quantity, int frontOrderType, double price
                                     , string comment = ""  //メモ欄 
                                     , int triggerSec_r = 0 //反対指値パラメータトリガー銘柄
                                     , double triggerPrice_r = 0 //反対指値パラメータトリガー値段
                                     , int underOver_r = 0 //反対指値パラメータトリガー判定演算子
                                     , int afterHitOrderType_r = 0 //反対指値パラメータ執行条件
                                     , double afterHitPrice_r = 0 //反対指値パラメータ執行値段
                                     , double beforeHitPrice_w = 0 //ダブル指値パラメータ通常執行値段
                                     , int triggerSec_w = 0 //ダブル指値パラメータトリガー銘柄
                                     , double triggerPrice_w = 0 //ダブル指値パラメータトリガー値段
                                     , int underOver_w = 0 //ダブル指値パラメータトリガー判定演算子 
                                     , int afterHitOrderType_w = 0 //ダブル指値パラメータ執行条件
                                     , double afterHitPrice_w = 0 //ダブル指値パラメータ執行値段
                                     , double plusMinusPrice_u = 0 //ｕターン執行値段
                                     , bool bReTry = false
            )
        {
            // Places a new margin position. The flow matches OrderStock, but the body also carries
            // marginTradeType and fixed tradeType and deliveryType values instead of a
            // deliveryType argument.
            log.Info("", "OrderMarginEntry"); //240215/add

            //オーダー
            (String accessToken, String errmsg) =
                ACGAccessToken.Get(false, "account wallet order"); //実物全権

            // A missing token returns the error JSON at once, so no margin order is sent.
            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }

            //リクエスト文字列を作成する
            String requestId = RestApiClient.MakeRequestID();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Post;
            // This is the same margin path that OrderMarginClose posts to. The two differ only in
            // the tradeType value in the body.
            String url = RESTAPI_URL + "order/margin/?requestId=" + requestId;

            requestMessage.RequestUri = new Uri(url);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            String body = "{";
            body = body + "\"symbol\":\"" + symbol + "\" ";
            body = body + ",\"exchange\":\"" + exchange + "\" ";
            body = body + ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            // tradeType 1 is fixed here, while OrderMarginClose writes 2.
            body = body + ",\"tradeType\":1 "; //新規建て
            body = body + ",\"buySell\":" + buySell.ToString() + " ";
            body = body + ",\"accountType\":" + accountType.ToString() + " ";
            // deliveryType is fixed at 1 for every margin entry and cannot be set by the caller.
            body = body + ",\"deliveryType\":1 "; 
            body = body + ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            body = body + ",\"quantity\":" + quantity.ToString() + " ";
            body = body + ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            body = body + ",\"price\":" + price.ToString() + " ";
            body = body + ",\"comment\":\"" + comment + "\" ";

            // As in OrderStock, a zero triggerPrice_r leaves out the whole reverse-limit block.
            if (triggerPrice_r != 0)
            {
                body = body + ",\"reverseLimitOrder\":{";
                body = body + "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_r.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                body = body + "}";

            }

            // A zero beforeHitPrice_w leaves out the double-limit block.
            if (beforeHitPrice_w != 0)
            {
                body = body + ",\"doubleLimitOrder\":{";
                body = body + "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                body = body + ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_w.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                body = body + "}";
            }

            // A zero plusMinusPrice_u leaves out the U-turn block.
            if (plusMinusPrice_u != 0)
            {
                body = body + ",\"uTurnOrder \":{";
                body = body + "\"frontOrderType\":" + "90"; //ｕターン！！
                body = body + ",\" executionPlusMinusLimit \":{";
                body = body + "\"plusMinusPrice\":" + plusMinusPrice_u.ToString() + " ";
                body = body + "}";

                body = body + "}";
            }

            // This brace ends the top-level body object.
            body = body + "}";

            var content = new StringContent(
                body,
                Encoding.UTF8,
                @"application/json"
            );

            requestMessage.Content = content;

            // Each attempt is counted, so a margin entry that retries after a 401 adds two to the
            // counter.
            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "OrderMarginEntry"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "OrderMarginEntry"); //240215/add


            if (response.Result.StatusCode == HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // The retry passes marginTradeType, accountType and expireDate in the same
                // positions this method declares them, which differs from OrderStock's argument
                // order.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.OrderMarginEntry(symbol, exchange, marginTradeType, buySell, accountType, expireDate, quantity, frontOrderType, price, comment
                                        , triggerSec_r
                                        , triggerPrice_r
                                        , underOver_r
                                        , afterHitOrderType_r
                                        , afterHitPrice_r
                                        , beforeHitPrice_w
                                        , triggerSec_w
                                        , triggerPrice_w
                                        , underOver_w
                                        , afterHitOrderType_w
                                        , afterHitPrice_w
                                        , plusMinusPrice_u
                                        , true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        //現物株の保有一覧取得
        public static string PositionListStock(string symbol = "" , int accountType = 0 ,bool bReTry=false)
        {
            // Lists cash-stock positions with an ACG token, with optional symbol and account
            // filters. Because the query is rebuilt from the arguments on each call, the 401 retry
            // needs no saved path.
            log.Info("", "PositionListStock"); //240215/add


            //オーダー
            (String accessToken, String errmsg) =
                ACGAccessToken.Get(false, "account wallet order"); //実物全権

            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }


            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "/position-list/stock";

            bool firstopt = false;

            // An empty symbol and a zero accountType are each left out. For example, symbol "S"
            // with accountType 4 gives "?symbol=S&accountType=4", and only accountType 4 gives
            // "?accountType=4".
            if (symbol != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "symbol=" + symbol;
            }

            if (accountType != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "accountType=" + accountType.ToString();
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "PositionListStock"); //240215/add

            // Only 200 returns the raw list. Any other status returns the escaped error JSON after
            // at most one refresh and retry.
            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.PositionListStock(symbol, accountType, true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        //信用取引の保有一覧取得
        public static string PositionListMargin(string symbol = "", int accountType = 0, bool bReTry = false)
        {
            // Lists margin positions in the same way as PositionListStock.
            // GetClosePositionListMargin_TargetEexecutionID calls it to find what can be closed.
            log.Info("", "PositionListMargin"); //240215/add

            //オーダー
            (String accessToken, String errmsg) =
                ACGAccessToken.Get(false, "account wallet order"); //実物全権

            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }


            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            String sendurl = "/position-list/margin";

            bool firstopt = false;

            // The symbol and accountType filters are applied on the server here. The caller may
            // filter further on the client side.
            if (symbol != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "symbol=" + symbol;
            }

            if (accountType != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "accountType=" + accountType.ToString();
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "PositionListMargin"); //240215/add

            // A 200 reply is expected to be a JSON array of positions, and the close-position
            // builder checks IsArray before walking it.
            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.PositionListMargin(symbol, accountType, true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }


        //執行ID一致margin情報の取得
        public static List<ClosePosition> GetClosePositionListMargin_TargetEexecutionID(string symbol = "",
                                        string exchange = "",
                                        int marginTradeType = 0,
                                        int buySell = 0,
                                        int accountType = 0,
                                        int expireDate = 0,
                                        double leavesQuantity = 0,
                                        double holdQuantity = 0 ,
                                        bool bZeroleavesQuantity=false
                                                )
        {

            // Builds the list of positions to close from the margin position list. Symbol and
            // accountType are filtered on the server, then each remaining argument is compared on
            // the client side, where zero or "" means "do not filter".
            var ret = new List<ClosePosition>();

            try
            {

                // accountType is sent as a server filter here and is also checked again on each
                // element below.
                var result = PositionListMargin(symbol, accountType);
                dynamic parsed = DynamicJson.Parse(result);

                // Error replies are single objects, so they skip the loop and produce an empty
                // list.
                if (parsed.IsArray)
                {
                    foreach (var a in parsed)
                    {
                        // The exchange argument is upper-cased before it is compared with the
                        // position's exchange value.
                        if (exchange != "")
                        {
                            if (exchange.ToUpper() != a.exchange) { continue; }
                        }

                        if (buySell != 0)
                        {
                            if (buySell != a.buySell) { continue; }
                        }

                        if (accountType != 0)
                        {
                            if (accountType != a.accountType) { continue; }
                        }

                        // The expireDate argument is compared with each position's executionDate
                        // field.
                        if (expireDate != 0)
                        {
                            if (expireDate != a.executionDate) { continue; }
                        }

                        if (leavesQuantity != 0)
                        {
                            if (leavesQuantity != a.leavesQuantity) { continue; }
                        }


                        if (holdQuantity != 0)
                        {
                            if (holdQuantity != a.holdQuantity) { continue; }
                        }

                        // By default, positions whose leavesQuantity is 0 are skipped. Passing
                        // bZeroleavesQuantity true keeps them for the quantity check below.
                        if( bZeroleavesQuantity==false)
                        {
                            if (a.leavesQuantity == 0)
                            {
                                //執行しているものではないのでスキップ
                                continue;
                            }
                        }

                        // The closable amount is leavesQuantity minus holdQuantity, and only a
                        // positive amount is added. For example, 300 left with 100 held adds 200,
                        // while 100 left with 100 held adds nothing.
                        if (0 < a.leavesQuantity - a.holdQuantity)
                        {
                            // The position's executionID becomes the positionID that
                            // OrderMarginClose sends in closePositions.
                            RestApiClient.ClosePosition cp;
                            cp.positionID = a.executionID;
                            cp.quantity = a.leavesQuantity - a.holdQuantity;
                            ret.Add(cp);
                        }
                    }
                }
            }
            catch (Exception ex) {
                // An exception stops the walk. Entries added before it stay in the returned list,
                // so a caller may get a partial result.
                log.Warn(ex.ToString(), "GetClosePositionListMargin_TargetEexecutionID"); //240215/add
            }
            return ret;
        }

        //注文IDによる執行ID一致margin情報の取得
        public static List<ClosePosition> GetClosePositionListMargin_TargetEexecutionID(String aOrderID)
        {

            // Finds the positions created by one order. It searches the push-notification JSON
            // first, and only when that is empty does it fall back to the REST margin data.
            // Entries are added only for orders in the 全約定 state.
            var ret = new List<ClosePosition>();

            try
            {
                // A non-empty string means the order was found in the notification data, so the
                // REST fallback is skipped even if this data produces no entries.
                String OrderListInfo = PushClient.GetOrderInfoJsonfromOrderNotification(aOrderID);

                if (OrderListInfo != "")
                {
                    dynamic parsed = DynamicJson.Parse(OrderListInfo);

                    if (parsed.IsArray)
                    {
                        foreach (var ola in parsed)
                        {
                            // The notification data uses the field names OrderID and
                            // OrderDetailId, while the REST branch below reads orderID and
                            // executionID.
                            if (ola.OrderID == aOrderID)//所内の注文IDと一致してないと
                            {
                                if(ola.State == frontOrderState.全約定) //状態が約定
                                {
                                    // The double negation means tradeDetails must be an array for
                                    // any entry to be added.
                                    if (!(ola.tradeDetails.IsArray == false))
                                    {
                                        // One entry is added per element of tradeDetails, each
                                        // taking its ID from OrderDetailId and its quantity from
                                        // the order-level field.
                                        foreach (var tradeInfo in ola.tradeDetails)
                                        {
                                            RestApiClient.ClosePosition cp;
                                            cp.positionID = ola.OrderDetailId;
                                            cp.quantity = ola.quantity; //明細はFullQuantity数なので使ってはいけない
                                            ret.Add(cp);

                                        }
                                    }

                                }

                            }
                        }
                    }

                }
                else
                {
                    //保有中ポジションから探すことはできない

                    String result = PushClient.GetOrderInfoJsonfromRESTAPIDATA_Margin(aOrderID);
                    // With no REST data either, the list comes back empty.
                    if (result == "")
                    {
                        return ret;
                    }

                    dynamic parsed = DynamicJson.Parse(result);

                    if (parsed.IsArray)
                    {
                        foreach (var a in parsed)
                        {
                            // Here the match is on the lowercase orderID field, and the position
                            // ID is taken from executionID.
                            if (a.orderID == aOrderID)
                            {
                                if (a.State == frontOrderState.全約定) //状態が約定
                                {
                                    if (!(a.tradeDetails.IsArray == false))
                                    {
                                        foreach (var tradeInfo in a.tradeDetails)
                                        {
                                            RestApiClient.ClosePosition cp;
                                            cp.positionID = a.executionID;
                                            cp.quantity = a.quantity; //明細はFullQuantity数なので使ってはいけない
                                            ret.Add(cp);
                                        }
                                    }
                                }

                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                log.Warn(ex.ToString(), "GetClosePositionListMargin_TargetEexecutionID"); //240215/add
            }
            return ret;

        }

        //信用取引の返済注文
        public static string OrderMarginClose(List<ClosePosition> cplist, string symbol, string exchange, int marginTradeType, int buySell, int accountType, int deliveryType, int expireDate, double quantity, int frontOrderType, double price
                                     , string comment = ""  //メモ欄
                                     , int triggerSec_r = 0 //反対指値パラメータトリガー銘柄
                                     , double triggerPrice_r = 0 //反対指値パラメータトリガー値段
                                     , int underOver_r = 0 //反対指値パラメータトリガー判定演算子
                                     , int afterHitOrderType_r = 0 //反対指値パラメータ執行条件
                                     , double afterHitPrice_r = 0 //反対指値パラメータ執行値段
                                     , double beforeHitPrice_w = 0 //ダブル指値パラメータ通常執行値段
                                     , int triggerSec_w = 0 //ダブル指値パラメータトリガー銘柄
                                     , double triggerPrice_w = 0 //ダブル指値パラメータトリガー値段
                                     , int underOver_w = 0 //ダブル指値パラメータトリガー判定演算子 
                                     , int afterHitOrderType_w = 0 //ダブル指値パラメータ執行条件
                                     , double afterHitPrice_w = 0 //ダブル指値パラメータ執行値段
                                     , bool bReTry = false
            )
        {
            // Closes margin positions. It takes an ACG token, refuses an empty position list,
            // builds a tradeType 2 body with a closePositions array, and on a first 401 refreshes
            // the token and re-enters itself once.
            log.Info("", "OrderMarginClose"); //240215/add

            //オーダー
            (String accessToken, String errmsg) =
                ACGAccessToken.Get(false, "account wallet order"); //実物全権

            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }

            // An empty list returns the error JSON with an empty StatusCode and a message that no
            // position was given, and no request is sent.
            if (Enumerable.Count(cplist) == 0)
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "" + "\",\"result\":\"" + "返済するポジション指定なし" + "\"}";
            }


            //リクエスト文字列を作成する
            String requestId = RestApiClient.MakeRequestID();

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Post;
            String url = RESTAPI_URL + "order/margin/?requestId=" + requestId;

            requestMessage.RequestUri = new Uri(url);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            String body = "{";
            body = body + "\"symbol\":\"" + symbol + "\" ";
            body = body + ",\"exchange\":\"" + exchange + "\" ";
            body = body + ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            // tradeType 2 separates this close from OrderMarginEntry, which writes 1 to the same
            // path.
            body = body + ",\"tradeType\":2 "; //返済
            body = body + ",\"buySell\":" + buySell.ToString() + " ";
            body = body + ",\"accountType\":" + accountType.ToString() + " ";
            body = body + ",\"deliveryType\":" + deliveryType.ToString() + " ";

            body = body + ",\"expireDate\":" + expireDate.ToString() + " ";
            body = body + ",\"quantity\":" + quantity.ToString() + " "; 

            // The array is written with its first element bare and every later element prefixed by
            // a comma. For example, two entries give [{"positionID":"P1" ,"quantity":200
            // },{"positionID":"P2" ,"quantity":100 }].
            body = body + ",\"closePositions\":[";

            //1つ目
            var first = cplist.First(); //先頭
            body = body + "{";
            body = body + "\"positionID\":\"" + first.positionID + "\" ";
            body = body + ",\"quantity\":" + first.quantity.ToString() + " ";
            body = body + "}";

            //2つ目以降があった場合、カンマから追加
            foreach (var pv in cplist.Skip(1))
            {
                body = body + ",{";
                body = body + "\"positionID\":\"" + pv.positionID + "\" ";
                body = body + ",\"quantity\":" + pv.quantity.ToString() + " ";
                body = body + "}";
            }

            body = body + "]";

            body = body + ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            // price is written only when frontOrderType lies between the 指値 and IOC指値 enum values
            // inclusive. For any other order type the field is left out.
            if ((int)kabucomRTD.frontOrderType.指値 <= frontOrderType && frontOrderType <= (int)kabucomRTD.frontOrderType.IOC指値)
            {
                body = body + ",\"price\":" + price.ToString() + " ";
            }
            body = body + ",\"comment\":\"" + comment + "\" ";

            // The reverse-limit and double-limit blocks follow the same non-zero rules as in the
            // entry methods. This method has no U-turn option.
            if (triggerPrice_r != 0)
            {
                body = body + ",\"reverseLimitOrder\":{";
                body = body + "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_r.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                body = body + "}";

            }

            if (beforeHitPrice_w != 0)
            {
                body = body + ",\"doubleLimitOrder\":{";
                body = body + "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                body = body + ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                body = body + ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                body = body + ",\"underOver\":" + underOver_w.ToString() + " ";
                body = body + ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                body = body + ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                body = body + "}";
            }


            body = body + "}";

            var content = new StringContent(
                body,
                Encoding.UTF8,
                @"application/json"
            );

            requestMessage.Content = content;

            // The request is counted and then waited on synchronously, like every other order
            // call.
            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "OrderMarginClose"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "OrderMarginClose"); //240215/add


            if (response.Result.StatusCode == HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // cplist and every argument are passed back unchanged, so the retried close
                // targets the same positions with a new request ID.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.OrderMarginClose(cplist, symbol, exchange, marginTradeType, buySell, accountType, deliveryType, expireDate, quantity, frontOrderType, price, comment
                                        , triggerSec_r
                                        , triggerPrice_r
                                        , underOver_r
                                        , afterHitOrderType_r
                                        , afterHitPrice_r
                                        , beforeHitPrice_w
                                        , triggerSec_w
                                        , triggerPrice_w
                                        , underOver_w
                                        , afterHitOrderType_w
                                        , afterHitPrice_w
                                        ,true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }


        //時系列情報APIを月足・週足・日足で実行する
        private static string ChartLeg(string sendurl 
            , string ticket
            , string legType
            , string from = ""
            , long count = 0
            , bool bReTry = false
            )
        {
            // Shared helper for the chart-leg endpoints. It always sends ticket and legType, adds
            // from and count only when given, and on a first 401 refreshes the ACG token and calls
            // itself once with the saved path.
            log.Info("", "ChartLeg"); //240215/add

            // The bare path is saved so the retry does not append the query twice.
            String orgurl = sendurl;

            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;

            // The bearer token for this request comes from CCGAccessToken.Get.
            String accessToken = CCGAccessToken.Get();

            bool firstopt = false;
            // Both leading parameters are unconditional. For example, ticket "T", legType "L" and
            // count 10 give "chart-leg/stock?ticket=T&legType=L&count=10".
            if (!firstopt)
            {
                sendurl = sendurl + "?";
            }
            else
            {
                sendurl = sendurl + "&";
            }
            firstopt = true;
            {
                sendurl = sendurl + "ticket=" + ticket;
            }
            
            if (!firstopt)
            {
                sendurl = sendurl + "?";
            }
            else
            {
                sendurl = sendurl + "&";
            }
            firstopt = true;
            {
                sendurl = sendurl + "legType=" + legType;
            }

            // An empty from and a zero count are left out of the query entirely.
            if (from != "")
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "from=" + from;
            }

            if (count != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "count=" + count.ToString();
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "ChartLeg"); //240215/add
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "ChartLeg"); //240215/add

            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }
            else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // Retry depends on ACGAccessToken.Refresh returning a non-empty string. If it
                // returns an empty one, the 401 ends in the error JSON.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.ChartLeg(orgurl, ticket, legType, from, count, true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        /// <summary>
        /// The chart wrappers pass bReTry false and differ only in path, so all of them share
        /// ChartLeg's query rules and single retry.
        /// </summary>
        public static string ChartLegStock(string ticket , string legType , string from="" ,long count=0)
        {
            log.Info("", "ChartLegStock"); //240215/add
            return RestApiClient.ChartLeg("chart-leg/stock" , ticket , legType, from, count, false);
        }

        /// <summary>
        /// Future chart data goes through the same helper with the "chart-leg/future" path.
        /// </summary>
        public static string ChartLegFuture(string ticket, string legType, string from = "", long count = 0)
        {
            log.Info("", "ChartLegFuture"); //240215/add
            return RestApiClient.ChartLeg("chart-leg/future", ticket, legType, from, count, false);
        }

        /// <summary>
        /// Option chart data uses the "chart-leg/option" path with identical arguments.
        /// </summary>
        public static string ChartLegOption(string ticket, string legType, string from = "", long count = 0)
        {
            log.Info("", "ChartLegOption"); //240215/add
            return RestApiClient.ChartLeg("chart-leg/option", ticket, legType, from, count, false);
        }

        /// <summary>
        /// Index chart data uses the "chart-leg/index" path.
        /// </summary>
        public static string ChartLegIndex(string ticket, string legType, string from = "", long count = 0)
        {
            log.Info("", "ChartLegIndex"); //240215/add
            return RestApiClient.ChartLeg("chart-leg/index", ticket, legType, from, count, false);
        }

        /// <summary>
        /// FX chart data uses the "chart-leg/fx" path.
        /// </summary>
        public static string ChartLegFx(string ticket, string legType, string from = "", long count = 0)
        {
            log.Info("", "ChartLegFx"); //240215/add
            return RestApiClient.ChartLeg("chart-leg/fx", ticket, legType, from, count, false);
        }

        /// <summary>
        /// Works like OrderList but for execution lists. It logs the path it was given, keeps the
        /// bare path for the retry, and leaves out zero day filters.
        /// </summary>
        private static string ExecutionList(string sendurl, int systemDayFrom = 0, int systemDayTo = 0 , bool bReTry = false)
        {
            log.Info(sendurl , "ExecutionList"); //240215/add

            String orgurl = sendurl;

            (String accessToken, String errmsg) =
                    ACGAccessToken.Get(false, "account wallet order"); //実物全権

            // A missing ACG token returns the error JSON with StatusCode "0" before any request is
            // sent.
            if (accessToken == "")
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + "0" + "\",\"result\":\"" + "認証エラー" + "\"}";
            }


            HttpRequestMessage requestMessage = new HttpRequestMessage();
            requestMessage.Method = HttpMethod.Get;


            bool firstopt = false;

            // The query rules match OrderList: the first non-zero filter gets '?' and the second
            // gets '&'.
            if (systemDayFrom != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "systemDayFrom=" + systemDayFrom.ToString();
            }

            if (systemDayTo != 0)
            {
                if (!firstopt)
                {
                    sendurl = sendurl + "?";
                }
                else
                {
                    sendurl = sendurl + "&";
                }
                firstopt = true;
                sendurl = sendurl + "systemDayTo=" + systemDayTo.ToString();
            }

            requestMessage.RequestUri = new Uri(RESTAPI_URL + sendurl);

            requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            requestMessage.Headers.Add("x-api-key", APIKEY);

            var response = http_client.SendAsync(requestMessage);
            m_callrestapi_cnt++;//20230912 add
            response.Wait();

            log.Info(response.Result.StatusCode.ToString(), "ExecutionList"); //240215/add
            // The full body is logged as well as the status, unlike OrderList, which logs only the
            // status.
            log.Info(response.Result.Content.ReadAsStringAsync().Result, "ExecutionList"); //240215/add

            if (response.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return response.Result.Content.ReadAsStringAsync().Result;
            }else if (response.Result.StatusCode == HttpStatusCode.Unauthorized && bReTry == false) //401
            {
                // The retry uses orgurl so the day filters are appended only once.
                if (ACGAccessToken.Refresh("") != "")
                {
                    //リフレッシュ成功したので、リトライ
                    return RestApiClient.ExecutionList(orgurl, systemDayFrom, systemDayTo, true);
                }
            }

            //エラーならば　original
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + response.Result.StatusCode.ToString() + "\",\"result\":\"" + response.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        /// <summary>
        /// The execution wrappers pass paths without a leading slash and forward the day filters
        /// unchanged.
        /// </summary>
        public static string ExecutionListStock( int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "ExecutionListStock"); //240215/add
            return ExecutionList("execution-list/stock" , systemDayFrom , systemDayTo);
        }

        /// <summary>
        /// Margin executions are read from "execution-list/margin".
        /// </summary>
        public static string ExecutionListMargin(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "ExecutionListMargin"); //240215/add
            return ExecutionList("execution-list/margin" , systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Future executions are read from "execution-list/future".
        /// </summary>
        public static string ExecutionListFuture(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "ExecutionListFuture"); //240215/add
            return ExecutionList( "execution-list/future", systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Option executions are read from "execution-list/option".
        /// </summary>
        public static string ExecutionListOption(int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", "ExecutionListOption"); //240215/add
            return ExecutionList("execution-list/option" , systemDayFrom, systemDayTo);
        }

        //カウント件数を求める
        public static Int64 GetCallApiCnt()
        {
            // The total includes every attempt, 401 retries among them, since the counter is
            // raised once per send.
            return RestApiClient.m_callrestapi_cnt;
        }

        /// <summary>
        /// A value type holding one position to close. The close-position lookups fill it, and
        /// OrderMarginClose writes each one as an element of closePositions.
        /// </summary>
        public struct ClosePosition
        {
            /// <summary>
            /// This is sent as a quoted string in the body, taken from executionID or OrderDetailId
            /// depending on which lookup produced it.
            /// </summary>
            public string positionID;
            /// <summary>
            /// The amount to close for this position, written as an unquoted number in the body.
            /// </summary>
            public double quantity;
        }
    }
}
