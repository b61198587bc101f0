using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Grpc.Core;
using Newtonsoft.Json.Linq;
using Quanolor.ApiNext.Dist.GRPCProto;
using static Quanolor.ApiNext.Dist.GRPCProto.QuotesDistributionService;

namespace kabucomRTD
{
    public partial class PushClient
    {
        // 配信チャンネルとクライアント(株価・指標 / 注文通知)
        static Channel m_channel = null;
        static Channel m_channel_ordernotify = null;
        static QuotesDistributionServiceClient m_client = null;
        static QuotesDistributionServiceClient m_client_ordernotify = null;

        // RESTAPIから取得した注文一覧(現物 / 信用)。未取得の間はnull
        static List<OrderListStockInfo> OrderInfo現物RESTAPI = null;
        static List<OrderListMarginInfo> OrderInfo信用RESTAPI = null;

        /// <summary>
        /// Opens the quote channel and the order-notify channel over TLS with the broker's CA
        /// certificate; the calls connect on first use.
        /// </summary>
        public static void CreateChannel()
        {
            log.Info("", "CreateChannel");
            lock (lockObject)
            {
                SslCredentials credentials = new SslCredentials(File.ReadAllText(cacertFile));
                m_channel = new Channel(targetHost + ":" + targetPort, credentials);
                m_channel_ordernotify = new Channel(targetHost_OrderNotify + ":" + targetPort, credentials);
                m_client = new QuotesDistributionServiceClient(m_channel);
                m_client_ordernotify = new QuotesDistributionServiceClient(m_channel_ordernotify);
            }
        }

        /// <summary>
        /// Key of one stock in stock_rtdata: the symbol and the ExchangeEnum name.
        /// </summary>
        static string GetStockIndex(string symbol, string exchange)
        {
            return symbol + "@" + exchange;
        }

        /// <summary>
        /// Adds a code to the quote stream's list; true when it was not there yet. The running
        /// stream takes it on its next connection.
        /// </summary>
        public static bool AddStockInfoStreaming(string aCode)
        {
            lock (lockObject)
            {
                if (m_StartStockInfoStreaming_List == null)
                {
                    m_StartStockInfoStreaming_List = new Dictionary<string, bool>();
                }
                if (m_StartStockInfoStreaming_List.ContainsKey(aCode))
                {
                    return false;
                }
                m_StartStockInfoStreaming_List[aCode] = true;
                return true;
            }
        }

        /// <summary>
        /// The RTData slot of a field name (an ElementIdEnum name, or LastChangeDayVolume), -1
        /// when there is none.
        /// </summary>
        static int GetRTDataSlot(string aField)
        {
            if (Enum.TryParse(aField, true, out ElementIdEnum id) && id != ElementIdEnum.UnknownElement && Enum.IsDefined(typeof(ElementIdEnum), id))
            {
                return (int)id;
            }
            if (Enum.TryParse(aField, true, out ElementIdEnumEx ex) && ex == ElementIdEnumEx.LastChangeDayVolume)
            {
                return (int)ex;
            }
            return -1;
        }

        // 受信した株価の項目値("" は未受信)
        public static string GetStockRTData(string aSymbol, string aExchange, string aField)
        {
            int slot = GetRTDataSlot(aField);
            lock (lockObject)
            {
                if (slot < 0 || !stock_rtdata.TryGetValue(GetStockIndex(aSymbol, aExchange), out RTData rt))
                {
                    return "";
                }
                return rt.data[slot] ?? "";
            }
        }

        // 受信した指標の項目値("" は未受信)
        public static string GetIndexRTData(string aSymbol, string aField)
        {
            int slot = GetRTDataSlot(aField);
            lock (index_rtdata_lockObject)
            {
                if (slot < 0 || !index_rtdata.TryGetValue(aSymbol, out RTData rt))
                {
                    return "";
                }
                return rt.data[slot] ?? "";
            }
        }

        public static string GetRecvStatus()
        {
            return m_recvstatus.ToString();
        }

        public static string GetRecvStatusIndex()
        {
            return m_recvstatus_index.ToString();
        }

        /// <summary>
        /// Polls orders and executions over REST until the token is cancelled.
        /// </summary>
        public static Task StartRESTAPIPolling(CancellationToken cancelToken)
        {
            return recvRESTAPIOrderExecutionInfo(cancelToken);
        }

