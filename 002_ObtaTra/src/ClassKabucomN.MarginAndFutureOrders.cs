/*
 * Sends order requests to a REST trading API: margin entries and closes, receipts, deliveries and
 * future entries, each as one blocking POST to RESTAPI_URL with a bearer token and an x-api-key
 * header. Every sending method gets a fresh request ID from MakeRequestID and passes it as the
 * requestId query parameter. It then builds the JSON body by string concatenation, waits for the
 * reply and logs its status and body. On 200 OK it returns the raw body; any other status comes
 * back wrapped in a small error envelope. Margin close reads the position list that the margin
 * Clr/Add pair fills in m_closepositions, and the future Clr/Add pair fills
 * m_closepositions_future in the same way.
 */
using log4net;
using log4net.Config;
using log4net.Appender;
using log4net.Layout;
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;
using System;
using System.Net.Http;
using System.Net;
using System.Net.Http.Headers;
using System.Web;
using System.Windows.Forms;
using System.Linq;

using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using ClosePosition = kabucomRTD.RestApiClient.ClosePosition;

namespace ObtaTra
{
    public partial class ClassKabucomN
    {

        /// <summary>
        /// Places a new margin position order (tradeType 1) and returns the server's JSON text or
        /// an error envelope. The reverse-limit and double-limit blocks are optional and are
        /// switched on by a nonzero triggerSec_r and a nonzero beforeHitPrice_w. Their other
        /// parameters are sent as given, including zeros.
        /// </summary>
        public string RestAPI_OrderMarginEntry(string accessTocken, string apikey, string symbol, string exchange, int marginTradeType, int buySell, int accountType, int deliveryType, int expireDate, double quantity, int frontOrderType, double price, string comment = "", int triggerSec_r = 0, double triggerPrice_r = 0, int underOver_r = 0, int afterHitOrderType_r = 0, double afterHitPrice_r = 0, double beforeHitPrice_w = 0, int triggerSec_w = 0, double triggerPrice_w = 0, int underOver_w = 0, int afterHitOrderType_w = 0, double afterHitPrice_w = 0)
        {
            log.Info("", "RestAPI_OrderMarginEntry", log.ThisSourceFile, log.ThisLine);

            // init runs before any request state is built, matching every other sending method in
            // this file.
            init();

            // Each call gets a new ID, so two identical orders still go out with different
            // requestId values.
            var requestId = MakeRequestID();

            HttpRequestMessage request = new HttpRequestMessage();
            request.Method = HttpMethod.Post;
            // The ID is put into the query string as is; MakeRequestID keeps it to letters and
            // digits, so no URL encoding is needed.
            request.RequestUri = new System.Uri(RESTAPI_URL + "order/margin/?requestId=" + requestId);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessTocken);
            request.Headers.Add("x-api-key", apikey);

            //POSTのbody部分の作成
            string postbody;
            // The body is hand-built text, so every field's separator and quoting is spelled out;
            // each value is followed by a trailing space, which JSON parsers ignore.
            postbody = "{";
            postbody += "\"symbol\":\"" + symbol + "\" ";
            // Normalisation happens here, before the exchange is written into either the sent body
            // or the log copy below, so both carry the same normalised value.
            exchange = RestApiClient.NormalizeStockOrderExchange(exchange);
            postbody += ",\"exchange\":\"" + exchange + "\" ";
            postbody += ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            postbody += ",\"tradeType\":1 ";
            postbody += ",\"buySell\":" + buySell.ToString() + " ";
            postbody += ",\"accountType\":" + accountType.ToString() + " ";
            postbody += ",\"deliveryType\":" + deliveryType.ToString() + " ";
            // expireDate is sent as a quoted string in this body, e.g. 20240115 becomes "20240115"
            // with quotes.
            postbody += ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            // quantity and price are doubles, and ToString writes whole values without a decimal
            // point, e.g. 100.0 becomes 100 and 1234.5 becomes 1234.5.
            postbody += ",\"quantity\":" + quantity.ToString() + " ";
            postbody += ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            // Price is always written here, whatever frontOrderType is; the close method below
            // only adds it for a range of order types.
            postbody += ",\"price\":" + price.ToString() + " ";
            // The comment text is placed between quotes without escaping, so the caller passes
            // text that is already valid inside a JSON string.
            postbody += ",\"comment\":\"" + comment + "\" ";

