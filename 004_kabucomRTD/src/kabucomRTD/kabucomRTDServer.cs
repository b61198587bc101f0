/*
 * Implements an Excel real-time data server. ConnectData receives each cell formula's arguments
 * and either answers once (option, token_reflash, ver, primarket) or stores a resolver closure for
 * the topic in TopicMap. After ServerStart, a long-running WatchLoop task wakes every configured
 * cycle, reruns the stored resolvers through UpdateAllTopic and, when a value changed, calls
 * Excel's UpdateNotify. Excel then pulls the changed ids and values with RefreshData, which clears
 * their Modified flags and re-arms the loop through g_bRefreshed, so only one notification is
 * outstanding at a time. DisconnectData drops a topic, and ServerTerminate or the finalizer
 * cancels the loop and waits for it.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using Microsoft.Office.Interop.Excel;


namespace kabucomRTD
{
    [ComVisible(true)]
    [Guid("E0A9E84A-3A2D-41A3-AA21-0B15664BB0B8")]
    [ProgId("kabucom.RtdServer")]
    public class kabucomRTDServer : IRtdServer
    {

        /// <summary>
        /// Taken around the TopicMap reads and writes in ConnectData, DisconnectData, RefreshData
        /// and UpdateAllTopic; the resolvers themselves run outside it.
        /// </summary>
        private object lockObject = new object();
        /// <summary>
        /// Shared instance from GetInstance: ServerStart calls Init on it, ServerTerminate calls
        /// Quit, and the market, index and stock resolvers read through it.
        /// </summary>
        private ClassKabucomEx exObj = ClassKabucomEx.GetInstance();

        private const String DLL_VERSION = "Ver 1.00.00(2023/10/21)";

        /// <summary>
        /// Keyed by Excel's topic id. A reconnected id overwrites its entry, and the entry count is
        /// what Option.m_opt_rtcellmaxcnt caps.
        /// </summary>
        private Dictionary<int, ValueHolder> TopicMap = new Dictionary<int, ValueHolder>();

        /// <summary>
        /// Stamped by each ConnectData and by each refresh pass that runs. UpdateAllTopic skips its
        /// pass while less than 500 ms have passed since this time.
        /// </summary>
        private DateTime m_lastConnectData_dt = default;

        /// <summary>
        /// Handshake between WatchLoop and RefreshData: cleared just before UpdateNotify and set
        /// again once Excel has pulled the data, so the loop neither refreshes nor notifies while a
        /// notification is unanswered. It starts true so the first pass can notify.
        /// </summary>
        private bool g_bRefreshed = true;

        private CancellationTokenSource cancelTokenSource;

        private Task task;

        private IRTDUpdateEvent callback;

        /// <summary>
        /// Counts the stored topics for rtdcellcnt cells; that count includes the rtdcellcnt topic
        /// itself, because the topic is stored before its first value is resolved.
        /// </summary>
        public long GetTopicMapCnt()
        {
            return this.TopicMap.Count();
        }

        /// <summary>
        /// Finds a code's primary exchange. A 4-character code is looked up under the markets "T",
        /// "M", "F", "S" and "O" in that order, stopping at the first non-empty answer. A
        /// 3-character code, any other length, or five empty answers all yield "".
        /// </summary>
        private string GetPriMarket( string aCode )
        {
            string strMarket = "";

            switch (aCode.Length)
            {
                case 3:
                    break;
                case 4:
                    {
                        var primaryExchange = exObj.GetParamStockMasterInfo(aCode, "T", "primaryexchange");

                        if (primaryExchange.ToString() == "")
                        {
                            primaryExchange = exObj.GetParamStockMasterInfo(aCode, "M", "primaryexchange");
                        }
                        if (primaryExchange.ToString() == "")
                        {
                            primaryExchange = exObj.GetParamStockMasterInfo(aCode, "F", "primaryexchange");
                        }
                        if (primaryExchange.ToString() == "")
                        {
                            primaryExchange = exObj.GetParamStockMasterInfo(aCode, "S", "primaryexchange");
                        }
                        if (primaryExchange.ToString() == "")
                        {
                            primaryExchange = exObj.GetParamStockMasterInfo(aCode, "O", "primaryexchange");
                        }

                        strMarket = primaryExchange.ToString();
                    }
                    break;
            }

            return strMarket;
        }

        /// <summary>
        /// Element 0 of strings, lower-cased, picks the function. The commands option,
        /// token_reflash, ver and primarket answer at once and are never stored, so they never
        /// refresh. Every other function builds a resolver, stores it under topicId and returns its
        /// first value. Any exception, including a missing argument index, is caught, and its text
        /// becomes the cell value.
        /// </summary>
        public object ConnectData(int topicId, [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] ref Array strings, ref bool newValues)
        {

            try
            {
                // Rejects the cell before any side effect such as AddRTRecvStock. Example: with
                // m_opt_rtcellmaxcnt 100 and 100 stored topics, the cell shows the error text and
                // is not added.
                lock (lockObject)
                {
                    // 上限に達したらDisconnectDataが呼ばれたタイミングで動作再開する
                    if (Option.m_opt_rtcellmaxcnt <= TopicMap.Count)
                    {
                        newValues = true;
                        return "エラー(セル登録数限界突破)";
                    }
                }

                // 事前処理
                m_lastConnectData_dt = DateTime.Now;

                // Only the function name is lower-cased; the code and market arguments keep their
                // case. Names such as "stop高" still match, because ToLower leaves those characters
                // unchanged.
                string fname = strings.GetValue(0).ToString().ToLower();

                Func<object> resolver;
                bool isOptBitmap = true;
                int cnt = 0;

                switch (fname)
                {
                    // The second argument goes to SetOption as a string and the third as the raw
                    // object.
                    case "option":
                        {
                            var arg1 = strings.GetValue(1).ToString();
                            var arg2 = strings.GetValue(2);
                            Option.SetOption(arg1, arg2);
                            return "";
                        }

                    case "token_reflash":
                        ACGAccessToken.Get(true, "account wallet order");
                        return "";

                    case "ver":
                        return DLL_VERSION;

                    // The market is computed only once, so a later change in master data does not
                    // reach this cell.
                    case "primarket":
                        var code = strings.GetValue(1).ToString();
                        return GetPriMarket(code);

                    // From here on, each case only builds a resolver, which is evaluated again on
                    // every refresh pass.
                    case "rtdcellcnt":
                        resolver = () => GetTopicMapCnt();
                        break;

                    case "serverstatus":
                        resolver = () => RestApiClient.GetStatusCode_GetBussinessDay();
                        break;

                    case "pushrecvcnt":
                        resolver = () => PushClient.GetRecvCnt();
                        break;

                    case "callrestapicnt":
                        resolver = () => RestApiClient.GetCallApiCnt();
                        break;

                    case "now":
                        resolver = () => DateTime.Now.ToString();
                        break;

                    // Argument 1 names the field and argument 2 is the index code. "symbolname"
                    // reads the index master, and any other field reads the real-time index
                    // values.
                    case "idx":
                        {
                            var indexname = strings.GetValue(1).ToString();
                            var indexcode = strings.GetValue(2).ToString();

                            if (indexname == "symbolname")
                            {
                                resolver = () => { return exObj.GetParamIndexMasterInfo(indexcode, indexname); };

                            }
                            else
                            {
                                resolver = () => { return exObj.GetIndexRTRecvIndex(indexcode, indexname); ; };
                            }
                        }

                        break;
                    case "state_pq":
                        resolver = () => exObj.GetRecvStatus();
                        break;
                    case "state_pi":
                        resolver = () => exObj.GetRecvStatusIndex();
                        break;
                    case "smupdate":
                        resolver = () => exObj.GetStockMasterInfoUpdateDT();
                        break;

                    // If the market argument is empty, GetPriMarket supplies one, which is "" for
                    // 3-character codes. A 4-character code reads the stock master, with the
                    // lower-cased function name as the field. A 3-character code reads the index
                    // master and ignores the market. Any other length returns the unsupported
                    // error without storing a topic.
                    case "ticksizegroup":
                    case "tradeunit":
                    case "limitdown":
                    case "symbolname":
                    case "division":
                    case "symbolshortname":
                    case "primaryexchange":
                    case "systemmarginbuy":
                    case "generalmarginbuy":
                    case "systemmarginsell":
                    case "generalmarginsell":
                    case "stop高":
                    case "stop安":
                    case "limitup":
                        {
                            var arg1 = strings.GetValue(1).ToString();
                            var arg2 = strings.GetValue(2).ToString();

                            if( arg2 == "" )
                            {
                                arg2 = GetPriMarket( arg1 );
                            }

                            if (arg1.Length == 4)
                            {
                                // 銘柄
                                resolver = () => { return exObj.GetParamStockMasterInfo(arg1, arg2, fname); };
                            }
                            else if (arg1.Length == 3)
                            {

                                resolver = () => { return exObj.GetParamIndexMasterInfo(arg1, fname); };
                            }
                            else
                            {
                                return "エラー(非対応)";
                            }
                        }

                        break;

                    // Any other name is treated as a real-time field and needs 3 or 4 elements.
                    // Example: ("f", "1234", "T") has 3 elements and a 4-character code, so it
                    // resolves GetIndexRTRecvStock("1234", "T", "f").
                    default:
                        cnt = strings.GetLength(0);

                        if (cnt == 3 || cnt == 4)
                        {
                            var arg1 = strings.GetValue(1).ToString();
                            var arg2 = strings.GetValue(2).ToString();

                            // Called with arg1 before the length check, whatever the code length.
                            exObj.AddRTRecvStock(arg1);

                            if (arg1.Length == 4)
                            {
                                resolver = () => exObj.GetIndexRTRecvStock(arg1, arg2, fname);
                            }
                            else if (arg1.Length == 3)
                            {
                                resolver = () => exObj.GetIndexRTRecvIndex(arg1, fname);
                            }
                            else
                            {
                                return "エラー(非対応)";
                            }
                        }
                        else
                        {
                            return "エラー(非対応)";
                        }
                        break;
                }

                var valueHolder = new ValueHolder(resolver);

                // The check is repeated under the same lock as the insert, because the lock was
                // released while the resolver was built. This keeps the tested count and the
                // insert consistent.
                lock (lockObject)
                {
                    if (Option.m_opt_rtcellmaxcnt <= TopicMap.Count)
                    {
                        newValues = true;
                        return "エラー(セル登録数限界突破)";
                    }

                    // Dictに追加
                    this.TopicMap[topicId] = valueHolder;
                }

                // Resolves at once so Excel gets a value now, then clears Modified so the next
                // RefreshData does not send the same value again.
                if (isOptBitmap)
                {
                    newValues = true;
                    valueHolder.Refresh();
                    valueHolder.Modified = false;

                    return valueHolder.Current;
                }

                // オプション系は更新不要
                newValues = false;

                return 0;

            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
        }

        /// <summary>
        /// Removing an id that was never stored, such as a command topic or a rejected cell, is
        /// harmless, because Dictionary.Remove just returns false. Freeing a slot lets the capacity
        /// check pass again.
        /// </summary>
        public void DisconnectData(int topicId)
        {
            lock (lockObject)
            {
                this.TopicMap.Remove(topicId);
            }
        }

        /// <summary>
        /// Always returns 1, so Excel treats the server as alive.
        /// </summary>
        public int Heartbeat()
        {
            PrintMethodInfo();
            return 1;
        }

        /// <summary>
        /// Snapshots the flagged entries under the lock and returns them as a 2-by-n array.
        /// Example: if topics 5 and 9 changed, values[0,0]=5 and values[0,1]=9, their current
        /// values sit in row 1, and topicCount becomes 2. With nothing flagged, it returns a 2-by-0
        /// array and a count of 0.
        /// </summary>
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)]
        public Array RefreshData(ref int topicCount)
        {
            PrintMethodInfo();
            List<KeyValuePair<int, ValueHolder>> modified;

            lock (lockObject)
            {
                modified = this.TopicMap.Where(entry => entry.Value.Modified).ToList();
            }

            var resultCount = modified.Count;
            var values = new object[2, resultCount];
            var index = 0;

            foreach (var kv in modified)
            {
                var topicId = kv.Key;
                var resolved = kv.Value.Current;

                values[0, index] = topicId;
                values[1, index] = resolved;

                kv.Value.Modified = false;
                index++;
            }

            topicCount = resultCount;
            // Re-arms WatchLoop; until this runs, the loop skips both refreshing and UpdateNotify.
            g_bRefreshed = true;

            return values;
        }

        /// <summary>
        /// Starts a watcher only when none exists or the previous one has completed (as after a
        /// failed UpdateNotify), and only when Excel passes a callback. Returns 1 when it starts
        /// one. Returns 0 when a watcher is still running, when the callback is null, or when an
        /// exception is thrown, which is swallowed.
        /// </summary>
        public int ServerStart(IRTDUpdateEvent CallbackObject)
        {
            try
            {
                PrintMethodInfo();

                if (task == null || task.IsCompleted)
                {
                    if (CallbackObject != null)
                    {
                        callback = CallbackObject;
                        // Init runs before the task starts, so the first refresh pass sees an
                        // initialised instance.
                        exObj.Init();

                        cancelTokenSource = new CancellationTokenSource();
                        // LongRunning asks the scheduler for a dedicated thread instead of holding
                        // a pool thread for the life of the loop.
                        task = new Task(
                            WatchLoop,
                            cancelTokenSource.Token,
                            TaskCreationOptions.LongRunning);
                        task.Start();

                        return 1;
                    }
                }
            }
            catch (Exception) { }
            return 0;
        }

        /// <summary>
        /// Waits on the token's wait handle, so cancellation wakes the loop at once rather than
        /// after the full cycle. Option.m_opt_dataupdcycle_ms is read on every cycle, so a change
        /// takes effect on the next wait.
        /// </summary>
        private void WatchLoop()
        {
            while (!cancelTokenSource.IsCancellationRequested)
            {
                var isCancelled = cancelTokenSource.Token.WaitHandle.WaitOne(Option.m_opt_dataupdcycle_ms);

                // WaitOne returns true on cancellation; continue re-tests the while condition,
                // which then ends the loop.
                if (isCancelled)
                {
                    continue;
                }

                if (g_bRefreshed)
                {
                    if (UpdateAllTopic() > 0)
                    {
                        try
                        {
                            // Cleared before UpdateNotify rather than after it. Otherwise a
                            // RefreshData finishing in between would have its true overwritten,
                            // and the loop would never notify again.
                            g_bRefreshed = false;
                            PrintMethodInfo("UpdateNotify");
                            callback?.UpdateNotify();
                        }
                        catch (Exception)
                        {
                            // A failing callback cancels the token and ends the task, which lets a
                            // later ServerStart start a new one.
                            cancelTokenSource.Cancel();
                            return;
                        }
                    }
                }
            }
        }

        // 最後に呼ばれたのが500ms以上前なら値をDictに保持/値に変動あればModifiedフラグを立てる
        private int UpdateAllTopic()
        {
            // ConnectData also writes m_lastConnectData_dt, so each new cell postpones the pass.
            // Example: with a 200 ms cycle and a ConnectData at t=0, the wakes at 200 and 400 ms
            // return 0 and the one at 600 ms refreshes.
            TimeSpan ts = DateTime.Now - m_lastConnectData_dt;

            if (ts.TotalMilliseconds < 500)
            {
                return 0;
            }

            // Restamping keeps refresh passes at least 500 ms apart, even when the cycle is
            // shorter.
            m_lastConnectData_dt = DateTime.Now;

            // 更新があったか
            int ret = 0;

            Dictionary<int, ValueHolder> dicHolder;

            lock (lockObject)
            {
                // The resolvers run on a copy taken under the lock, so slow resolvers do not block
                // ConnectData or DisconnectData, and enumeration cannot collide with inserts or
                // removals.
                dicHolder = new Dictionary<int, ValueHolder>(TopicMap);
            }
            foreach (var value in dicHolder.Values)
            {
                value.Refresh();
                // Any non-zero total makes WatchLoop notify Excel.
                ret += value.Modified ? 1 : 0;
            }
            return ret;
        }

        /// <summary>
        /// Quits the shared instance first, then stops the loop. The finalizer calls Dispose again,
        /// but by then both fields are null, so that call does nothing.
        /// </summary>
        public void ServerTerminate()
        {
            exObj.Quit();

            PrintMethodInfo();
            Dispose();
        }

        public kabucomRTDServer()
        {
            this.PrintMethodInfo();
        }
        ~kabucomRTDServer()
        {
            PrintMethodInfo();
            Dispose();
        }

        /// <summary>
        /// Cancels the loop and waits up to 15 s (15 * 1000 ms) for it to finish. The fields are
        /// nulled whether or not the task ended in time.
        /// </summary>
        private void Dispose()
        {
            if (cancelTokenSource != null)
            {
                cancelTokenSource.Cancel();
            }
            if (task != null)
            {
                task.Wait(15 * 1000);
            }

            cancelTokenSource = null;
            task = null;
        }

        /// <summary>
        /// CallerMemberName fills member with the caller's name; the body is empty, so these calls
        /// have no effect.
        /// </summary>
        private void PrintMethodInfo([CallerMemberName] string member = "")
        {

        }

        /// <summary>
        /// Holds one topic's resolver, its latest value and a change flag. Refresh only ever sets
        /// Modified; ConnectData and RefreshData clear it.
        /// </summary>
        private class ValueHolder
        {
            private Func<object> resolver;

            public object Current { get; set; }

            public bool Modified { get; set; }

            internal ValueHolder(Func<object> resolver)
            {
                this.resolver = resolver;
            }

            public void Refresh()
            {
                object newValue = null;
                try
                {
                    newValue = this.resolver();
                }
                catch (Exception)
                {
                    // An exception from the resolver is stored as an ErrorWrapper with this fixed
                    // code, which COM passes to Excel as an error value instead of a normal value.
                    newValue = new ErrorWrapper(-2146826246);
                }

                // Object.Equals accepts null on either side and compares boxed values with their
                // own Equals. So two boxed longs of 5 are equal, but a long 5 and an int 5 are
                // not.
                if (!Object.Equals(newValue, this.Current))
                {
                    this.Modified = true;
                }
                this.Current = newValue;
            }
        }
    }


}
