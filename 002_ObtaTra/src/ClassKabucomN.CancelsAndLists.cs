/*
 * Wraps endpoints of a REST service as blocking calls that return raw JSON text. The two cancel
 * calls POST an order id, and the list and wallet calls send GETs whose optional filters become
 * query parameters. Each request built in this file follows one path: call init, build an
 * HttpRequestMessage on the shared RESTAPI_URL base, add a Bearer token and an x-api-key header,
 * send it through the shared http_client, wait on the task, log the status (and in most methods
 * the body), then return either the body or an error envelope. The envelope lets callers tell a
 * non-200 reply from data without catching an exception. Two order-list calls skip this path and
 * hand off to RestApiClient with a single token.
 */
using System;
using System.Reflection;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography.X509Certificates;
using System.Text;

using System.Net;
using System.Net.Http;

using System.Resources;
using Grpc.Core;
using log4net;

namespace ObtaTra
{
    public partial class ClassKabucomN
    {
        /// <summary>
        /// Cancels one order through the cancel-order/future endpoint with a POST and returns the
        /// response text. The result is the body only when the status is exactly 200. Any other
        /// status, including other 2xx codes, is folded into the error envelope built at the end.
        /// </summary>
        public String RestAPI_CancelOrderFuture(string accessTocken, string apikey, string orderId)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            // Each method here that sends through http_client calls init first, before any request
            // state is read. Keep it ahead of the message setup.
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            // The cancel endpoints are the only POST calls in this file; all the list and wallet
            // calls below use GET with no body.
            message.Method = HttpMethod.Post;

            string path = RESTAPI_URL + "cancel-order/future";
            message.RequestUri = new Uri(path);
            // Two credentials go out with every hand-built request: the token as a Bearer
            // Authorization header, and the key in its own x-api-key header.
            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            // The JSON is built by concatenation and orderId is copied in unchanged. For example,
            // orderId "A1" gives the body {"orderId":"A1" }, sent as UTF-8 with media type
            // application/json.
            StringContent content = new StringContent("{" + "\"orderId\":\"" + orderId + "\" " + "}", Encoding.UTF8, "application/json");
            message.Content = content;

            // SendAsync uses its default completion option, so the task finishes only after the
            // response content is buffered. Wait then blocks the calling thread until that
            // happens. A transport failure surfaces here as an AggregateException from Wait, not
            // as an envelope.
            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            // Because the content is already buffered, this read and the later read in the return
            // branch both yield the same text.
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            // Only 200 counts as success. A 201 or 204 reply also takes the envelope branch.
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // Worked case: status 400 with body {"a":1} returns
                // {"error":"original_error","StatusCode":"BadRequest","result":"{\"a\":1}"}.
                // StatusCode holds the enum name from ToString, or the bare number when the code
                // has no named member. Only double quotes in the body are prefixed with a
                // backslash.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Follows the same flow as RestAPI_CancelOrderFuture except for the cancel-order/option
        /// path. The same 200-or-envelope rule applies to the reply.
        /// </summary>
        public String RestAPI_CancelOrderOption(string accessTocken, string apikey, string orderId)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Post;

            string path = RESTAPI_URL + "cancel-order/option";
            message.RequestUri = new Uri(path);
            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);
            message.Headers.Add("x-api-key", apikey);

            // The body is the same single-field object as the future cancel. An empty orderId
            // still sends the key, as {"orderId":"" }.
            StringContent content = new StringContent("{" + "\"orderId\":\"" + orderId + "\" " + "}", Encoding.UTF8, "application/json");
            message.Content = content;