            // The reverse-limit object is added only when triggerSec_r is nonzero. With the
            // default of 0, the whole block and its five fields are left out.
            if (triggerSec_r != 0)
            {
                postbody += ",\"reverseLimitOrder\":{";
                postbody += "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                postbody += ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_r.ToString() + " ";
                postbody += ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                postbody += "}";
            }

            // The double-limit object is gated on beforeHitPrice_w alone; a zero beforeHitPrice_w
            // drops all six fields even if the others are set.
            if (beforeHitPrice_w != 0)
            {
                postbody += ",\"doubleLimitOrder\":{";
                postbody += "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                postbody += ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                postbody += ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_w.ToString() + " ";
                postbody += ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                postbody += "}";
            }

            // This closes the top-level object; the optional blocks above each close their own
            // inner braces first.
            postbody += "}";


            // A second body is built only for the log. It matches the sent body field for field,
            // except that the symbol is replaced by "xxxx".
            string work_post_body;
            work_post_body = "{";
            work_post_body += "\"symbol\":\"" + "xxxx" + "\" ";
            work_post_body += ",\"exchange\":\"" + exchange + "\" ";
            work_post_body += ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            work_post_body += ",\"tradeType\":1 ";
            work_post_body += ",\"buySell\":" + buySell.ToString() + " ";
            work_post_body += ",\"accountType\":" + accountType.ToString() + " ";
            work_post_body += ",\"deliveryType\":" + deliveryType.ToString() + " ";
            work_post_body += ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            work_post_body += ",\"quantity\":" + quantity.ToString() + " ";
            work_post_body += ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            work_post_body += ",\"price\":" + price.ToString() + " ";
            work_post_body += ",\"comment\":\"" + comment + "\" ";

            if (triggerSec_r != 0)
            {
                work_post_body += ",\"reverseLimitOrder\":{";
                work_post_body += "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                work_post_body += ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                work_post_body += ",\"underOver\":" + underOver_r.ToString() + " ";
                work_post_body += ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                work_post_body += ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                work_post_body += "}";
            }

            if (beforeHitPrice_w != 0)
            {
                work_post_body += ",\"doubleLimitOrder\":{";
                work_post_body += "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                work_post_body += ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                work_post_body += ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                work_post_body += ",\"underOver\":" + underOver_w.ToString() + " ";
                work_post_body += ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                work_post_body += ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                work_post_body += "}";
            }

            work_post_body += "}";

            // Only the copy with the replaced symbol is logged; postbody itself is never written
            // to the log in this method.
            log.Info(work_post_body, "RestAPI_OrderMarginEntry", log.ThisSourceFile, log.ThisLine);

            // The real body goes out as UTF-8 with the application/json content type.
            StringContent content = new StringContent(postbody, System.Text.Encoding.UTF8, "application/json");
            request.Content = content;

            // Wait blocks the calling thread until the reply arrives; a transport failure surfaces
            // here as an exception rather than as a status code.
            var resutlTask = http_client.SendAsync(request);
            resutlTask.Wait();

            // Both the status and the full response body are logged before the result is chosen,
            // so failed calls leave their server message in the log.
            log.Info(resutlTask.Result.StatusCode.ToString(), "RestAPI_OrderMarginEntry", log.ThisSourceFile, log.ThisLine);
            log.Info(resutlTask.Result.Content.ReadAsStringAsync().Result, "RestAPI_OrderMarginEntry", log.ThisSourceFile, log.ThisLine);

            // Only 200 counts as success; any other code, including other 2xx codes, takes the
            // error branch.
            if (resutlTask.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return resutlTask.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // Wraps a failure as {"error":"original_error","StatusCode":...,"result":...}.
                // Double quotes in the server body get a backslash so the text fits in a JSON
                // string; e.g. BadRequest with body {"Code":4} gives "result":"{\"Code\":4}".
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + resutlTask.Result.StatusCode.ToString() + "\",\"result\":\"" + resutlTask.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }



        /// <summary>
        /// Empties the list that RestAPI_OrderMarginClose reads. Call this before adding positions
        /// for a new close, because sending does not clear the list.
        /// </summary>
        public void RestAPI_OrderMarginClose_ClrClosePosition()
        {
            log.Info("", "RestAPI_OrderMarginClose_ClrClosePosition", log.ThisSourceFile, log.ThisLine);

            m_closepositions.Clear();
        }

