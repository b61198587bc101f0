/*
 * Serves the RTD server's cells from one shared instance. Init starts PushClient's streams and
 * REST poll under a cancellation source, Quit cancels and waits for them, and the getters read
 * live values from PushClient or master fields loaded over REST. Stock streaming runs as a chain
 * of tasks, so adding a code cancels the running stock stream and queues a new one after it. The
 * stock and index masters are reloaded at most once a day, each locked on its own dictionary.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Quanolor.ApiNext.Dist.GRPCProto;

namespace kabucomRTD
{
    /// <summary>
    /// What the RTD server's cells read: live stock and index values from PushClient's streams,
    /// and the stock and index master over REST. One instance serves the process.
    /// </summary>
    [ComVisible(true)]
    public class ClassKabucomEx : IClassKabucomEx
    {
        private static ClassKabucomEx m_instance = new ClassKabucomEx();
        private static ClassLog log = ClassLog.GetInstance();

        /// <summary>
        /// Guards m_cancelTokenSource, m_stockCancelTokenSource, m_stockTask and m_tasks; a
        /// non-null m_cancelTokenSource means the streams are running.
        /// </summary>
        private object lockObject = new object();
        private CancellationTokenSource m_cancelTokenSource = null;
        private CancellationTokenSource m_stockCancelTokenSource = null;
        /// <summary>
        /// The tail of the stock stream chain. It starts completed so the first restart runs at
        /// once, and it is kept apart from m_tasks, so Quit waits on it separately.
        /// </summary>
        private Task m_stockTask = Task.CompletedTask;
        private List<Task> m_tasks = new List<Task>();
        private string m_accessTokenACG = "";

        // 銘柄マスタ(銘柄コード@市場 → 項目)と指標マスタ(指標コード → 項目)
        private Dictionary<string, JObject> m_stockMaster = new Dictionary<string, JObject>();
        private Dictionary<string, JObject> m_indexMaster = new Dictionary<string, JObject>();
        private DateTime m_stockMasterUpdateDT = DateTime.MinValue;
        private DateTime m_stockMasterTryDT = DateTime.MinValue;
        private DateTime m_indexMasterUpdateDT = DateTime.MinValue;
        private DateTime m_indexMasterTryDT = DateTime.MinValue;

        public static ClassKabucomEx GetInstance()
        {
            return m_instance;
        }

        /// <summary>
        /// Opens the channels and starts the stock and index streams, the order-notify stream and
        /// the REST poll; a second call while they run does nothing.
        /// </summary>
        public void Init()
        {
            log.Info("", "Init");
            lock (lockObject)
            {
                if (m_cancelTokenSource != null)
                {
                    return;
                }
                m_cancelTokenSource = new CancellationTokenSource();
                var token = m_cancelTokenSource.Token;
                int group = (int)Option.m_opt_recvElementGroup;

                PushClient.CreateChannel();

                // The ACG token is read first because RestartStockStreaming and the index stream
                // both pass it on.
                m_tasks.Add(Task.Run(() =>
                {
                    // Signing in may wait for the user, so it is done off Excel's thread.
                    (m_accessTokenACG, _) = ACGAccessToken.Get(false, "account wallet order");
                    RestartStockStreaming();
                    return Task.WhenAll(
                        PushClient.StartOrderPositionNotifyStreaming(token),
                        PushClient.StartIndexInfoStreaming(false, m_accessTokenACG, group, token));
                }));
                m_tasks.Add(Task.Run(() => PushClient.StartRESTAPIPolling(token)));
            }
        }

        /// <summary>
        /// Stops every stream and the poll, waits for them, and closes the channels.
        /// </summary>
        public void Quit()
        {
            log.Info("", "Quit");
            Task[] tasks;
            lock (lockObject)
            {
                if (m_cancelTokenSource == null)
                {
                    return;
                }
                // Cancelling the root source also ends the stock stream, whose source is linked to
                // it.
                m_cancelTokenSource.Cancel();
                tasks = m_tasks.ToArray();
                m_tasks.Clear();
            }
            try
            {
                // Each wait is bounded at 15 seconds. A failed or cancelled task surfaces here as
                // an exception, which is only logged, so shutdown goes on to Terminate.
                Task.WaitAll(tasks, 15 * 1000);
                m_stockTask.Wait(15 * 1000);
            }
            catch (Exception ex)
            {
                log.Warn(ex.ToString(), "Quit");
            }
            PushClient.Terminate();
            lock (lockObject)
            {
                // Cleared last so Init can start everything again after a Quit.
                m_cancelTokenSource = null;
            }
        }

        // 株価ストリームを(再)起動する。新しい銘柄は次の接続から届くため、接続し直す
        private void RestartStockStreaming()
        {
            lock (lockObject)
            {
                // After Quit, or before Init, no stream is restarted.
                if (m_cancelTokenSource == null)
                {
                    return;
                }
                // The old stream is cancelled first, and the new one is chained with ContinueWith
                // and Unwrap so it starts only after the old task finishes, never beside it.
                m_stockCancelTokenSource?.Cancel();
                var cts = CancellationTokenSource.CreateLinkedTokenSource(m_cancelTokenSource.Token);
                m_stockCancelTokenSource = cts;
                int group = (int)Option.m_opt_recvElementGroup;
                m_stockTask = m_stockTask.ContinueWith(_ => PushClient.StartStockInfoStreaming(false, m_accessTokenACG, group, cts.Token)).Unwrap();
            }
        }

        /// <summary>
        /// Adds a stock code to the quote stream; index codes come with the index stream.
        /// </summary>
        public void AddRTRecvStock(string aCode)
        {
            // Only four-character codes are added, and the stream restarts only when
            // AddStockInfoStreaming returns true; a code like "101" does nothing here.
            if (aCode.Length == 4 && PushClient.AddStockInfoStreaming(aCode))
            {
                RestartStockStreaming();
            }
        }

        /// <summary>
        /// The ExchangeEnum a cell's market letter stands for (T, M, F, S, O).
        /// </summary>
        public static ExchangeEnum GetExchange(string aMarket)
        {
            // The letter is upper-cased first, so "t" and "T" both give Tosho; any other letter
            // gives UnknownExchange.
            switch (aMarket.ToUpper())
            {
                case "T": return ExchangeEnum.Tosho;
                case "M": return ExchangeEnum.Mothers;
                case "F": return ExchangeEnum.Jasdaq;
                case "S": return ExchangeEnum.Saumusho;
                case "O": return ExchangeEnum.FutureOsaka;
                default: return ExchangeEnum.UnknownExchange;
            }
        }

        public object GetIndexRTRecvStock(string aCode, string aMarket, string aField)
        {
            // PushClient gets the enum's name as text, e.g. "Tosho" for market "T".
            return PushClient.GetStockRTData(aCode, GetExchange(aMarket).ToString(), aField);
        }

        public object GetIndexRTRecvIndex(string aCode, string aField)
        {
            return PushClient.GetIndexRTData(aCode, aField);
        }

        // マスタを取得する。当日取得済みか、失敗から1分以内なら取得しない
        private void LoadMaster(Dictionary<string, JObject> aMaster, ref DateTime aUpdateDT, ref DateTime aTryDT, Func<string> aCall, Func<JObject, string> aKey)
        {
            // The MinValue starting values fail both tests, so the first call always fetches.
            // After a success the master is not fetched again until the date changes; after a
            // failure at 10:00:00, calls return at once until 10:01:00.
            if (aUpdateDT.Date == DateTime.Now.Date || (DateTime.Now - aTryDT).TotalSeconds < 60)
            {
                return;
            }
            // Set before the call, so an exception from aCall or JToken.Parse, which reaches the
            // caller, still holds off retries for a minute.
            aTryDT = DateTime.Now;
            string result = aCall();
            JToken parsed = JToken.Parse(result);
            // A non-array answer, such as an error object, leaves the old master in place.
            if (parsed.Type != JTokenType.Array)
            {
                log.Warn(result, "LoadMaster");
                return;
            }
            // The master is replaced whole; when items share a key, the last one wins.
            aMaster.Clear();
            foreach (JObject one in parsed)
            {
                aMaster[aKey(one)] = one;
            }
            aUpdateDT = DateTime.Now;
        }

        // 項目名は大文字小文字を区別しない。無ければ ""
        private static object GetMasterField(Dictionary<string, JObject> aMaster, string aKey, string aField)
        {
            if (aMaster.TryGetValue(aKey, out JObject one))
            {
                JToken value = one.GetValue(aField, StringComparison.OrdinalIgnoreCase);
                // Only a non-null scalar is returned, as its raw value; a missing field, a JSON
                // null, or an object or array gives "".
                if (value is JValue v && v.Value != null)
                {
                    return v.Value;
                }
            }
            return "";
        }

        /// <summary>
        /// A stock's master field for a market letter (T, M, F, S, O); "" when not found.
        /// </summary>
        public object GetParamStockMasterInfo(string aCode, string aMarket, string aField)
        {
            // Locking the dictionary makes loading and reading of the stock master take turns; the
            // index master has its own lock.
            lock (m_stockMaster)
            {
                LoadMaster(m_stockMaster, ref m_stockMasterUpdateDT, ref m_stockMasterTryDT,
                    () => RestApiClient.SymbolStock(), one => (string)one["symbol"] + "@" + (string)one["exchange"]);
                // The key is the code, "@", and the upper-cased market, so "7203" and "t" give
                // "7203@T", which must match the master's symbol and exchange text.
                return GetMasterField(m_stockMaster, aCode + "@" + aMarket.ToUpper(), aField);
            }
        }

        public object GetParamIndexMasterInfo(string aCode, string aField)
        {
            lock (m_indexMaster)
            {
                LoadMaster(m_indexMaster, ref m_indexMasterUpdateDT, ref m_indexMasterTryDT,
                    () => RestApiClient.SymbolIndex(), one => (string)one["symbol"]);
                return GetMasterField(m_indexMaster, aCode, aField);
            }
        }

        public object GetRecvStatus()
        {
            return PushClient.GetRecvStatus();
        }

        public object GetRecvStatusIndex()
        {
            return PushClient.GetRecvStatusIndex();
        }

        // 銘柄マスタを最後に取得した日時("" は未取得)
        public object GetStockMasterInfoUpdateDT()
        {
            lock (m_stockMaster)
            {
                // The time text uses the current culture's format.
                return m_stockMasterUpdateDT == DateTime.MinValue ? "" : m_stockMasterUpdateDT.ToString();
            }
        }

        /// <summary>
        /// The broker's symbol lookup for a keyword as JSON; an error answer comes back in oErr
        /// with "" as the result.
        /// </summary>
        public string DLookupSymbolStock(ref string oErr, string aKeyword)
        {
            string result = RestApiClient.LookupSymbolStock(aKeyword);
            JToken parsed = JToken.Parse(result);
            // Only an object with an "error" key counts as an error; an array or any other object
            // passes through as the result.
            if (parsed is JObject obj && obj["error"] != null)
            {
                oErr = result;
                return "";
            }
            oErr = "";
            return result;
        }
    }
}