            // Blocks until the buffered response is ready, so callers on a UI thread wait for the
            // full round trip.
            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // Any non-200 status produces the same envelope shape as the future cancel, so
                // callers can test one error key for every method in this file.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Does not build the request here: it forwards the token and both day bounds unchanged,
        /// zeros included, to RestApiClient.OrderList現物. No init call, API key or local status
        /// handling happens in this method, so the return format is whatever that method produces.
        /// </summary>
        public String RestAPI_OrderListStock(string accessTockenACG, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            return RestApiClient.OrderList現物(accessTockenACG, systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Same hand-off as the stock order list but to RestApiClient.OrderList信用. Unlike its
        /// sibling, this wrapper writes no log line before forwarding.
        /// </summary>
        public String RestAPI_OrderListMargin(string accessTockenACG, int systemDayFrom = 0, int systemDayTo = 0)
        {
            return RestApiClient.OrderList信用(accessTockenACG, systemDayFrom, systemDayTo);
        }

        /// <summary>
        /// Lists margin-change orders with a GET on /order-list/marginchange. The day bounds are
        /// optional filters, and a bound of 0 means it is left out of the query. The reply uses the
        /// same 200-or-envelope rule as the cancel calls.
        /// </summary>
        public String RestAPI_OrderListMarginchange(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/order-list/marginchange";
            // bSetDelim records whether '?' has already been written. The first included parameter
            // is prefixed with '?' and any later one with '&'.
            bool bSetDelim = false;
            // Only zero is treated as "no filter". Negative values pass this test and are sent as
            // they are.
            if (systemDayFrom != 0)
            {
                // The flag is still false at this first check, so systemDayFrom, when present,
                // always takes '?'.
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            // Worked case: from 0 and to 7 gives /order-list/marginchange?systemDayTo=7. From 3
            // and to 7 gives ?systemDayFrom=3&systemDayTo=7. Both 0 leaves the path with no query
            // at all.
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            // The path starts with '/' and is joined to RESTAPI_URL by plain concatenation. new
            // Uri throws UriFormatException if the combined text is not an absolute URI.
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            // The request carries no body; the filters travel only in the query string built
            // above.
            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // Error replies from the list endpoints are wrapped the same way as cancel errors,
                // with the body quoted inside the result field.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists future orders with a GET on /order-list/future. It builds its query with the same
        /// zero-skipping rule as the margin-change list.
        /// </summary>
        public String RestAPI_OrderListFuture(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/order-list/future";
            bool bSetDelim = false;
            // A nonzero systemDayFrom such as 5 turns the path into
            // /order-list/future?systemDayFrom=5.
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            // If systemDayFrom was added, the flag is now true and this parameter is joined with
            // '&'. Otherwise it opens the query with '?'.
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            // The wait and the double read follow the same buffered-content pattern as the cancel
            // calls.
            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }


        /// <summary>
        /// Lists option orders with a GET on /order-list/option. Zero day bounds are omitted from
        /// the query.
        /// </summary>
        public String RestAPI_OrderListOption(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/order-list/option";
            bool bSetDelim = false;
            // Both bounds are plain ints formatted with ToString, so the query value is the
            // decimal digits of the number passed.
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            // When both bounds are 0, the request goes to the bare /order-list/option path.
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists stock executions. Unlike the stock order list, this one builds its own request
        /// with an API key instead of delegating. Zero day bounds are omitted from the query.
        /// </summary>
        public String RestAPI_ExecutionListStock(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/execution-list/stock";
            bool bSetDelim = false;
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                // Example: systemDayFrom 2 and systemDayTo 0 gives
                // /execution-list/stock?systemDayFrom=2, and the second block adds nothing.
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            // The full response body is written to the log before the status decides what is
            // returned.
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists margin executions on /execution-list/margin using the same optional day-bound
        /// query and response handling as the other list calls.
        /// </summary>
        public String RestAPI_ExecutionListMargin(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/execution-list/margin";
            bool bSetDelim = false;
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            // Only a nonzero systemDayTo reaches the query. Its separator depends on whether
            // systemDayFrom was already written.
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists future executions on /execution-list/future. Zero means a bound is not sent.
        /// </summary>
        public String RestAPI_ExecutionListFuture(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/execution-list/future";
            bool bSetDelim = false;
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            // Example: both bounds 4 gives /execution-list/future?systemDayFrom=4&systemDayTo=4.
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists option executions on /execution-list/option, with the same query building and the
        /// same 200-or-envelope result.
        /// </summary>
        public String RestAPI_ExecutionListOption(string accessTocken, string apikey, int systemDayFrom = 0, int systemDayTo = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/execution-list/option";
            bool bSetDelim = false;
            if (systemDayFrom != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayFrom=" + systemDayFrom.ToString();
            }
            if (systemDayTo != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "systemDayTo=" + systemDayTo.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            // A 200 reply returns the buffered body text exactly as received.
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists stock positions, filtered by an optional symbol string and an optional account
        /// type. An empty symbol and an accountType of 0 both mean "omit".
        /// </summary>
        public String RestAPI_PositionListStock(string accessTocken, string apikey, string symbol = "", int accountType = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/position-list/stock";
            bool bSetDelim = false;
            // The test compares against the empty string only. A null symbol passes it and still
            // adds the key, with nothing after the equals sign.
            if (symbol != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                // The symbol text is appended exactly as passed.
                pathQuery = pathQuery + "symbol=" + symbol;
            }
            if (accountType != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                // Worked case: symbol "X" with accountType 2 gives ?symbol=X&accountType=2. An
                // empty symbol with accountType 2 gives ?accountType=2.
                pathQuery = pathQuery + "accountType=" + accountType.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            // This method logs only the status code. The response body is not written to the log
            // here.
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }
        /// <summary>
        /// Lists margin positions with the same symbol and account-type filters as the stock
        /// positions.
        /// </summary>
        public String RestAPI_PositionListMargin(string accessTocken, string apikey, string symbol = "", int accountType = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/position-list/margin";
            bool bSetDelim = false;
            if (symbol != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "symbol=" + symbol;
            }
            if (accountType != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "accountType=" + accountType.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();

            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            // The body is read once for logging and passed through MaskSymbol and then
            // MaskAccount. The masked copy is used only for the log line that follows.
            string str = task.Result.Content.ReadAsStringAsync().Result;
            str = MaskSymbol(str);
            str = MaskAccount(str);

            log.Info(str, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                // Returns a fresh read of the response, not str. The caller therefore gets the
                // text as received, without the MaskSymbol and MaskAccount changes.
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // The envelope also embeds the unmasked body.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists future positions on /position-list/future. It logs both the status and the full
        /// body without the masking used by the margin list.
        /// </summary>
        public String RestAPI_PositionListFuture(string accessTocken, string apikey, string symbol = "", int accountType = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/position-list/future";
            bool bSetDelim = false;
            if (symbol != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "symbol=" + symbol;
            }
            // Like the day bounds, accountType 0 is the "not set" value and is never sent.
            if (accountType != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "accountType=" + accountType.ToString();
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Lists option positions on /position-list/option, with the same optional symbol and
        /// account-type query.
        /// </summary>
        public String RestAPI_PositionListOption(string accessTocken, string apikey, string symbol = "", int accountType = 0)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/position-list/option";
            bool bSetDelim = false;
            if (symbol != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "symbol=" + symbol;
            }
            if (accountType != 0)
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "accountType=" + accountType.ToString();
            }
            // With no filters set, the GET goes to the bare /position-list/option path.
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Reads cash wallet data with a GET on /wallet/cash. symbol and exchange have no defaults,
        /// so callers pass "" to leave either one out of the query.
        /// </summary>
        public String RestAPI_WalletCash(string accessTocken, string apikey, string symbol, string exchange)
        {
            log.Info("", MethodInfo.GetCurrentMethod().Name);
            init();
            HttpRequestMessage message = new HttpRequestMessage();
            message.Method = HttpMethod.Get;
            string pathQuery = "/wallet/cash";
            bool bSetDelim = false;
            if (symbol != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                pathQuery = pathQuery + "symbol=" + symbol;
            }
            // exchange is a string here, so emptiness, not zero, decides whether it is sent. As
            // with symbol, a null value still adds the key with no value.
            if (exchange != "")
            {
                if (!bSetDelim)
                {
                    pathQuery = pathQuery + "?";
                }
                else
                {
                    pathQuery = pathQuery + "&";
                }
                bSetDelim = true;
                // Example: symbol "S" and exchange "E" give /wallet/cash?symbol=S&exchange=E.
                // Symbol "" and exchange "E" give /wallet/cash?exchange=E.
                pathQuery = pathQuery + "exchange=" + exchange;
            }
            message.RequestUri = new Uri(RESTAPI_URL + pathQuery);

            message.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);

            message.Headers.Add("x-api-key", apikey);

            var task = http_client.SendAsync(message);
            task.Wait();
            log.Info(task.Result.StatusCode.ToString(), MethodInfo.GetCurrentMethod().Name);
            log.Info(task.Result.Content.ReadAsStringAsync().Result, MethodInfo.GetCurrentMethod().Name);
            if (task.Result.StatusCode == HttpStatusCode.OK)
            {
                // A 200 reply returns the wallet JSON unchanged.
                return task.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // A non-200 reply returns the same envelope as every other hand-built call.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + task.Result.StatusCode.ToString() + "\",\"result\":\"" + task.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

    }
}