        /// <summary>
        /// Appends one position to close; entries keep the order in which they are added and are
        /// sent in that order. Duplicates are not checked and are sent twice.
        /// </summary>
        public void RestAPI_OrderMarginClose_AddClosePosition(string positionID, double quantity)
        {
            log.Info("", "RestAPI_OrderMarginClose_AddClosePosition", log.ThisSourceFile, log.ThisLine);

            ClosePosition cp;
            cp = new ClosePosition();
            cp.positionID = positionID;
            cp.quantity = quantity;

            m_closepositions.Add(cp);
        }

        /// <summary>
        /// Closes margin positions (tradeType 2) listed in m_closepositions and returns the
        /// server's JSON text or an error envelope. The caller first calls the Clr method, then the
        /// Add method once per position, then this method.
        /// </summary>
        public string RestAPI_OrderMarginClose(string accessTocken, string apikey, string symbol, string exchange, int marginTradeType, int buySell, int accountType, int deliveryType, int expireDate, double quantity, int frontOrderType, double price,
                                        string comment = "", int triggerSec_r = 0, double triggerPrice_r = 0, int underOver_r = 0, int afterHitOrderType_r = 0, double afterHitPrice_r = 0, double beforeHitPrice_w = 0, int triggerSec_w = 0, double triggerPrice_w = 0, int underOver_w = 0, int afterHitOrderType_w = 0, double afterHitPrice_w = 0)
        {
            log.Info("", "RestAPI_OrderMarginClose", log.ThisSourceFile, log.ThisLine);

            init();

            // With no positions queued, the method returns without contacting the server. The
            // envelope has an empty StatusCode and "ORG0001" as the result. This check also guards
            // the First call below, which would throw on an empty list.
            if (m_closepositions.Count() == 0)
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"\",\"result\":\"ORG0001\"}";
            }



            // The request ID is only made after the empty-list check, so a rejected call costs no
            // ID.
            var requestId = MakeRequestID();

            HttpRequestMessage request = new HttpRequestMessage();
            request.Method = HttpMethod.Post;
            request.RequestUri = new System.Uri(RESTAPI_URL + "order/margin/?requestId=" + requestId);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessTocken); 
            request.Headers.Add("x-api-key", apikey);

            //POSTのbody部分の作成
            string postbody;
            postbody = "{";
            postbody += "\"symbol\":\"" + symbol + "\" ";
            // The exchange is normalised the same way as in the entry method, before it enters the
            // body and the log copy.
            exchange = RestApiClient.NormalizeStockOrderExchange(exchange);
            postbody += ",\"exchange\":\"" + exchange + "\" ";
            postbody += ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            // tradeType 2 marks this as a close; the entry method sends 1 on the same endpoint.
            postbody += ",\"tradeType\":2 ";
            postbody += ",\"buySell\":" + buySell.ToString() + " ";
            postbody += ",\"accountType\":" + accountType.ToString() + " ";
            postbody += ",\"deliveryType\":" + deliveryType.ToString() + " ";
            // Unlike the entry method, expireDate is written here as a bare number without quotes.
            postbody += ",\"expireDate\":" + expireDate.ToString() + " ";
            postbody += ",\"quantity\":" + quantity.ToString() + " ";


            // Builds the closePositions array. With positions A of 100 and B of 200, it yields
            // [{"positionID":"A" ,"quantity":100 },{"positionID":"B" ,"quantity":200 }].
            postbody += ",\"closePositions\":[";

            {
                // The first element is written without a leading comma, so the loop below can
                // prefix every later element with one.
                ClosePosition first_cp = m_closepositions.First();
                postbody += "{";
                postbody += "\"positionID\":\"" + first_cp.positionID + "\" ";
                postbody += ",\"quantity\":" + first_cp.quantity.ToString() + " ";
                postbody += "}";

                // Skip(1) starts after the element already written, so each position appears
                // exactly once.
                foreach (var cp in m_closepositions.Skip(1))
                {
                    postbody += ",{";
                    postbody += "\"positionID\":\"" + cp.positionID + "\" ";
                    postbody += ",\"quantity\":" + cp.quantity.ToString() + " ";
                    postbody += "}";
                }
            }

            postbody += "]";

