/*
 * Keeps the shared state for a push client and the two async readers that drain its gRPC streams:
 * one for quotes, one for order and position notices. Each reader loops over its
 * IAsyncStreamReader until the token is cancelled, the stream ends or a disconnect notice arrives.
 * The quote reader writes string values into a per-symbol RTData array under lockObject and marks
 * the symbol updated. The notice reader replaces entries in the order and position maps under
 * their own locks. Both readers raise the shared receive counter and may renew or clear the shared
 * access token, and each ends by setting its status field to EscapeRecv. GetOrderListJson and
 * GetPositionListJson read the stored notices back as JSON arrays under the locks the reader
 * writes with.
 */
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Timers;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.WebSockets;
using Microsoft.Win32;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Google.Protobuf.Collections;

namespace kabucomRTD
{
    public partial class PushClient
    {
        #region メンバー変数
        /// <summary>
        /// Logger taken from ClassLog.GetInstance when the static fields are initialized, and
        /// shared by every static method here.
        /// </summary>
        static ClassLog log = ClassLog.GetInstance();
        /// <summary>
        /// Each setting below is read once, when the class's static fields are initialized, so a
        /// later change to the setting is not seen by these fields.
        /// </summary>
        private static string targetHost = Option.GetSetting("KABUCOM_PUSH_HOST", "prod.pushinfo.api.kabu.co.jp");// kabuコムプッシュホスト
        private static string targetHost_OrderNotify = Option.GetSetting("KABUCOM_PUSHORDER_HOST", "prod.pushorder.api.kabu.co.jp");// kabuコムプッシュホスト
        /// <summary>
        /// Kept as a string; nothing in this part parses it into a number.
        /// </summary>
        private static string targetPort = Option.GetSetting("KABUCOM_PUSH_PORT", "443"); // kabuコムプッシュポート
        /// <summary>
        /// The default is an absolute Windows path and is used only if the setting lookup returns
        /// it.
        /// </summary>
        private static string cacertFile = Option.GetSetting("KABUCOM_CACERT", @"C:\izaRSSAddin\kb_cacert.pem"); // kabuコム証明書

        // ACGから取得するアクセストークン
        private static string m_accessTokenACG = "";
        // リフレッシュトークン
        private static string m_reflashTokenACG = "";

        /// <summary>
        /// Every slot starts as null. A field that has never arrived for a symbol reads as null,
        /// not as an empty string or "0".
        /// </summary>
        class RTData
        {
            /// <summary>
            /// Slots are indexed by field number, not packed: 0, 23 to 27, 86, 101 and 102 are
            /// never written by the quote receiver, 103 holds the running volume total, and 104 is
            /// the size needed for index 103.
            /// </summary>
            public string[] data = new string[(int)ElementIdEnumEx.Max];
        }

        /// <summary>
        /// Guards stock_rtdata and stock_rtdata_update. The quote reader holds it for one whole
        /// response at a time, so code that reads those maps must take the same lock to see
        /// consistent rows.
        /// </summary>
        static object lockObject = new object();
        static object dic_orderinfo_lockObject = new object();   //注文情報のロックオブジェクト
        static object dic_positioninfo_lockObject = new object();    //建玉情報のロックオブジェクト
        static object index_rtdata_lockObject = new object();   //指標RTDデータのロックオブジェクト

        /// <summary>
        /// DateTime.MinValue means no position has been stored yet. The value is local time from
        /// DateTime.Now and is written while dic_positioninfo_lockObject is held.
        /// </summary>
        static DateTime m_lastrecvtime_positioninfo = DateTime.MinValue;    //建玉情報受信最終時刻
        /// <summary>
        /// Raised once per message read from either stream, after MoveNext succeeds. Keep-alives,
        /// unknown types and disconnect notices count as well as data messages.
        /// </summary>
        static long m_recvcnt = 0;  //受信回数
        /// <summary>
        /// Read and written under lockObject by the quote receiver.
        /// </summary>
        static Dictionary<string, RTData> stock_rtdata = new Dictionary<string, RTData>();
        /// <summary>
        /// Set to true per key each time a quote element for that key is stored.
        /// </summary>
        static Dictionary<string, bool> stock_rtdata_update = new Dictionary<string, bool>();
        static Dictionary<string, RTData> index_rtdata = new Dictionary<string, RTData>();
        static Dictionary<string, bool> index_rtdata_update = new Dictionary<string, bool>();