        /// <summary>
        /// Opens the order and position notify stream with the ACG token and hands responses to
        /// receiveOrderPositionNotifyData; it reconnects a second after each end until cancelled.
        /// </summary>
        public static async Task StartOrderPositionNotifyStreaming(CancellationToken cancelToken)
        {
            log.Info("", "StartOrderPositionNotifyStreaming");

            if (m_isStartOrderPositionNotifyStreaming)
            {
                log.Warn("StartOrderPositionNotifyStreaming多重呼び出し", "StartOrderPositionNotifyStreaming");
                return;
            }
            m_isStartOrderPositionNotifyStreaming = true;
            m_recvstatus_orderposition = eRecvStatus_orderposition.CallStart;

            while (m_isStartOrderPositionNotifyStreaming && !cancelToken.IsCancellationRequested)
            {
                try
                {
                    if (null == m_client_ordernotify)
                    {
                        log.Fatal("m_client_ordernotify = null", "StartOrderPositionNotifyStreaming");
                        break;
                    }

                    Metadata metaData = new Metadata();
                    metaData.Add(new Metadata.Entry("authorization", m_accessTokenACG));

                    OrderNotifyRequest request = new OrderNotifyRequest();
                    request.NotifyOrderStatusChanged = true;
                    request.NotifyPositionStatusChanged = true;

                    using var call = m_client_ordernotify.OrderNotifyStream(request, metaData, null, cancelToken);
                    m_recvstatus_orderposition = eRecvStatus_orderposition.StartRecv;
                    await receiveOrderPositionNotifyData(call.ResponseStream, cancelToken);
                }
                catch (Exception e)
                {
                    log.Error("StartOrderPositionNotifyStreamingで例外発生(" + e.ToString() + ")", "StartOrderPositionNotifyStreaming");
                }

                cancelToken.WaitHandle.WaitOne(1000);
            }

            m_recvstatus_orderposition = eRecvStatus_orderposition.End;
            m_isStartOrderPositionNotifyStreaming = false;
        }

        // REST API の応答が配列ならその要素を返す(エラー応答はnull)
        static List<T> ParseListRESTAPI<T>(string aJson)
        {
            JToken token = JToken.Parse(aJson);
            if (token.Type != JTokenType.Array)
            {
                log.Warn(aJson, "ParseListRESTAPI");
                return null;
            }
            return token.ToObject<List<T>>();
        }

        /// <summary>
        /// Replaces the cash and margin order lists with the broker's, over the given system days.
        /// A list whose call fails keeps its last contents.
        /// </summary>
        static void DownloadOrderInfoRESTAPI(int aSystemDayFrom, int aSystemDayTo)
        {
            var stock = ParseListRESTAPI<OrderListStockInfo>(RestApiClient.OrderListStock(aSystemDayFrom, aSystemDayTo));
            if (stock != null)
            {
                lock (lock_OrderInfo現物RESTAPI)
                {
                    OrderInfo現物RESTAPI = stock;
                }
            }
            var margin = ParseListRESTAPI<OrderListMarginInfo>(RestApiClient.OrderListMargin(aSystemDayFrom, aSystemDayTo));
            if (margin != null)
            {
                lock (lock_OrderInfo信用RESTAPI)
                {
                    OrderInfo信用RESTAPI = margin;
                }
            }
        }

        /// <summary>
        /// Keeps the price of every cash and margin execution, by execution ID.
        /// </summary>
        static void DownloadExecutionInfoRESTAPI(int aSystemDayFrom, int aSystemDayTo)
        {
            var stock = ParseListRESTAPI<ExecutionStockInfo>(RestApiClient.ExecutionListStock(aSystemDayFrom, aSystemDayTo));
            if (stock != null)
            {
                lock (lock_ExecutionInfo現物RESTAPI)
                {
                    foreach (var one in stock)
                    {
                        dic_ExecutionPricefromExecutionInfoRESTAPI[one.executionID] = one.price;
                    }
                }
            }
            var margin = ParseListRESTAPI<ExecutionMarginInfo>(RestApiClient.ExecutionListMargin(aSystemDayFrom, aSystemDayTo));
            if (margin != null)
            {
                lock (lock_ExecutionInfo信用RESTAPI)
                {
                    foreach (var one in margin)
                    {
                        dic_ExecutionPricefromExecutionInfoRESTAPI[one.executionID] = one.price;
                    }
                }
            }
        }

        /// <summary>
        /// Loads the order lists once, over the polling window (7 business days back to 15 ahead),
        /// for lookups made before the first poll.
        /// </summary>
        static void RestoreOrderInfoRESTAPI()
        {
            try
            {
                DownloadOrderInfoRESTAPI((int)RestApiClient.GetBussinessDay(-7), (int)RestApiClient.GetBussinessDay(15));
            }
            catch (Exception e)
            {
                log.Warn(e.ToString(), "RestoreOrderInfoRESTAPI");
            }
        }
    }
}