            // frontOrderType always goes in, while price after it is conditional.
            postbody += ",\"frontOrderType\":" + frontOrderType.ToString() + " ";

            // Price goes into the body only when frontOrderType lies between frontOrderType_指値 and
            // frontOrderType_IOC指値 inclusive. For other order types the price argument is ignored.
            if (frontOrderType_指値 <= frontOrderType && frontOrderType <= frontOrderType_IOC指値)
            {
                postbody += ",\"price\":" + price.ToString() + " ";
            }

            // The comment is written raw between quotes, as in the entry method.
            postbody += ",\"comment\":\"" + comment + "\" ";

            // The same optional reverse-limit block as the entry method, gated on triggerSec_r
            // being nonzero.
            if (triggerSec_r != 0)
            {
                postbody += ",\"reverseLimitOrder\":{";
                postbody += "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                postbody += ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_r.ToString() + " ";
                postbody += ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                postbody += "}";
            }

            // The same optional double-limit block as the entry method, gated on beforeHitPrice_w
            // being nonzero.
            if (beforeHitPrice_w != 0)
            {
                postbody += ",\"doubleLimitOrder\":{";
                postbody += "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                postbody += ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                postbody += ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_w.ToString() + " ";
                postbody += ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                postbody += "}";
            }

            postbody += "}";



            // The log copy repeats the body step by step. Here it carries the real symbol rather
            // than "xxxx".
            string work_post_body;
            work_post_body = "{";
            work_post_body += "\"symbol\":\"" + symbol + "\" ";
            work_post_body += ",\"exchange\":\"" + exchange + "\" ";
            work_post_body += ",\"marginTradeType\":" + marginTradeType.ToString() + " ";
            work_post_body += ",\"tradeType\":2 ";
            work_post_body += ",\"buySell\":" + buySell.ToString() + " ";
            work_post_body += ",\"accountType\":" + accountType.ToString() + " ";
            work_post_body += ",\"deliveryType\":" + deliveryType.ToString() + " ";
            work_post_body += ",\"expireDate\":" + expireDate.ToString() + " ";
            work_post_body += ",\"quantity\":" + quantity.ToString() + " ";


            work_post_body += ",\"closePositions\":[";

            {
                ClosePosition first_cp = m_closepositions.First();
                work_post_body += "{";
                work_post_body += "\"positionID\":\"" + first_cp.positionID + "\" ";
                work_post_body += ",\"quantity\":" + first_cp.quantity.ToString() + " ";
                work_post_body += "}";

                foreach (var cp in m_closepositions.Skip(1))
                {
                    work_post_body += ",{";
                    work_post_body += "\"positionID\":\"" + cp.positionID + "\" ";
                    work_post_body += ",\"quantity\":" + cp.quantity.ToString() + " ";
                    work_post_body += "}";
                }
            }

            work_post_body += "]";

            work_post_body += ",\"frontOrderType\":" + frontOrderType.ToString() + " ";

            // The same price range test as the sent body, so the logged copy shows exactly which
            // fields were sent.
            if (frontOrderType_指値 <= frontOrderType && frontOrderType <= frontOrderType_IOC指値)
            {
                work_post_body += ",\"price\":" + price.ToString() + " ";
            }

            work_post_body += ",\"comment\":\"" + comment + "\" ";

            if (triggerSec_r != 0)
            {
                work_post_body += ",\"reverseLimitOrder\":{";
                work_post_body += "\"triggerSec\":" + triggerSec_r.ToString() + " ";
                work_post_body += ",\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                work_post_body += ",\"underOver\":" + underOver_r.ToString() + " ";
                work_post_body += ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                work_post_body += ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                work_post_body += "}";
            }

            if (beforeHitPrice_w != 0)
            {
                work_post_body += ",\"doubleLimitOrder\":{";
                work_post_body += "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                work_post_body += ",\"triggerSec\":" + triggerSec_w.ToString() + " ";
                work_post_body += ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                work_post_body += ",\"underOver\":" + underOver_w.ToString() + " ";
                work_post_body += ",\"afterHitOrderType\":" + afterHitOrderType_w.ToString() + " ";
                work_post_body += ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                work_post_body += "}";
            }

            work_post_body += "}";