        /// <summary>
        /// Guarded by dic_orderinfo_lockObject.
        /// </summary>
        static Dictionary<string, OrderInfo> dic_orderinfo = new Dictionary<string, OrderInfo>();
        /// <summary>
        /// Guarded by dic_positioninfo_lockObject.
        /// </summary>
        static Dictionary<string, PositionInfo> dic_positioninfo = new Dictionary<string, PositionInfo>();
        static Dictionary<string, double> dic_ExecutionPricefromExecutionInfoRESTAPI = new Dictionary<string, double>();

        // 現在保持しているレッグ
        static Dictionary<string, Leg[]> dic_newestleg = new Dictionary<string, Leg[]>();

        /// <summary>
        /// The quote reader moves this from StartRecv to Recived to EscapeRecv. None is its value
        /// before that reader has ever run.
        /// </summary>
        static eRecvStatus m_recvstatus = eRecvStatus.None;
        static eRecvStatus m_recvstatus_index = eRecvStatus.None;
        /// <summary>
        /// The notice reader sets Recived as soon as its loop starts and EscapeRecv when it leaves,
        /// with no step in between.
        /// </summary>
        static eRecvStatus_orderposition m_recvstatus_orderposition = eRecvStatus_orderposition.None;
        // ストリーミングで受信開始してるかどうか
        static bool m_isStartStockInfoStreaming = false;
        static bool m_isStartOrderPositionNotifyStreaming = false;
        static bool m_isStartIndexInfoStreaming = false;
        

        // 受信開始した種別のリスト
        static Dictionary<string, bool> m_StartStockInfoStreaming_List = null;

        // RESTAPI取得情報を受け渡す(OrdeInfoマッチング結果を格納)
        class OrderListStockInfo
        {
            public string orderID { get; set; }
            public string branch { get; set; }
            public string account { get; set; }
            /// <summary>
            /// orderState and frontOrderType are enum-typed, while frontOrderState and the other
            /// code fields are plain ints, so they bind from different value shapes.
            /// </summary>
            public orderState orderState { get; set; }
            public int frontOrderState { get; set; }
            public string orderCondition { get; set; }
            public string recvDateTime { get; set; }
            public string symbol { get; set; }
            public string exchange { get; set; }
            public frontOrderType frontOrderType { get; set; }
            public double price { get; set; }
            /// <summary>
            /// Quantities are doubles, so whole-share counts are held as floating-point values.
            /// </summary>
            public double recvQuantity { get; set; }
            public double orderQuantity { get; set; }
            public double cumQuantity { get; set; }
            public double cancelQuantity { get; set; }
            public double leavesQuantity { get; set; }
            public int buySell { get; set; }
            public int accountType { get; set; }
            public int deliveryType { get; set; }
            public string expireDate { get; set; }
            public string comment { get; set; }
            /// <summary>
            /// The trigger list is named triggerInfos here but triggerInfo in OrderListMarginInfo,
            /// so the same list has a different property name in each class.
            /// </summary>
            public List<triggerInfo> triggerInfos { get; set; }
            public List<tradeDetail> tradeDetails { get; set; }
        }
        /// <summary>
        /// Same fields as OrderListStockInfo, plus tradeType and marginTradeType, and with the
        /// singular triggerInfo list name.
        /// </summary>
        class OrderListMarginInfo
        {
            public string orderID { get; set; }
            public string branch { get; set; }
            public string account { get; set; }
            public orderState orderState { get; set; }
            public int frontOrderState { get; set; }
            public string orderCondition { get; set; }
            public string recvDateTime { get; set; }
            public string symbol { get; set; }
            public string exchange { get; set; }
            public frontOrderType frontOrderType { get; set; }
            public double price { get; set; }
            public double recvQuantity { get; set; }
            public double orderQuantity { get; set; }
            public double cumQuantity { get; set; }
            public double cancelQuantity { get; set; }
            public double leavesQuantity { get; set; }
            public int buySell { get; set; }
            public int tradeType { get; set; }
            public int accountType { get; set; }
            public int marginTradeType { get; set; }
            public int deliveryType { get; set; }
            public string expireDate { get; set; }
            public string comment { get; set; }
            public List<triggerInfo> triggerInfo { get; set; }
            public List<tradeDetail> tradeDetails { get; set; }
        }
        // 取引履歴
        class tradeDetail
        {
            public int seqNum { get; set; }
            public string detailID { get; set; }
            /// <summary>
            /// recType and tradeDetailState are enums, while rejReason and ordType stay plain ints.
            /// </summary>
            public RecType recType { get; set; }
            public string exchange { get; set; }
            public tradeDetailState tradeDetailState { get; set; }
            /// <summary>
            /// Times here are kept as strings, unlike ExecutionStockInfo.transactTime, which is a
            /// long.
            /// </summary>
            public string transactTime { get; set; }
            public int rejReason { get; set; }
            public int ordType { get; set; }
            public double price { get; set; }
            public double quantity { get; set; }
            public string executionID { get; set; }
            public string tradeDateTime { get; set; }
            public string settleDate { get; set; }
            /// <summary>
            /// Commission and its tax are held in separate fields; nothing here adds them together.
            /// </summary>
            public double commission { get; set; }
            public double commissionTax { get; set; }
        }
        // 逆指値条件
        public class triggerInfo
        {
            /// <summary>
            /// Public, unlike the other nested data classes, so code outside PushClient can name
            /// it, for example through the public shape of the order list classes' lists.
            /// </summary>
            public string condition { get; set; }
            public int triggerState { get; set; }
            public string inputTime { get; set; }
        }