            // Only the log copy is written to the log, before sending, so it is recorded even if
            // the send throws.
            log.Info(work_post_body, "RestAPI_OrderMarginClose", log.ThisSourceFile, log.ThisLine);

            StringContent content = new StringContent(postbody, System.Text.Encoding.UTF8, "application/json");
            request.Content = content;

            // Blocking send, as in the entry method; the queued positions remain in
            // m_closepositions afterwards.
            var resutlTask = http_client.SendAsync(request);
            resutlTask.Wait();

            log.Info(resutlTask.Result.StatusCode.ToString(), "RestAPI_OrderMarginClose", log.ThisSourceFile, log.ThisLine);
            log.Info(resutlTask.Result.Content.ReadAsStringAsync().Result, "RestAPI_OrderMarginClose", log.ThisSourceFile, log.ThisLine);

            // Only 200 is treated as success, as in the other methods.
            if (resutlTask.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return resutlTask.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                // The same error envelope as the other methods, with the server body's quotes
                // escaped.
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + resutlTask.Result.StatusCode.ToString() + "\",\"result\":\"" + resutlTask.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }

        /// <summary>
        /// Posts a receipt order to the order/receipt endpoint and returns the reply text or an
        /// error envelope. There are no optional order blocks and no log copy of the body.
        /// </summary>
        public string RestAPI_OrderReceipt(string accessTocken, string apikey, string symbol, string exchange, int quantity, int marginAccountType, int stockAccountType)
        {
            log.Info("", "RestAPI_OrderReceipt", log.ThisSourceFile, log.ThisLine);

            init();

            //リクエストIDの生成
            var requestId = MakeRequestID();

            HttpRequestMessage request = new HttpRequestMessage();
            request.Method = HttpMethod.Post;
            // Same request pattern as the margin methods, only with the order/receipt path.
            request.RequestUri = new System.Uri(RESTAPI_URL + "order/receipt/?requestId=" + requestId);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessTocken); 
            request.Headers.Add("x-api-key", apikey);

            //POSTのbody部分の作成
            string postbody;
            postbody = "{";
            postbody += "\"symbol\":\"" + symbol + "\" ";
            // The exchange here is sent exactly as passed; no normalisation is applied in this
            // method.
            postbody += ",\"exchange\":\"" + exchange + "\" ";
            // Quantity is an int here, so it is always written without a decimal point.
            postbody += ",\"quantity\":" + quantity.ToString() + " ";
            postbody += ",\"marginAccountType\":" + marginAccountType.ToString() + " ";
            postbody += ",\"stockAccountType\":" + stockAccountType.ToString() + " ";
            postbody += "}";

            StringContent content = new StringContent(postbody, System.Text.Encoding.UTF8, "application/json");
            request.Content = content;

            // Blocks until the reply arrives, as elsewhere in this file.
            var resutlTask = http_client.SendAsync(request);
            resutlTask.Wait();

            log.Info(resutlTask.Result.StatusCode.ToString(), "RestAPI_OrderReceipt", log.ThisSourceFile, log.ThisLine);
            log.Info(resutlTask.Result.Content.ReadAsStringAsync().Result, "RestAPI_OrderReceipt", log.ThisSourceFile, log.ThisLine);

            // 200 returns the raw body; any other code is wrapped in the escaped error envelope.
            if (resutlTask.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return resutlTask.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + resutlTask.Result.StatusCode.ToString() + "\",\"result\":\"" + resutlTask.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }


        /// <summary>
        /// Built like the receipt method field for field, but posts to order/delivery; it returns
        /// the reply text or an error envelope.
        /// </summary>
        public string RestAPI_OrderDelivery(string accessTocken, string apikey, string symbol, string exchange, int quantity, int marginAccountType, int stockAccountType)
        {
            log.Info("", "RestAPI_OrderDelivery", log.ThisSourceFile, log.ThisLine);

            init();

            //リクエストIDの生成
            var requestId = MakeRequestID();

            HttpRequestMessage request = new HttpRequestMessage();
            request.Method = HttpMethod.Post;
            // Only the path differs from the receipt request; headers and query parameter are
            // built the same way.
            request.RequestUri = new System.Uri(RESTAPI_URL + "order/delivery/?requestId=" + requestId);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessTocken); 
            request.Headers.Add("x-api-key", apikey);

            //POSTのbody部分の作成
            string postbody;
            postbody = "{";
            postbody += "\"symbol\":\"" + symbol + "\" ";
            // Exchange is passed through unchanged, as in the receipt method.
            postbody += ",\"exchange\":\"" + exchange + "\" ";
            postbody += ",\"quantity\":" + quantity.ToString() + " ";
            postbody += ",\"marginAccountType\":" + marginAccountType.ToString() + " ";
            postbody += ",\"stockAccountType\":" + stockAccountType.ToString() + " ";
            postbody += "}";

            StringContent content = new StringContent(postbody, System.Text.Encoding.UTF8, "application/json");
            request.Content = content;

            var resutlTask = http_client.SendAsync(request);
            resutlTask.Wait();

            log.Info(resutlTask.Result.StatusCode.ToString(), "RestAPI_OrderDelivery", log.ThisSourceFile, log.ThisLine);
            log.Info(resutlTask.Result.Content.ReadAsStringAsync().Result, "RestAPI_OrderDelivery", log.ThisSourceFile, log.ThisLine);

            // Success is 200 only; other codes fall through to the envelope.
            if (resutlTask.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return resutlTask.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + resutlTask.Result.StatusCode.ToString() + "\",\"result\":\"" + resutlTask.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }

        }

        /// <summary>
        /// Makes a request ID from fresh random bytes. An AES provider's generated IV and key serve
        /// only as that randomness and are not used for any encryption. The ID is their Base64 text
        /// with the non-alphanumeric characters swapped for letters.
        /// </summary>
        private string MakeRequestID()
        {
            var BlockSize = 128;  //System.Security.Cryptography.AesCryptoServiceProvider. 128 固定   
            var KeySize = 256;    //System.Security.Cryptography.AesCryptoServiceProvider. 128 or 256
            // Block size 128 gives a 16-byte IV and key size 256 gives a 32-byte key. CBC and
            // PKCS7 have no effect on the ID, since nothing is encrypted.
            var mAes = new System.Security.Cryptography.AesCryptoServiceProvider()
            {
                BlockSize = BlockSize,
                KeySize = KeySize,
                Mode = System.Security.Cryptography.CipherMode.CBC,
                Padding = System.Security.Cryptography.PaddingMode.PKCS7
            };

            // Each call draws a new IV and key, so consecutive IDs differ.
            mAes.GenerateIV();
            mAes.GenerateKey();

            // A 16-byte IV encodes to 24 Base64 characters and a 32-byte key to 44, so the joined
            // string is 68 characters long.
            var iv_string = System.Convert.ToBase64String(mAes.IV);
            var key_string = System.Convert.ToBase64String(mAes.Key);

            var request_id = iv_string + key_string;
            // Swapping '/', '+' and '=' for 'A', 'B' and 'C' leaves only letters and digits, which
            // can go into the query string without encoding. The swap can map different raw values
            // to the same text.
            request_id = request_id.Replace("/", "A");
            request_id = request_id.Replace("+", "B");
            request_id = request_id.Replace("=", "C");

            // Caps the ID at 256 characters; with the 68-character length above, the ID is
            // returned at full length.
            if (256 <= request_id.Length)
            {
                request_id = request_id.Substring(0, 256);
            }

            return request_id;
        }




        /// <summary>
        /// Places a new future order (tradeType 1) and returns the reply text or an error envelope.
        /// Unlike margin entry, it sends timeInForce, and its optional blocks have no triggerSec
        /// fields. The double-limit block also has no afterHitOrderType.
        /// </summary>
        public string RestAPI_OrderFutureEntry(string accessTocken, string apikey, string symbol, string exchange, int buySell, int expireDate, double quantity, int frontOrderType, int timeInForce, double price,
                                        string comment = "", double triggerPrice_r = 0, int underOver_r = 0, int afterHitOrderType_r = 0, double afterHitPrice_r = 0, double beforeHitPrice_w = 0, double triggerPrice_w = 0, int underOver_w = 0, double afterHitPrice_w = 0)
        {
            log.Info("", "RestAPI_OrderFutureEntry", log.ThisSourceFile, log.ThisLine);

            init();

            var requestId = MakeRequestID();

            HttpRequestMessage request = new HttpRequestMessage();
            request.Method = HttpMethod.Post;
            // Posts to the order/future path with the same header and requestId scheme as the
            // margin methods.
            request.RequestUri = new System.Uri(RESTAPI_URL + "order/future/?requestId=" + requestId);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessTocken); 
            request.Headers.Add("x-api-key", apikey);

            //POSTのbody部分の作成
            string postbody;
            postbody = "{";
            postbody += "\"symbol\":\"" + symbol + "\" ";
            // No exchange normalisation is applied for future orders; the value is sent as given.
            postbody += ",\"exchange\":\"" + exchange + "\" ";
            postbody += ",\"tradeType\":1 ";
            postbody += ",\"buySell\":" + buySell.ToString() + " ";
            // expireDate is quoted here, as in margin entry.
            postbody += ",\"expireDate\":\"" + expireDate.ToString() + "\" ";
            postbody += ",\"quantity\":" + quantity.ToString() + " ";
            postbody += ",\"frontOrderType\":" + frontOrderType.ToString() + " ";
            // timeInForce follows frontOrderType. Price is then always written, with no order-type
            // range check.
            postbody += ",\"timeInForce\":" + timeInForce.ToString() + " ";
            postbody += ",\"price\":" + price.ToString() + " ";
            postbody += ",\"comment\":\"" + comment + "\" ";

            // The reverse-limit block is gated on triggerPrice_r, since this variant has no
            // triggerSec. A zero trigger price drops the whole block.
            if (triggerPrice_r != 0)
            {
                postbody += ",\"reverseLimitOrder\":{";
                postbody += "\"triggerPrice\":" + triggerPrice_r.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_r.ToString() + " ";
                postbody += ",\"afterHitOrderType\":" + afterHitOrderType_r.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_r.ToString() + " ";
                postbody += "}";
            }

            // The double-limit block is gated on beforeHitPrice_w being nonzero, and it carries
            // four fields instead of the margin version's six.
            if (beforeHitPrice_w != 0)
            {
                postbody += ",\"doubleLimitOrder\":{";
                postbody += "\"beforeHitPrice\":" + beforeHitPrice_w.ToString() + " ";
                postbody += ",\"triggerPrice\":" + triggerPrice_w.ToString() + " ";
                postbody += ",\"underOver\":" + underOver_w.ToString() + " ";
                postbody += ",\"afterHitPrice\":" + afterHitPrice_w.ToString() + " ";
                postbody += "}";
            }

            postbody += "}";

            // No log copy is made for future entry; only the status and the response body are
            // logged below.
            StringContent content = new StringContent(postbody, System.Text.Encoding.UTF8, "application/json");
            request.Content = content;

            // Blocking send, as in the other methods.
            var resutlTask = http_client.SendAsync(request);
            resutlTask.Wait();

            log.Info(resutlTask.Result.StatusCode.ToString(), "RestAPI_OrderFutureEntry", log.ThisSourceFile, log.ThisLine);
            log.Info(resutlTask.Result.Content.ReadAsStringAsync().Result, "RestAPI_OrderFutureEntry", log.ThisSourceFile, log.ThisLine);

            // 200 returns the body; anything else becomes the escaped error envelope.
            if (resutlTask.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return resutlTask.Result.Content.ReadAsStringAsync().Result;
            }
            else
            {
                return "{\"error\":\"original_error\",\"StatusCode\":\"" + resutlTask.Result.StatusCode.ToString() + "\",\"result\":\"" + resutlTask.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
            }
        }



        /// <summary>
        /// Empties the future close list, m_closepositions_future, which is kept apart from the
        /// margin list so the two kinds of close do not mix.
        /// </summary>
        public void RestAPI_OrderFutureClose_ClrClosePosition()
        {
            log.Info("", "RestAPI_OrderFutureClose_ClrClosePosition", log.ThisSourceFile, log.ThisLine);

            m_closepositions_future.Clear();
        }

        /// <summary>
        /// Appends one future position to close, in call order and without a duplicate check. It
        /// fills m_closepositions_future, not the margin list.
        /// </summary>
        public void RestAPI_OrderFutureClose_AddClosePosition(string positionID, double quantity)
        {
            log.Info("", "RestAPI_OrderFutureClose_AddClosePosition", log.ThisSourceFile, log.ThisLine);

            ClosePosition cp;
            cp = new ClosePosition();
            cp.positionID = positionID;
            cp.quantity = quantity;

            m_closepositions_future.Add(cp);
        }

    }
}