        partial class ExecutionStockInfo
        {
            public string executionID { get; set; }
            public string orderID { get; set; }
            public string account { get; set; }
            public int accountType { get; set; }
            public string symbol { get; set; }
            public string exchange { get; set; }
            public string tradeDate { get; set; }
            public string settleDate { get; set; }
            public double price { get; set; }
            public double quantity { get; set; }
            public int buySell { get; set; }
            /// <summary>
            /// A long, while the same-named field in tradeDetail is a string, so the two cannot be
            /// assigned to each other without conversion.
            /// </summary>
            public long transactTime { get; set; }
            public string comment { get; set; }
        }

        static object lock_OrderInfo現物RESTAPI = new object();
        static object lock_OrderInfo信用RESTAPI = new object();
        static object lock_ExecutionInfo現物RESTAPI = new object();
        static object lock_ExecutionInfo信用RESTAPI = new object();

        #endregion

        /// <summary>
        /// Read without a lock, so the count may lag slightly behind the receiver threads.
        /// </summary>
        public static long GetRecvCnt()
        {
            return m_recvcnt;
        }

        #region 注文情報、建玉情報の通知受信部分
        // リアルタイム受信(注文通知、約定通知)
        static async Task receiveOrderPositionNotifyData(IAsyncStreamReader<OrderNotifyResponse> streamReader, CancellationToken cancelToken)
        {
            // Wraps the whole loop, so an exception from MoveNext or from storing a notice ends
            // this reader rather than skipping one message.
            try
            {
                log.Info("receiveOrderNotifyData", "receiveOrderPositionNotifyData");

                // Set before the first read, so Recived here means the loop has started, not that
                // data has arrived.
                m_recvstatus_orderposition = eRecvStatus_orderposition.Recived;

                // The token is checked only before each read. While MoveNext is awaiting, this
                // loop does not look at the token until a message arrives or the read throws.
                while (!cancelToken.IsCancellationRequested)
                {
                    // False means the server completed the stream. The break drops to the
                    // EscapeRecv assignment at the end.
                    if (!await streamReader.MoveNext())
                    {
                        log.Error("[receiveOrderNotifyData]streamReader.MoveNext()でfalseが来たので再登録");
                        break;
                    }

                    // Shared count across the stock and order readers, raised without a lock.
                    m_recvcnt++;

                    // 情報を取得
                    OrderNotifyResponse response = streamReader.Current;

                    // KeepAlive通知
                    if (response.ResponseType == ResponseTypeEnum.KeepAlive)
                    {
                        // A keep-alive is only logged; it has already been counted in m_recvcnt.
                        log.Info(" [receiveOrderNotifyData]報告(ResponseTypeEnum.KeepAlive)");
                    }
                    // エラー
                    else if (response.ResponseType == ResponseTypeEnum.UnknownType)
                    {
                        // An unknown type is logged as an error, but the loop keeps reading.
                        log.Error("[receiveOrderNotifyData]エラー(ResponseTypeEnum.UnknownType)");
                    }
                    // 切断通知
                    else if (response.ResponseType == ResponseTypeEnum.DisconnectBefore)
                    {
                        // パスワード変更だった
                        if (response.DisconnectReason == DisconnectReasonEnum.PasswordChange)
                        {
                            // ACGアクセストークンの再接続
                            if (m_reflashTokenACG == "")
                            {
                                // 恐らくアクセストークンが無効になった　ACGからデータ取得を頑張る
                                ACGAccessToken.Disable(m_accessTokenACG);
                                // With no refresh token stored, the current access token goes to
                                // ACGAccessToken.Disable and the field is emptied. With a refresh
                                // token, the field is replaced by whatever Refresh returns.
                                m_accessTokenACG = "";
                            }
                            else
                            {
                                // 恐らくアクセストークンが無効になった　refreshタグを持っているので自動再取得
                                m_accessTokenACG = ACGAccessToken.Refresh(m_reflashTokenACG, "");
                            }
                        }
                        // Any disconnect notice ends the loop; only a password change touches the
                        // token first.
                        break;
                    }
                    // それ以外(SuccessNotice)
                    else
                    {
                        // 建玉情報格納
                        RepeatedField<PositionInfo> infos = response.PositionInfoList;
                        // Positions are keyed by PositionId, so a newer notice replaces the older
                        // entry and positions are never removed here.
                        if (infos != null)
                        {
                            // One lock covers the whole position list, so GetPositionListJson sees
                            // either none or all of one notice's positions.
                            lock (dic_positioninfo_lockObject)    //ロックを先に取得
                            {
                                foreach (PositionInfo one in infos)
                                {
                                    // The stored value is the received protobuf object itself, so
                                    // GetPositionListJson serializes exactly what the last notice
                                    // for that id carried.
                                    dic_positioninfo[one.PositionId] = one;
                                    // Updated per position inside the loop, so an empty list
                                    // leaves the last receive time unchanged.
                                    m_lastrecvtime_positioninfo = DateTime.Now;
                                }
                            }
                        }

                        // 注文情報格納
                        OrderInfo order = response.Order;
                        // A notice can carry positions without an order. An unset message field
                        // reads as null in C# protobuf, so such a notice leaves dic_orderinfo
                        // untouched.
                        if (order != null)
                        {
                            // This lock is separate from the position lock and is taken only after
                            // the position lock is released, so the reader never holds both at
                            // once.
                            lock (dic_orderinfo_lockObject)    //ロックを先に取得
                            {
                                // Orders are keyed by OrderId; each notice replaces the stored
                                // order as a whole.
                                dic_orderinfo[order.OrderId] = order;
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // The whole exception text, stack trace included, goes to the error log. Nothing
                // is rethrown, so the task completes normally.
                log.Error("receiveOrderNotifyDataエラー発生(" + ex.ToString() + ")");
            }

            // Reached after a normal end, a disconnect or any exception, since every exception is
            // caught above.
            m_recvstatus_orderposition = eRecvStatus_orderposition.EscapeRecv;
        }

        /// <summary>
        /// Builds a JSON array of all stored orders under the order lock; with no orders it returns
        /// "[]".
        /// </summary>
        public static string GetOrderListJson()
        {
            // Built by string concatenation while the order lock is held, so the reader's next
            // order write waits until every stored order has been serialized.
            string ret = "[";

            // Dictionary enumeration order is not sorted by OrderId, so callers must not rely on
            // the array order.
            lock (dic_orderinfo_lockObject)   // ロックを先に取得
            {
                foreach (KeyValuePair<string, OrderInfo> kvp in dic_orderinfo)
                {
                    // Newtonsoft serializes the protobuf object through its public properties with
                    // default settings, not with the protobuf JSON formatter.
                    string json = JsonConvert.SerializeObject(kvp.Value);

                    // 2個目以降はカンマ
                    if (ret != "[")
                    {
                        // ret equals "[" only before the first element, since no serialized object
                        // is empty. Two orders A and B give "[" then "[A" then "[A,B", and finally
                        // "[A,B]".
                        ret += ",";
                    }
                    ret += json;
                }
            }
            // The closing bracket is added after the lock is released; the array content is
            // already fixed by then.
            ret += "]";

            return ret;
        }

        /// <summary>
        /// Builds a JSON array of all stored positions under the position lock; with no positions
        /// it returns "[]".
        /// </summary>
        public static string GetPositionListJson()
        {
            // Same construction as the order list, but under the position lock, so building it
            // never blocks the order writer.
            string ret = "[";

            lock (dic_positioninfo_lockObject)    //ロックを先に取得
            {
                foreach (KeyValuePair<string, PositionInfo> kvp in dic_positioninfo)
                {
                    // Each value is the latest PositionInfo stored for its PositionId. Positions
                    // closed elsewhere stay listed, because the reader never removes entries.
                    string json = JsonConvert.SerializeObject(kvp.Value);

                    // 2個目以降はカンマ
                    if (ret != "[")
                    {
                        ret += ",";
                    }
                    ret += json;
                }
            }
            ret += "]";

            return ret;
        }
        #endregion

        #region 株価情報受信部分
        // リアルタイム受信(株価)
        static async Task receiveStockInfoData(IAsyncStreamReader<QuotesResponse> streamReader, CancellationToken cancelToken)
        {
            // This log and the status change run before the try, so they happen even if the stream
            // fails on its first read.
            log.Info("", "receiveStockInfoData");
            // StartRecv marks that the reader is running but nothing has been stored yet.
            m_recvstatus = eRecvStatus.StartRecv;


            try
            {
                log.Info("", "receiveStockInfoData");

                // As in the notice reader, the token is seen only between messages, and again
                // after each read and before each element.
                while (!cancelToken.IsCancellationRequested)
                {
                    // A false MoveNext means the server closed the stream; the loop exits and the
                    // status falls to EscapeRecv so the caller can register again.
                    if (!await streamReader.MoveNext())
                    {
                        log.Info("streamReader.MoveNext()でfalseが来たので再登録", "receiveStockInfoData");
                        break;
                    }

                    // The count rises even for a message that the cancellation check below then
                    // discards.
                    m_recvcnt++;
                    // 受信中にこのスレッド脱退指示発生した場合
                    if (cancelToken.IsCancellationRequested)
                    {
                        // A message that arrives after cancellation is counted but not stored.
                        log.Info("", "receiveStockInfoData");
                        break;
                    }

                    // 情報を取得
                    QuotesResponse response = streamReader.Current;

                    // KeepAlive通知
                    if (response.ResponseType == ResponseTypeEnum.KeepAlive)
                    {
                        // Keep-alives are logged at Info and leave m_recvstatus unchanged.
                        log.Info("報告(ResponseTypeEnum.KeepAlive)", "receiveStockInfoData");
                    }
                    // エラー
                    else if (response.ResponseType == ResponseTypeEnum.UnknownType)
                    {
                        // An unknown type is logged, and the loop goes on to the next read.
                        log.Error("エラー(ResponseTypeEnum.UnknownType)", "receiveStockInfoData");
                    }
                    // 切断通知
                    else if (response.ResponseType == ResponseTypeEnum.DisconnectBefore)
                    {
                        // The disconnect reason is logged for every reason here, while the notice
                        // reader logs nothing on a disconnect.
                        log.Warn(string.Format("切断通知受信[切断理由:{0}]", response.DisconnectReason), "receiveStockInfoData");

                        // パスワード変更だった
                        if (response.DisconnectReason == DisconnectReasonEnum.PasswordChange)
                        {
                            // ACGアクセストークンの再接続
                            if (m_reflashTokenACG == "")
                            {
                                // 恐らくアクセストークンが無効になった　ACGからデータ取得を頑張る
                                ACGAccessToken.Disable(m_accessTokenACG);
                                // Same token handling as the notice reader: disable and clear when
                                // no refresh token is held, otherwise replace it with the result
                                // of Refresh.
                                m_accessTokenACG = "";
                            }
                            else
                            {
                                // 恐らくアクセストークンが無効になった　refreshタグを持っているので自動再取得
                                m_accessTokenACG = ACGAccessToken.Refresh(m_reflashTokenACG, "");
                            }
                        }
                        // Every disconnect notice ends the loop, whatever the reason, so
                        // reconnecting is left to the caller.
                        break;
                    }
                    // それ以外(SuccessNotice)
                    else
                    {
                        // Failures while storing one response are caught here, so the reader moves
                        // on to the next message. Only a Cancelled RpcException escapes, to the
                        // outer handler.
                        try
                        {
                            // One lock covers the whole batch, so a reader holding lockObject sees
                            // all elements of one response or none.
                            lock (lockObject)
                            {
                                // A repeated field is never null in C# protobuf. An empty list
                                // stores nothing and leaves m_recvstatus at its previous value.
                                foreach (QuotesElementData elementData in response.ElementDataList)
                                {
                                    // 受信中にこのスレッド脱退指示発生した場合
                                    if (cancelToken.IsCancellationRequested)
                                    {
                                        // Leaves the rest of this response unstored. After the
                                        // lock is released, the while condition sees the token and
                                        // the reader ends.
                                        break;
                                    }

                                    // One RTData per symbol and exchange pair; the key comes from
                                    // GetStockIndex, so readers must build it the same way.
                                    string index = GetStockIndex(elementData.Symbol, elementData.Exchange.ToString());
                                    // The first element for a new key creates an all-null row, so
                                    // slots for elements not yet received stay null.
                                    if (!stock_rtdata.ContainsKey(index))
                                    {
                                        stock_rtdata[index] = new RTData();
                                    }

                                    // Element ids are lower-cased before matching, so every case
                                    // label must be written in lower case.
                                    string element = elementData.ElementId.ToString().ToLower();
                                    // Most cases copy the raw string into one slot without parsing
                                    // it. Only dayvolume and dayvolumetime compute anything.
                                    switch (element)
                                    {
                                        // An unknown element is only logged; the symbol is still
                                        // marked updated below.
                                        default:
                                            // The unknown element name is logged without the
                                            // symbol key, and no slot is written.
                                            log.Error(string.Format( "未知の指標発見![{0}]", element));
                                            break;

                                        case "symbol":
                                            // Slot 1 holds the symbol as the element sent it,
                                            // which need not match the key built from
                                            // elementData.Symbol.
                                            stock_rtdata[index].data[1] = elementData.Value;
                                            break;
                                        case "symbolshortname":
                                            stock_rtdata[index].data[2] = elementData.Value;
                                            break;
                                        case "exchange":
                                            stock_rtdata[index].data[3] = elementData.Value;
                                            break;
                                        case "price":
                                            stock_rtdata[index].data[4] = elementData.Value;
                                            break;
                                        case "dayvolume":
                                            {
                                                // 20 : 日通しの出来高
                                                // 103 : 場前計算値の合計
                                                long before103 = 0; // 前回
                                                // long.TryParse sets its out value to 0 when it
                                                // fails, so a null slot or a non-numeric value
                                                // counts as 0 below.
                                                long now103 = 0;    // 今回

                                                // 取得して
                                                long.TryParse(elementData.Value, out now103);
                                                // Slot 20 holds the previous dayvolume string for
                                                // this key; it is null on the first receipt.
                                                long.TryParse(stock_rtdata[index].data[20], out before103);
                                                // 初取得だったら前回は今回とする
                                                if (before103 == 0)
                                                {
                                                    // A stored volume of 0 counts as a first receipt
                                                    // too. The step is then 0: for example, stored "0"
                                                    // and new "300" add nothing, and only later changes
                                                    // from 300 are added.
                                                    before103 = now103;
                                                }
                                                // 差異を取得
                                                long diff103 = now103 - before103;
                                                // 今までの値をlongにして取得
                                                long addall103 = 0;
                                                // An empty or unparsable 103 starts the total at 0.
                                                long.TryParse(stock_rtdata[index].data[103], out addall103);
                                                // 差異を足して
                                                addall103 += diff103;
                                                // 値を格納する
                                                stock_rtdata[index].data[20] = elementData.Value;
                                                // Example: slot 20 holds "1000", slot 103 holds
                                                // "200", and the new value is "1500", so the step is
                                                // 500, slot 103 becomes "700" and slot 20 becomes
                                                // "1500". A smaller new value gives a negative step
                                                // and lowers the total.
                                                stock_rtdata[index].data[103] = addall103.ToString();
                                                break;
                                            }
                                        case "pricetime": stock_rtdata[index].data[5] = elementData.Value; break;
                                        case "daypricecompare": stock_rtdata[index].data[6] = elementData.Value; break;
                                        case "daypricestatus": stock_rtdata[index].data[7] = elementData.Value; break;
                                        case "actualprice": stock_rtdata[index].data[8] = elementData.Value; break;
                                        case "actualpricetime": stock_rtdata[index].data[9] = elementData.Value; break;
                                        case "close": stock_rtdata[index].data[10] = elementData.Value; break;
                                        case "closetime": stock_rtdata[index].data[11] = elementData.Value; break;
                                        case "change": stock_rtdata[index].data[12] = elementData.Value; break;
                                        case "percentchange": stock_rtdata[index].data[13] = elementData.Value; break;
                                        case "open": stock_rtdata[index].data[14] = elementData.Value; break;
                                        case "opentime": stock_rtdata[index].data[15] = elementData.Value; break;
                                        case "high": stock_rtdata[index].data[16] = elementData.Value; break;
                                        case "hightime": stock_rtdata[index].data[17] = elementData.Value; break;
                                        case "low": stock_rtdata[index].data[18] = elementData.Value; break;
                                        case "lowtime": stock_rtdata[index].data[19] = elementData.Value; break;
                                        case "dayvolumetime":
                                            {
                                                // Slot 21 keeps the raw time string exactly as
                                                // received.
                                                stock_rtdata[index].data[21] = elementData.Value;
                                                // Each dayvolumetime restarts the running total in
                                                // 103 at "0"; the volume kept in 20 is not cleared,
                                                // so the next dayvolume adds only its step from that
                                                // stored volume.
                                                stock_rtdata[index].data[103] = "0";
                                                break;
                                            }
                                        // vwap is the last slot before the gap at 23 to 27; the
                                        // ask block starts at 28.
                                        case "vwap": stock_rtdata[index].data[22] = elementData.Value; break;
                                        case "asksize": stock_rtdata[index].data[28] = elementData.Value; break;
                                        case "ask": stock_rtdata[index].data[29] = elementData.Value; break;
                                        case "asktime": stock_rtdata[index].data[30] = elementData.Value; break;
                                        case "askquoteflag": stock_rtdata[index].data[31] = elementData.Value; break;
                                        case "askmarketsize": stock_rtdata[index].data[32] = elementData.Value; break;
                                        // asksize1 to asksize10 fill slots 33 to 42 in order, and
                                        // ask1 to ask10 fill 43 to 52, so level n sits at 32+n and
                                        // 42+n.
                                        case "asksize1": stock_rtdata[index].data[33] = elementData.Value; break;
                                        case "asksize2": stock_rtdata[index].data[34] = elementData.Value; break;
                                        case "asksize3": stock_rtdata[index].data[35] = elementData.Value; break;
                                        case "asksize4": stock_rtdata[index].data[36] = elementData.Value; break;
                                        case "asksize5": stock_rtdata[index].data[37] = elementData.Value; break;
                                        case "asksize6": stock_rtdata[index].data[38] = elementData.Value; break;
                                        case "asksize7": stock_rtdata[index].data[39] = elementData.Value; break;
                                        case "asksize8": stock_rtdata[index].data[40] = elementData.Value; break;
                                        case "asksize9": stock_rtdata[index].data[41] = elementData.Value; break;
                                        case "asksize10": stock_rtdata[index].data[42] = elementData.Value; break;
                                        case "ask1": stock_rtdata[index].data[43] = elementData.Value; break;
                                        case "ask2": stock_rtdata[index].data[44] = elementData.Value; break;
                                        case "ask3": stock_rtdata[index].data[45] = elementData.Value; break;
                                        case "ask4": stock_rtdata[index].data[46] = elementData.Value; break;
                                        case "ask5": stock_rtdata[index].data[47] = elementData.Value; break;
                                        case "ask6": stock_rtdata[index].data[48] = elementData.Value; break;
                                        case "ask7": stock_rtdata[index].data[49] = elementData.Value; break;
                                        case "ask8": stock_rtdata[index].data[50] = elementData.Value; break;
                                        case "ask9": stock_rtdata[index].data[51] = elementData.Value; break;
                                        case "ask10": stock_rtdata[index].data[52] = elementData.Value; break;
                                        case "bidsize": stock_rtdata[index].data[53] = elementData.Value; break;
                                        case "bid": stock_rtdata[index].data[54] = elementData.Value; break;
                                        case "bidtime": stock_rtdata[index].data[55] = elementData.Value; break;
                                        case "bidquoteflag": stock_rtdata[index].data[56] = elementData.Value; break;
                                        case "bidmarketsize": stock_rtdata[index].data[57] = elementData.Value; break;
                                        // The bid side mirrors the ask side 25 slots higher:
                                        // bidsize n at 57+n and bid n at 67+n.
                                        case "bidsize1": stock_rtdata[index].data[58] = elementData.Value; break;
                                        case "bidsize2": stock_rtdata[index].data[59] = elementData.Value; break;
                                        case "bidsize3": stock_rtdata[index].data[60] = elementData.Value; break;
                                        case "bidsize4": stock_rtdata[index].data[61] = elementData.Value; break;
                                        case "bidsize5": stock_rtdata[index].data[62] = elementData.Value; break;
                                        case "bidsize6": stock_rtdata[index].data[63] = elementData.Value; break;
                                        case "bidsize7": stock_rtdata[index].data[64] = elementData.Value; break;
                                        case "bidsize8": stock_rtdata[index].data[65] = elementData.Value; break;
                                        case "bidsize9": stock_rtdata[index].data[66] = elementData.Value; break;
                                        case "bidsize10": stock_rtdata[index].data[67] = elementData.Value; break;
                                        case "bid1": stock_rtdata[index].data[68] = elementData.Value; break;
                                        case "bid2": stock_rtdata[index].data[69] = elementData.Value; break;
                                        case "bid3": stock_rtdata[index].data[70] = elementData.Value; break;
                                        case "bid4": stock_rtdata[index].data[71] = elementData.Value; break;
                                        case "bid5": stock_rtdata[index].data[72] = elementData.Value; break;
                                        case "bid6": stock_rtdata[index].data[73] = elementData.Value; break;
                                        case "bid7": stock_rtdata[index].data[74] = elementData.Value; break;
                                        case "bid8": stock_rtdata[index].data[75] = elementData.Value; break;
                                        case "bid9": stock_rtdata[index].data[76] = elementData.Value; break;
                                        case "bid10": stock_rtdata[index].data[77] = elementData.Value; break;
                                        case "over": stock_rtdata[index].data[78] = elementData.Value; break;
                                        case "under": stock_rtdata[index].data[79] = elementData.Value; break;
                                        case "executionvolume": stock_rtdata[index].data[80] = elementData.Value; break;
                                        case "turnover": stock_rtdata[index].data[81] = elementData.Value; break;
                                        case "tradeunit": stock_rtdata[index].data[82] = elementData.Value; break;
                                        case "currentmaturity": stock_rtdata[index].data[83] = elementData.Value; break;
                                        case "eveclose": stock_rtdata[index].data[84] = elementData.Value; break;
                                        case "eveclosetime": stock_rtdata[index].data[85] = elementData.Value; break;
                                        // regulationtype starts at 87, leaving slot 86 unwritten.
                                        case "regulationtype": stock_rtdata[index].data[87] = elementData.Value; break;
                                        case "regulationtime": stock_rtdata[index].data[88] = elementData.Value; break;
                                        case "marketcap": stock_rtdata[index].data[89] = elementData.Value; break;
                                        case "earningspershare": stock_rtdata[index].data[90] = elementData.Value; break;
                                        case "dividendpershare": stock_rtdata[index].data[91] = elementData.Value; break;
                                        case "cper": stock_rtdata[index].data[92] = elementData.Value; break;
                                        case "per": stock_rtdata[index].data[93] = elementData.Value; break;
                                        case "pbr": stock_rtdata[index].data[94] = elementData.Value; break;
                                        case "returnonequity": stock_rtdata[index].data[95] = elementData.Value; break;
                                        case "balancesheetdate": stock_rtdata[index].data[96] = elementData.Value; break;
                                        case "yearhighprice": stock_rtdata[index].data[97] = elementData.Value; break;
                                        case "yearlowprice": stock_rtdata[index].data[98] = elementData.Value; break;
                                        case "lasthighprice": stock_rtdata[index].data[99] = elementData.Value; break;
                                        // lastlowprice in slot 100 is the highest slot any case
                                        // fills directly; 103 is written only by the two volume
                                        // cases.
                                        case "lastlowprice": stock_rtdata[index].data[100] = elementData.Value; break;
                                    }
                                    // Set for every element processed, known or not, so an update
                                    // is flagged even when no slot changed.
                                    stock_rtdata_update[index] = true;
                                    // Recived is set only once an element has been handled, so a
                                    // stream carrying only keep-alives stays at StartRecv.
                                    m_recvstatus = eRecvStatus.Recived;
                                }
                            }
                        }
                        catch (RpcException e)
                        {
                            if (e.Status.StatusCode == StatusCode.Cancelled)
                            {
                                // This branch is reached only when an RpcException is thrown
                                // inside the store block.
                                log.Info("自分で受信キャンセルした", "receiveStockInfoData");
                                // A Cancelled RpcException is rethrown to the outer handler, which
                                // ends the loop; any other RpcException here is swallowed and the
                                // loop reads on.
                                throw e;
                            }
                        }
                        catch (System.IO.IOException ex)
                        {
                            // An IOException while storing is logged, and the loop continues with
                            // the next read.
                            log.Error("受信エラー発生(" + ex.ToString() + ")", "receiveStockInfoData");
                        }
                        catch (System.Exception ex)
                        {
                            // Any other exception, including a non-Cancelled RpcException from the
                            // first catch, is logged here or swallowed there, and reading goes on.
                            log.Error("受信エラー発生(" + ex.ToString() + ")", "receiveStockInfoData");
                        }
                    }
                }
            }
            catch (RpcException e)
            {
                // Cancelled is the expected way out when the token is cancelled; other status
                // codes mean the stream stopped on its own.
                if (e.Status.StatusCode == StatusCode.Cancelled)
                {
                    // A Cancelled status is logged at Info, since it is the expected way out after
                    // the token is cancelled.
                    log.Info("受信キャンセルした", "receiveStockInfoData");
                }
                else
                {
                    // 事故で止まった可能性
                    log.Warn("受信エラー発生(" + e.ToString() + ")", "receiveStockInfoData");
                }
            }
            catch (System.Exception ex)
            {
                // Any non-RPC exception from MoveNext or the loop body ends the reader here,
                // logged with its full text.
                log.Error("受信エラー発生(" + ex.ToString() + ")", "receiveStockInfoData");
            }

            // Reached on every exit, normal or by exception, so the caller can always see that the
            // reader has ended.
            m_recvstatus = eRecvStatus.EscapeRecv;
            // The exit log is written after the status is set, so a caller can see EscapeRecv
            // before this log line exists.
            log.Info("", "receiveStockInfoData");
        }
        #endregion
    }
}
