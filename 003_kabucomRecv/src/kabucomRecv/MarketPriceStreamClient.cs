/*
 * Streams real-time quote elements for stocks, futures or indexes over a TLS gRPC call, folds each
 * element into a cached record per symbol and exchange, and writes that record through
 * MarketDataRepository. init must run before construction, because the constructor already looks
 * up business days with the credentials init stores. HandleResponse feeds ProcessMarketData, while
 * QueueInitialRestUpdate fills still-missing values from batched REST requests into the same cache
 * under a per-instance lock. All instances share market-time flags, a business-day cache and a
 * ten-second health-check timer, which disposes them when trading-hours data stops for sixty
 * seconds. Failures mostly set the static is_restart flag, and Dispose ends the process.
 */
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;
using System.IO.Compression;
using System.Collections.Concurrent;
using System.Net.Http.Json;
using System.Text.Json;
using KabucomApi;

namespace kabucomRecv;

// =============================================================================
// 市場価格ストリームクライアントクラス
// =============================================================================
//
// 【このクラスについて】
// カブコム（kabu.com）のgRPC市場ストリーミングAPI（QuotesDistributionService）と
// 通信し、株式・先物・指数のリアルタイム価格配信データを受信してデータベースに保存します。

// ----------------------------------------------------------------------------
// 市場価格ストリームクライアント本体クラス
// ----------------------------------------------------------------------------

/// <summary>
/// 市場価格ストリーミングAPIクライアント（QuotesDistributionServiceとの通信）
/// </summary>
public class MarketPriceStreamClient : IDisposable, IMarketDataHandler
{
    /// <summary>
    /// Public restart signal for the host. Stream failures, disconnect notices, health-check
    /// timeouts, token expiry and processing errors set it to true, and only init sets it back to
    /// false. Nothing in this class reads it to act on it.
    /// </summary>
    public static bool is_restart = false;

    /// <summary>
    /// _globalLock guards construction, Dispose, the instance list and count, and the health
    /// check's scan of instances. _checkLock is taken only with TryEnter by the health check, so
    /// overlapping timer callbacks skip rather than queue.
    /// </summary>
    private static readonly object _globalLock = new();
    private static readonly object _checkLock = new();
    private static volatile bool _globalError = false;
    private static volatile bool _shutdownInProgress = false;
    private static volatile bool _exceptionPropagated = false;
    /// <summary>
    /// True while a health-check callback runs. During that window the constructor throws,
    /// ProcessMarketData drops elements and Dispose returns without doing anything.
    /// </summary>
    private static volatile bool _checkInProgress = false;
    /// <summary>
    /// Root token. Each instance links _localCancellation to it, and the REST worker token is
    /// linked to _localCancellation, so cancelling this source reaches every instance's REST
    /// worker.
    /// </summary>
    private static readonly CancellationTokenSource _globalCancellation = new();
    /// <summary>
    /// The first instance creates the shared timer. It is torn down when the instance count returns
    /// to zero or on a timeout. _instances holds weak references, and the health check prunes those
    /// whose target is gone.
    /// </summary>
    private static Timer? _globalHealthCheckTimer;
    private static volatile int _instanceCount = 0;
    private static readonly List<WeakReference<MarketPriceStreamClient>> _instances = [];
    /// <summary>
    /// These three flags are recomputed together by the constructor and by each health check, and
    /// GlobalCheckConnection suppresses timeouts while any of them is set. _isTodayHoliday must be
    /// refreshed before IsMarketOpenTime runs, because that method reads it.
    /// </summary>
    private static bool _isInLunchBreak = false;    // 昼休み時間中かどうか
    private static bool _isAfterHours = false;      // 取引時間外かどうか
    private static bool _isTodayHoliday = false;    // 今日が休場日かどうか
    private static DateTime _lastHolidayCheckDate = DateTime.MinValue;  // 最後に休場日チェックを行った日付
    private static DateTime _nextMarketOpenTime = DateTime.MinValue;    // 次の取引開始時刻
    private static DateTime _lastDataReceiveTime = DateTime.MinValue;   // 最後にデータを受信した時刻
    
    /// <summary>
    /// Credentials set by init and read by every KabucomRestApi created here, including the
    /// business-day lookup. _businessDays caches that lookup for all instances and stays empty
    /// until a fetch succeeds.
    /// </summary>
    private static string _access_token = "";
    private static string _api_key = "";
    private static List<KabucomRestApi.BusinessDay> _businessDays = [];
    /// <summary>
    /// Per-instance stop flags. Once either is set, HandleResponse and ProcessMarketData drop data
    /// and the health check skips the instance.
    /// </summary>
    private volatile bool _hasError = false;
    private bool _isDisposing = false;
    /// <summary>
    /// Created stopped in the constructor and armed by StartStreamingWithSymbols. It stays null
    /// when the constructor runs after a global error, so every use goes through a null check.
    /// </summary>
    private readonly Timer _tokenRefreshTimer;
    
    
    /// <summary>
    /// Linked to _globalCancellation. StopAllOperationsAsync cancels it, which also cancels the
    /// REST worker token derived from it. The stream's own _cancellationTokenSource is not linked
    /// to it.
    /// </summary>
    private CancellationTokenSource _localCancellation;

    /// <summary>
    /// Static event that each constructed instance subscribes to. Its handler marks that instance
    /// failed and runs StopAllOperationsAsync on the thread pool.
    /// </summary>
    public static event EventHandler<string> GlobalErrorOccurred;

    /// <summary>
    /// The token constant sets both how long before expiry the token timer first fires and its
    /// repeat period. The market-hour constants below are local clock times that IsMarketOpenTime
    /// and IsLunchBreakTime compare against DateTime.Now.
    /// </summary>
    private const int TOKEN_REFRESH_BUFFER_MINUTES = 5;   // トークンのリフレッシュバッファ時間（分）
    private const int SEMAPHORE_TIMEOUT_SECONDS = 30;     // 接続チェックのタイムアウト時間（秒）
    private const int TIMEOUT_SECONDS = 60;              // データ受信のタイムアウト時間（秒）
    private const int MARKET_OPEN_HOUR = 8;               // 取引開始時刻（時）
    private const int MARKET_OPEN_MINUTE = 55;            // 取引開始時刻（分）
    private const int MARKET_CLOSE_HOUR = 15;             // 取引終了時刻（時）
    private const int MARKET_CLOSE_MINUTE = 35;           // 取引終了時刻（分）
    private const int MARKET_BREAK_START_HOUR = 11;       // 昼休み開始時刻（時）
    private const int MARKET_BREAK_START_MINUTE = 35;     // 昼休み開始時刻（分）
    private const int MARKET_BREAK_END_HOUR = 12;         // 昼休み終了時刻（時）
    private const int MARKET_BREAK_END_MINUTE = 25;       // 昼休み終了時刻（分）

    /// <summary>
    /// 認証情報の初期化
    /// </summary>
    /// <param name="access_token">アクセストークン</param>
    /// <param name="api_key">APIキー</param>
    /// <returns>なし</returns>
    public static void init(string access_token, string api_key)
    {
        // Resets every static flag and the instance registry, then stores the credentials. Call it
        // before constructing any client, because the constructor's business-day lookup uses these
        // credentials. _businessDays is not cleared here, so a list loaded earlier is kept.
        is_restart = false;
        _globalError = false;
        _shutdownInProgress = false;
        _exceptionPropagated = false;
        _checkInProgress = false;
        _globalCancellation.TryReset();
        _instanceCount = 0;
        _instances.Clear();
        _access_token = access_token;
        _api_key = api_key;
    }
    /// <summary>
    /// The REST seeding worker sends at most 25 tickets per request and pauses 100 ms between
    /// requests. For example, 60 queued tickets become batches of 25, 25 and 10, with two pauses.
    /// </summary>
    private const int REST_BATCH_SIZE = 25;
    private const int REST_BATCH_DELAY_MS = 100;

    private readonly Channel _channel;
    private readonly QuotesDistributionService.QuotesDistributionServiceClient _client;
    private readonly MarketDataRepository _repository;
    private readonly string _host;
    private readonly int _port;
    private readonly string _sslCertificatePath;
    private readonly ElementSymbolTypeEnum _symbolType;
    /// <summary>
    /// Holds the accumulated record per "{symbol}_{exchange enum name}" key. ProcessMarketData and
    /// ApplyRestSeed read and write it only under lock(this). _initialRestQueue is concurrent
    /// because callers enqueue while the worker dequeues.
    /// </summary>
    private readonly Dictionary<string, MarketData> _marketDataCache = [];
    private readonly ConcurrentQueue<string> _initialRestQueue = new();
    private readonly object _initialRestLock = new();
    private string _currentToken = "";
    /// <summary>
    /// Full element subscription. It is used for tokens without '@' in StartStreamingAsync and for
    /// null or empty element lists in StartStreamingWithSymbols.
    /// </summary>
    private static readonly List<ElementIdEnum> AllElementIds =
    [
        ElementIdEnum.Price,
        ElementIdEnum.PriceTime,
        ElementIdEnum.Close,
        ElementIdEnum.CloseTime,
        ElementIdEnum.Change,
        ElementIdEnum.PercentChange,
        ElementIdEnum.Open,
        ElementIdEnum.OpenTime,
        ElementIdEnum.High,
        ElementIdEnum.HighTime,
        ElementIdEnum.Low,
        ElementIdEnum.LowTime,
        ElementIdEnum.DayVolume,
        ElementIdEnum.DayVolumeTime,
        ElementIdEnum.Vwap,
        ElementIdEnum.ExecutionVolume,
        ElementIdEnum.Turnover,
        ElementIdEnum.TradeUnit,
        ElementIdEnum.MarketCap,
        ElementIdEnum.EarningsPerShare,
        ElementIdEnum.Cper,
        ElementIdEnum.Per,
        ElementIdEnum.Pbr,
        ElementIdEnum.YearHighPrice,
        ElementIdEnum.YearLowPrice,
        ElementIdEnum.AskSize,
        ElementIdEnum.Ask,
        ElementIdEnum.AskTime,
        ElementIdEnum.AskQuoteFlag,
        ElementIdEnum.AskMarketSize,
        ElementIdEnum.AskSize1,
        ElementIdEnum.AskSize2,
        ElementIdEnum.AskSize3,
        ElementIdEnum.AskSize4,
        ElementIdEnum.AskSize5,
        ElementIdEnum.AskSize6,
        ElementIdEnum.AskSize7,
        ElementIdEnum.AskSize8,
        ElementIdEnum.AskSize9,
        ElementIdEnum.AskSize10,
        ElementIdEnum.Ask1,
        ElementIdEnum.Ask2,
        ElementIdEnum.Ask3,
        ElementIdEnum.Ask4,
        ElementIdEnum.Ask5,
        ElementIdEnum.Ask6,
        ElementIdEnum.Ask7,
        ElementIdEnum.Ask8,
        ElementIdEnum.Ask9,
        ElementIdEnum.Ask10,
        ElementIdEnum.BidSize,
        ElementIdEnum.Bid,
        ElementIdEnum.BidTime,
        ElementIdEnum.BidQuoteFlag,
        ElementIdEnum.BidMarketSize,
        ElementIdEnum.BidSize1,
        ElementIdEnum.BidSize2,
        ElementIdEnum.BidSize3,
        ElementIdEnum.BidSize4,
        ElementIdEnum.BidSize5,
        ElementIdEnum.BidSize6,
        ElementIdEnum.BidSize7,
        ElementIdEnum.BidSize8,
        ElementIdEnum.BidSize9,
        ElementIdEnum.BidSize10,
        ElementIdEnum.Bid1,
        ElementIdEnum.Bid2,
        ElementIdEnum.Bid3,
        ElementIdEnum.Bid4,
        ElementIdEnum.Bid5,
        ElementIdEnum.Bid6,
        ElementIdEnum.Bid7,
        ElementIdEnum.Bid8,
        ElementIdEnum.Bid9,
        ElementIdEnum.Bid10
    ];
    /// <summary>
    /// _cancellationTokenSource and _streamTask belong to one streaming session: a non-null
    /// _streamTask makes StartStreamingWithSymbols throw, and StopStreamingAsync clears both.
    /// _lastMessageTime is refreshed by the stream loop, HandleResponse and ProcessMarketData, and
    /// read by the health check.
    /// </summary>
    private CancellationTokenSource _cancellationTokenSource;
    private Task _streamTask;
    private DateTime _lastMessageTime = DateTime.Now;
    private DateTime _tokenExpirationTime;
    private IEnumerable<(string symbol, ExchangeEnum exchange, List<ElementIdEnum> elementIds)> _currentSymbols
        = Array.Empty<(string symbol, ExchangeEnum exchange, List<ElementIdEnum> elementIds)>();
    /// <summary>
    /// Token source and task of the REST seeding worker. StartInitialRestWorker starts a new task
    /// whenever none is running, and replaces the source when it is null or already cancelled.
    /// </summary>
    private CancellationTokenSource? _initialRestCancellation;
    private Task? _initialRestTask;

    /// <summary>
    /// 価格受信イベント
    /// </summary>
    public event EventHandler<QuotesElementData> OnPriceReceived;

    /// <summary>
    /// 切断イベント
    /// </summary>
    public event EventHandler<string> OnDisconnected;

    /// <summary>
    /// MarketPriceStreamClientのコンストラクタ
    /// </summary>
    /// <param name="dbPath">データベースファイルのパス</param>
    public MarketPriceStreamClient(string host, int port, string sslCertificatePath, string dbPath, ElementSymbolTypeEnum symbolType = ElementSymbolTypeEnum.Stock)
    {
        // Everything that touches shared static state runs under _globalLock. This keeps the
        // instance count, the registry and the decision to start the timer consistent with
        // concurrent Dispose calls and health checks.
        lock (_globalLock)
        {
            if (_checkInProgress)
            {
                throw new InvalidOperationException("ヘルスチェック実行中は新しいインスタンスを作成できません");
            }

            // kabu APIサーバーのChannel（SslCredentialsでTLS認証）
            _host = host;
            _port = port;
            _sslCertificatePath = sslCertificatePath;
            _symbolType = symbolType;
            // The certificate file is read as text into SslCredentials. A missing file throws
            // here, before the instance is registered or counted.
            SslCredentials channelCredentials = new SslCredentials(File.ReadAllText(_sslCertificatePath));
            _channel       = new Channel(_host, _port, channelCredentials);
            _client        = new QuotesDistributionService.QuotesDistributionServiceClient(_channel);
            _repository    = new MarketDataRepository(dbPath, 1000);
            _lastMessageTime = DateTime.Now;
            DateTime now   = DateTime.Now;
            // Holiday status is computed first, because IsMarketOpenTime reads _isTodayHoliday.
            // While _businessDays is still empty, IsBusinessDay blocks this constructor on a REST
            // call. The flags are static, so each new instance refreshes them for all instances.
            _isTodayHoliday = !IsBusinessDay(now);
            _isAfterHours   = !IsMarketOpenTime(now);
            _isInLunchBreak = IsLunchBreakTime(now);
            
            // 取引時間外の場合は次の取引開始時刻を設定
            if (_isAfterHours)
            {
                _nextMarketOpenTime = GetNextMarketOpenTime(now);
                Logger.Info($"初期化時: 取引時間外です。次の取引開始時刻: {_nextMarketOpenTime:yyyy/MM/dd HH:mm}");
            }
            
            if (_isInLunchBreak)
            {
                Logger.Info("初期化時: 昼休み時間帯です");
            }
            
            if (_isTodayHoliday)
            {
                Logger.Info("初期化時: 休場日です");
            }
            // Registers a weak reference for the health check. Only the instance that brings the
            // count to one starts the timer, which first fires 10 seconds from now and then every
            // 10 seconds. Later instances reuse that timer.
            _instances.Add(new WeakReference<MarketPriceStreamClient>(this));
            _instanceCount++;

            if (_instanceCount == 1 && _globalHealthCheckTimer == null)
            {
                _globalHealthCheckTimer = new Timer(GlobalCheckConnection, null, 10000, 10000);
                Logger.Info("グローバルヘルスチェックタイマーを開始しました");
            }
        }

        // Both sources are created outside the lock and linked in a chain, so cancelling the
        // global source reaches both.
        _localCancellation = CancellationTokenSource.CreateLinkedTokenSource(_globalCancellation.Token);
        _initialRestCancellation = CancellationTokenSource.CreateLinkedTokenSource(_localCancellation.Token);

        // The handler acts once per instance: _hasError guards against re-entry and also stops
        // data processing. The stop runs on the thread pool, so the code raising the event does
        // not wait up to 30 seconds for the stream to end.
        GlobalErrorOccurred += (sender, errorMessage) =>
        {
            if (!_hasError && !_isDisposing)
            {
                _hasError = true;
                Logger.Error($"他のクライアントでエラーが発生したため終了します: {errorMessage}", null);
                Task.Run(async () =>
                {
                    try
                    {
                        await StopAllOperationsAsync();
                    }
                    catch (Exception ex)
                    {
                        Logger.Error($"終了処理中にエラーが発生: {ex.Message}", null);
                    }
                });
            }
        };

        // Created stopped; StartStreamingWithSymbols sets its due time. If a global error is
        // already recorded, no timer is created and the readonly field stays null.
        if (!_globalError && !_shutdownInProgress)
        {
            _tokenRefreshTimer = new Timer(CheckTokenExpiration, null, Timeout.Infinite, Timeout.Infinite);
        }
    }

    /// <summary>
    /// Timer callback run every 10 seconds on a thread-pool thread. It refreshes the shared
    /// market-time flags, logs their transitions and prunes dead instance references. When any live
    /// instance has been silent for at least TIMEOUT_SECONDS during trading time, it stops the
    /// timer, disposes the instances on the thread pool and sets is_restart.
    /// </summary>
    private static void GlobalCheckConnection(object state)
    {
        // TryEnter does not wait. A tick that arrives while the previous one still runs, for
        // example one blocked on the first business-day request, logs and returns instead of
        // piling up behind it.
        if (!Monitor.TryEnter(_checkLock))
        {
            Logger.Info("前回のヘルスチェックが実行中のため、今回はスキップします");
            return;
        }

        try
        {
            // Once a global error or shutdown is recorded the check does nothing. The finally
            // block still clears _checkInProgress and releases _checkLock.
            if (_globalError || _shutdownInProgress)
            {
                return;
            }

            // Set for the whole check, so constructors, Dispose and ProcessMarketData back off
            // while instances are scanned. The finally block clears it on every exit from the try,
            // including the early returns.
            _checkInProgress = true;
            DateTime now = DateTime.Now;

            // The previous values are kept only to log transitions, such as the first tick after
            // 11:35 logging the start of lunch.
            bool prevAfterHours = _isAfterHours;
            bool prevLunchTime = _isInLunchBreak;
            bool prevHoliday = _isTodayHoliday;

            // 改めて時間をチェック
            _isTodayHoliday = !IsBusinessDay(now);

            // Runs after the holiday refresh because it reads _isTodayHoliday. The holiday call
            // reaches the REST API only while _businessDays is empty; after that it is a list
            // search.
            _isAfterHours = !IsMarketOpenTime(now);
            _isInLunchBreak = IsLunchBreakTime(now);
            
            // 取引時間外になった場合に次の取引開始時刻を更新
            if (prevAfterHours != _isAfterHours)
            {
                // _nextMarketOpenTime is recomputed only on the transition into after-hours, and
                // its value is used in log output.
                if (_isAfterHours)
                {
                    _nextMarketOpenTime = GetNextMarketOpenTime(now);
                    Logger.Info($"取引時間外です。次の取引開始時刻: {_nextMarketOpenTime:yyyy/MM/dd HH:mm}");
                }
                else
                {
                    Logger.Info("取引時間になりました。");
                }
            }
            
            if (prevLunchTime != _isInLunchBreak)
            {
                if (_isInLunchBreak)
                {
                    Logger.Info("昼休み時間帯です");
                }
                else
                {
                    Logger.Info("昼休み時間が終わりました");
                }
            }

            
            if (prevHoliday != _isTodayHoliday)
            {
                if (_isTodayHoliday)
                {
                    Logger.Info("休場日です");
                }
                else
                {
                    Logger.Info("休場日が終わりました");
                }
            }

            // The scan runs under _globalLock, so instances cannot register or dispose in the
            // middle of it. The registry is copied with ToList because dead references are removed
            // from it while iterating.
            lock (_globalLock)
            {
                List<MarketPriceStreamClient> aliveInstances = [];
                foreach (WeakReference<MarketPriceStreamClient> weakRef in _instances.ToList())
                {
                    if (weakRef.TryGetTarget(out var instance))
                    {
                        aliveInstances.Add(instance);
                    }
                    else
                    {
                        _instances.Remove(weakRef);
                    }
                }

                // With no live instance the check returns early, but the timer keeps running and
                // tries again on the next tick.
                if (aliveInstances.Count == 0)
                {
                    Logger.Info("アクティブなインスタンスが存在しないため、ヘルスチェックをスキップします");
                    return;
                }

                string? timeoutReason = null;
                foreach (var instance in aliveInstances)
                {
                    // lock(instance) is the same lock that ProcessMarketData and ApplyRestSeed
                    // take with lock(this). The timestamp read here is therefore not interleaved
                    // with a running update.
                    lock (instance)
                    {
                        if (instance._hasError || instance._isDisposing)
                            continue;

                        // Example: a last message at 10:00:00 and a tick at 10:01:05 give 65
                        // seconds, which is at or above 60. On a business day outside lunch this
                        // records the reason and stops scanning. The same gap at 12:00 reaches
                        // only the console branch, and prints only once the gap is five minutes or
                        // more.
                        var timeSinceLastMessage = now - instance._lastMessageTime;
                        if (timeSinceLastMessage.TotalSeconds >= TIMEOUT_SECONDS)
                        {
                            if (!_isInLunchBreak && !_isAfterHours && !_isTodayHoliday)
                            {
                                timeoutReason = $"データ受信タイムアウト（{timeSinceLastMessage.TotalSeconds:F1}秒）";
                                Logger.Error(timeoutReason, null);
                                break;
                            }
                            else
                            {
                                // 取引時間外や休場日ではデータが来なくても再起動しないが、情報はログに出す
                                if (timeSinceLastMessage.TotalMinutes >= 5) // 5分以上受信していない場合は情報ログ
                                {
                                    Console.WriteLine($"取引時間外ではありますが、データが{timeSinceLastMessage.TotalMinutes:F1}分間受信できていません");
                                }
                            }
                        }
                    }
                }
            
                // On timeout the shared timer is stopped and disposed first, so no further tick
                // starts. Each Dispose is queued to the thread pool and must wait for _globalLock,
                // which this thread still holds. is_restart tells the host to restart.
                if (timeoutReason != null)
                {
                    _globalHealthCheckTimer?.Change(Timeout.Infinite, Timeout.Infinite);
                    _globalHealthCheckTimer?.Dispose();
                    _globalHealthCheckTimer = null;
                    
                    foreach (var instance in aliveInstances)
                    {
                        if (!instance._isDisposing)
                        {
                            Task.Run(() =>
                            {
                                try
                                {
                                    instance.Dispose();
                                }
                                catch (Exception ex)
                                {
                                    Logger.Error($"インスタンス終了処理中にエラーが発生: {ex.Message}", null);
                                }
                            });
                        }
                    }
                    
                    // アプリケーション再起動が必要であることを示す
                    is_restart = true;
                    return;
                }
            }
        }
        catch (Exception ex)
        {
            // Any exception inside the check is logged and turned into a restart request instead
            // of escaping the timer callback.
            Logger.Error($"グローバルヘルスチェックでエラーが発生: {ex.Message}", null);
            new ApplicationRestartRequiredException($"予期せぬエラーが発生: {ex.Message}");
            // アプリケーション再起動が必要であることを示す
            is_restart = true;
            return;
        }
        finally
        {
            // Runs only when TryEnter succeeded, so the monitor is released exactly once per
            // entered check.
            _checkInProgress = false;
            Monitor.Exit(_checkLock);
        }
    }

    private static bool NotifyGlobalError(string errorMessage, Exception exception = null)
    {
        lock (_globalLock)
        {
            if (!_globalError && !_shutdownInProgress)
            {
                _globalError = true;
                _shutdownInProgress = true;
                
                if (exception != null && !_exceptionPropagated)
                {
                    _exceptionPropagated = true;
                    _globalCancellation.Cancel();
                    GlobalErrorOccurred?.Invoke(null, errorMessage);
                    return true;
                }
                
                _globalCancellation.Cancel();
                GlobalErrorOccurred?.Invoke(null, errorMessage);
            }
            return false;
        }
    }

    private static void CleanupDeadInstances()
    {
        lock (_globalLock)
        {
            _instances.RemoveAll(weakRef => !weakRef.TryGetTarget(out _));
        }
    }

    /// <summary>
    /// Entry point for one quote element. It resolves the base symbol, finds or creates the cached
    /// record for that symbol and exchange, applies the parsed value to the matching field, and
    /// writes the whole record through the repository. HandleResponse calls it directly for every
    /// element; main price elements arrive again through the price handler.
    /// </summary>
    public void ProcessMarketData(QuotesElementData data)
    {
        // Serializes this method with ApplyRestSeed and with the health check's read of
        // _lastMessageTime. Elements arriving after an error, during disposal or while a health
        // check runs are dropped, not queued.
        lock (this)
        {
            if (_hasError || _isDisposing || _checkInProgress)
            {
                return;
            }

            _lastMessageTime = DateTime.Now;
            
            try
            {
                string baseSymbol = data.Symbol;

                // 先物の銘柄変換: データの銘柄から直接証券種別を判定
                if (data.ElementSymbolType == ElementSymbolTypeEnum.Future)
                {
                    // Futures resolve in two steps. The symbol maps to a security type from the
                    // table filled by InitializeFutureSymbols, and that type maps to the Id in
                    // FUTURE_SYMBOL_MAPPING. A future that fails either step is logged and returns
                    // before any cache entry is created.
                    if (Constants.TryGetFutureSecurityType(data.Symbol, out string securityType) && 
                        securityType != null &&
                        Constants.FUTURE_SYMBOL_MAPPING.TryGetValue(securityType, out var mapping))
                    {
                        baseSymbol = mapping.Id;
                    }
                    else
                    {
                        // 未知の先物: ログ出力して処理しない
                        Logger.Info($"未知の先物: {data.Symbol}");
                        return;
                    }
                }
                // 指数の銘柄変換
                else if (data.ElementSymbolType == ElementSymbolTypeEnum.Index)
                {
                    // An index without a mapping keeps its streamed symbol, whereas an unknown
                    // future is dropped.
                    if (Constants.INDEX_MAPPING.TryGetValue(data.Symbol, out var mapping))
                    {
                        baseSymbol = mapping.Id;
                    }
                }

                // The key joins the base symbol and the exchange enum name, as in "1234_Tosho".
                // NormalizeExchangeCode produces the same enum names, so REST seeds land on the
                // same key.
                string key = $"{baseSymbol}_{data.Exchange}";
                if (!_marketDataCache.TryGetValue(key, out MarketData marketData))
                {
                    marketData = new MarketData
                    {
                        Symbol = baseSymbol,
                        Exchange = data.Exchange.ToString()
                    };
                    _marketDataCache[key] = marketData;
                }

                // A value that does not parse as decimal under the current culture leaves every
                // field untouched, yet the record still gets a new UpdateTime and is written.
                // Element IDs without a case below are treated the same way.
                if (decimal.TryParse(data.Value, out decimal value))
                {
                    switch (data.ElementId)
                    {
                        case ElementIdEnum.Price:
                            marketData.Price = value;
                            // Open, High and Low are derived from Price whenever explicit
                            // values have not arrived yet. For example, prices 100, 105 and 98
                            // give Open 100, High 105 and Low 98. A later Open, High or
                            // Low element overwrites these values outright.
                            if (!marketData.Open.HasValue) marketData.Open = value;
                            if (!marketData.High.HasValue || value > marketData.High) marketData.High = value;
                            if (!marketData.Low.HasValue || value < marketData.Low) marketData.Low = value;
                            break;

                        case ElementIdEnum.PriceTime:
                            marketData.PriceTime = value;
                            break;

                        case ElementIdEnum.Close:
                            marketData.Close = value;
                            break;

                        case ElementIdEnum.CloseTime:
                            marketData.CloseTime = value;
                            break;

                        case ElementIdEnum.Change:
                            marketData.Change = value;
                            break;

                        case ElementIdEnum.PercentChange:
                            marketData.PercentChange = value;
                            break;

                        case ElementIdEnum.Open:
                            marketData.Open = value;
                            break;

                        case ElementIdEnum.OpenTime:
                            marketData.OpenTime = value;
                            break;

                        case ElementIdEnum.High:
                            marketData.High = value;
                            break;

                        case ElementIdEnum.HighTime:
                            marketData.HighTime = value;
                            break;

                        case ElementIdEnum.Low:
                            marketData.Low = value;
                            break;

                        case ElementIdEnum.LowTime:
                            marketData.LowTime = value;
                            break;

                        case ElementIdEnum.DayVolume:
                            marketData.DayVolume = value;
                            break;

                        case ElementIdEnum.DayVolumeTime:
                            marketData.DayVolumeTime = value;
                            break;

                        case ElementIdEnum.Vwap:
                            marketData.Vwap = value;
                            break;

                        case ElementIdEnum.ExecutionVolume:
                            marketData.ExecutionVolume = value;
                            break;

                        case ElementIdEnum.Turnover:
                            marketData.Turnover = value;
                            break;

                        case ElementIdEnum.TradeUnit:
                            marketData.TradeUnit = value;
                            break;

                        case ElementIdEnum.MarketCap:
                            marketData.MarketCap = value;
                            break;

                        case ElementIdEnum.EarningsPerShare:
                            marketData.EarningsPerShare = value;
                            break;

                        case ElementIdEnum.Cper:
                            marketData.Cper = value;
                            break;

                        case ElementIdEnum.Per:
                            marketData.Per = value;
                            break;

                        case ElementIdEnum.Pbr:
                            marketData.Pbr = value;
                            break;

                        case ElementIdEnum.YearHighPrice:
                            marketData.YearHighPrice = value;
                            break;

                        case ElementIdEnum.YearLowPrice:
                            marketData.YearLowPrice = value;
                            break;

                        case ElementIdEnum.AskSize:
                            marketData.AskSize = value;
                            break;

                        case ElementIdEnum.Ask:
                            marketData.Ask = value;
                            break;

                        case ElementIdEnum.AskTime:
                            marketData.AskTime = value;
                            break;

                        case ElementIdEnum.AskQuoteFlag:
                            marketData.AskQuoteFlag = value;
                            break;

                        case ElementIdEnum.AskMarketSize:
                            marketData.AskMarketSize = value;
                            break;

                        case ElementIdEnum.AskSize1:
                            marketData.AskSize1 = value;
                            break;

                        case ElementIdEnum.AskSize2:
                            marketData.AskSize2 = value;
                            break;

                        case ElementIdEnum.AskSize3:
                            marketData.AskSize3 = value;
                            break;

                        case ElementIdEnum.AskSize4:
                            marketData.AskSize4 = value;
                            break;

                        case ElementIdEnum.AskSize5:
                            marketData.AskSize5 = value;
                            break;

                        case ElementIdEnum.AskSize6:
                            marketData.AskSize6 = value;
                            break;

                        case ElementIdEnum.AskSize7:
                            marketData.AskSize7 = value;
                            break;

                        case ElementIdEnum.AskSize8:
                            marketData.AskSize8 = value;
                            break;

                        case ElementIdEnum.AskSize9:
                            marketData.AskSize9 = value;
                            break;

                        case ElementIdEnum.AskSize10:
                            marketData.AskSize10 = value;
                            break;

                        case ElementIdEnum.Ask1:
                            marketData.Ask1 = value;
                            break;

                        case ElementIdEnum.Ask2:
                            marketData.Ask2 = value;
                            break;

                        case ElementIdEnum.Ask3:
                            marketData.Ask3 = value;
                            break;

                        case ElementIdEnum.Ask4:
                            marketData.Ask4 = value;
                            break;

                        case ElementIdEnum.Ask5:
                            marketData.Ask5 = value;
                            break;

                        case ElementIdEnum.Ask6:
                            marketData.Ask6 = value;
                            break;

                        case ElementIdEnum.Ask7:
                            marketData.Ask7 = value;
                            break;

                        case ElementIdEnum.Ask8:
                            marketData.Ask8 = value;
                            break;

                        case ElementIdEnum.Ask9:
                            marketData.Ask9 = value;
                            break;

                        case ElementIdEnum.Ask10:
                            marketData.Ask10 = value;
                            break;

                        case ElementIdEnum.BidSize:
                            marketData.BidSize = value;
                            break;

                        case ElementIdEnum.Bid:
                            marketData.Bid = value;
                            break;

                        case ElementIdEnum.BidTime:
                            marketData.BidTime = value;
                            break;

                        case ElementIdEnum.BidQuoteFlag:
                            marketData.BidQuoteFlag = value;
                            break;

                        case ElementIdEnum.BidMarketSize:
                            marketData.BidMarketSize = value;
                            break;

                        case ElementIdEnum.BidSize1:
                            marketData.BidSize1 = value;
                            break;

                        case ElementIdEnum.BidSize2:
                            marketData.BidSize2 = value;
                            break;

                        case ElementIdEnum.BidSize3:
                            marketData.BidSize3 = value;
                            break;

                        case ElementIdEnum.BidSize4:
                            marketData.BidSize4 = value;
                            break;

                        case ElementIdEnum.BidSize5:
                            marketData.BidSize5 = value;
                            break;

                        case ElementIdEnum.BidSize6:
                            marketData.BidSize6 = value;
                            break;

                        case ElementIdEnum.BidSize7:
                            marketData.BidSize7 = value;
                            break;

                        case ElementIdEnum.BidSize8:
                            marketData.BidSize8 = value;
                            break;

                        case ElementIdEnum.BidSize9:
                            marketData.BidSize9 = value;
                            break;

                        case ElementIdEnum.BidSize10:
                            marketData.BidSize10 = value;
                            break;

                        case ElementIdEnum.Bid1:
                            marketData.Bid1 = value;
                            break;

                        case ElementIdEnum.Bid2:
                            marketData.Bid2 = value;
                            break;

                        case ElementIdEnum.Bid3:
                            marketData.Bid3 = value;
                            break;

                        case ElementIdEnum.Bid4:
                            marketData.Bid4 = value;
                            break;

                        case ElementIdEnum.Bid5:
                            marketData.Bid5 = value;
                            break;

                        case ElementIdEnum.Bid6:
                            marketData.Bid6 = value;
                            break;

                        case ElementIdEnum.Bid7:
                            marketData.Bid7 = value;
                            break;

                        case ElementIdEnum.Bid8:
                            marketData.Bid8 = value;
                            break;

                        case ElementIdEnum.Bid9:
                            marketData.Bid9 = value;
                            break;

                        case ElementIdEnum.Bid10:
                            marketData.Bid10 = value;
                            break;
                    }
                }

                // The cache reassignment stores the same object again. The repository receives the
                // full accumulated record, not just the changed field.
                marketData.UpdateTime = DateTime.Now;
                _marketDataCache[key] = marketData;
                _repository.UpdateMarketData(marketData);
            }
            catch (Exception ex)
            {
                // Exceptions, for example from the repository, are logged and set is_restart
                // without propagating, so HandleResponse continues with the next element.
                Logger.Error($"マーケットデータの処理中にエラーが発生: {ex.Message}", ex);
                is_restart = true;
            }
        }
    }

    /// <summary>
    /// 先物銘柄情報を初期化
    /// </summary>
    /// <param name="futures">先物銘柄情報のリスト</param>
    public static void InitializeFutureSymbols(IReadOnlyList<FutureSymbol> futures)
    {
        // Fills the symbol-to-security-type table that ProcessMarketData needs. Call it before
        // future data arrives, or those elements are dropped as unknown. Entries with a null
        // symbol or type are skipped, and a null list throws.
        foreach (var future in futures)
        {
            if (future.Symbol != null && future.SecurityType != null)
            {
                Constants.SetFutureSecurityType(future.Symbol, future.SecurityType);
            }
        }
    }

    private string ExtractSecurityType(string symbol)
    {
        try
        {
            // 日経225先物は特別に"1001"を使用
            if (symbol.StartsWith("1001"))
            {
                return "1001";
            }

            // それ以外の先物は最初の3文字を証券種別として抽出
            if (symbol.Length >= 3)
            {
                string securityType = symbol.Substring(0, 3);
                if (Constants.FUTURE_SYMBOL_MAPPING.ContainsKey(securityType))
                {
                    return securityType;
                }
            }

            return string.Empty;
        }
        catch (Exception ex)
        {
            Logger.Error($"先物証券種別の抽出中にエラーが発生: Symbol={symbol}, Error={ex.Message}", null);
            return string.Empty;
        }
    }

    /// <summary>
    /// Builds the handler that the stream task attaches to OnPriceReceived. It reacts only to
    /// Price, Open, High, Low, DayVolume, Ask and Bid, prints a progress dot, and forwards to the
    /// sender's ProcessMarketData. HandleResponse raises the event with this client as sender, so
    /// these elements reach ProcessMarketData a second time, after the direct call.
    /// </summary>
    private EventHandler<QuotesElementData> CreatePriceHandler()
    {
        return (sender, data) =>
        {
            // 主要な価格データのみを処理
            if (data.ElementId == ElementIdEnum.Price ||
                data.ElementId == ElementIdEnum.Open ||
                data.ElementId == ElementIdEnum.High ||
                data.ElementId == ElementIdEnum.Low ||
                data.ElementId == ElementIdEnum.DayVolume ||
                data.ElementId == ElementIdEnum.Ask ||
                data.ElementId == ElementIdEnum.Bid)
            {
                string elementSymbolType = "";
                switch (data.ElementSymbolType)
                {
                    case ElementSymbolTypeEnum.Stock:
                        elementSymbolType = "株式";
                        break;
                    case ElementSymbolTypeEnum.Future:
                        elementSymbolType = "先物";
                        break;
                    case ElementSymbolTypeEnum.Index:
                        elementSymbolType = "指数";
                        break;
                    default:
                        elementSymbolType = data.ElementSymbolType.ToString();
                        break;
                }
                string symbol = elementSymbolType;
                QuotesElementData processedData = data;

                // An index element is copied with the mapped Id as its symbol, leaving the
                // original message untouched. ProcessMarketData then looks that Id up in
                // INDEX_MAPPING again and keeps it as is when it is absent.
                if (symbol == "指数")
                {
                    if (Constants.INDEX_MAPPING.TryGetValue(data.Symbol, out var mapping))
                    {
                        processedData = new QuotesElementData
                        {
                            ElementId = data.ElementId,
                            ElementSymbolType = data.ElementSymbolType,
                            Exchange = data.Exchange,
                            Symbol = mapping.Id,
                            Value = data.Value
                        };
                    }
                }

                Console.Write(".");
                if (sender is IMarketDataHandler handler)
                {
                    handler.ProcessMarketData(processedData);
                }
            }
        };
    }

    private string GetElementName(ElementIdEnum elementId)
    {
        return elementId switch
        {
            ElementIdEnum.Price => "現在値",
            ElementIdEnum.Open => "始値",
            ElementIdEnum.High => "高値",
            ElementIdEnum.Low => "安値",
            ElementIdEnum.DayVolume => "出来高",
            ElementIdEnum.Ask => "最良売気配",
            ElementIdEnum.Bid => "最良買気配",
            ElementIdEnum.SymbolShortName => "銘柄略称",
            _ => elementId.ToString()
        };
    }

    /// <summary>
    /// Fallback arm of the column switch in StartStreamingAsync. It logs the unrecognized code and
    /// returns Price, so the symbol is still subscribed with Price and Close.
    /// </summary>
    private ElementIdEnum LogAndReturnDefault(string elementCode)
    {
        Logger.Error($"ストリーミング処理でエラーが発生しました。不明なelementCode: '{elementCode}'", null);
        return ElementIdEnum.Price;
    }

    /// <summary>
    /// ストリーミングの開始
    /// </summary>
    /// <param name="accessToken">アクセストークン</param>
    public void StartStreamingAsync(string accessToken, string symbol = "*", ExchangeEnum defaultExchange = ExchangeEnum.Tosho)
    {
        // Runs synchronously. It parses the comma-separated spec into one entry per (symbol,
        // exchange), where a null set means all elements, then hands the list to
        // StartStreamingWithSymbols, which starts the background stream.
        var symbolMap = new Dictionary<(string, ExchangeEnum), HashSet<ElementIdEnum>?>();
        var tokens = symbol
            .Split(new[]{','}, StringSplitOptions.RemoveEmptyEntries);
        foreach (var raw in tokens)
        {
            var p = raw.Trim();
            // Each token must be at least four characters unless it is "*". Only the first four
            // characters form the symbol, so "*" stays "*" and "12345" becomes "1234".
            if (p.Length < 4 && p != "*")
                throw new ArgumentException($"Invalid symbol format: '{p}'");

            var s        = p.Substring(0, Math.Min(4, p.Length));
            var exchange = defaultExchange;
            ElementIdEnum? requestedElement = null;

            // "@" 直後が市場コード
            if (p.Contains('@'))
            {
                // A token with '@' must have the form symbol@exchange_column. The underIdx <=
                // atIdx test rejects a missing '_' (IndexOf returns -1) and an '_' found before
                // the '@'. Example: "1234@OD_High" gives exchange code "OD" and column "High".
                var atIdx = p.IndexOf('@');
                var underIdx = p.IndexOf('_');
                if (atIdx < 0 || underIdx <= atIdx)
                    throw new ArgumentException($"Invalid symbol format with @_: '{p}'");

                // The exchange code is the text between '@' and '_'. The switch below is
                // case-sensitive, unlike TryParseExchangeCode used for REST tickets, and an
                // unknown code throws ArgumentException.
                var exCode = p.Substring(atIdx+1, underIdx - atIdx - 1);

                // 市場コードのマッピング
                exchange = exCode switch
                {
                    "T" => ExchangeEnum.Tosho,
                    "S" => ExchangeEnum.Saumusho,
                    "M" => ExchangeEnum.Mothers,
                    "F" => ExchangeEnum.Jasdaq,
                    "O" => ExchangeEnum.FutureOsaka,
                    "OD" => ExchangeEnum.IndexOsaka,
                    "OE" => ExchangeEnum.IndexSapporo,
                    _ => throw new ArgumentException($"Unknown exchange code: '{exCode}'")
                };

                // "_" 直後が ElementIdEnum
                var colCode = p.Substring(underIdx+1);
                // An unknown column name is logged and falls back to Price rather than
                // throwing.
                requestedElement = colCode switch
                {
                    "Price"             => ElementIdEnum.Price,
                    "PriceTime"         => ElementIdEnum.PriceTime,
                    "Close"             => ElementIdEnum.Close,
                    "CloseTime"         => ElementIdEnum.CloseTime,
                    "Change"            => ElementIdEnum.Change,
                    "PercentChange"     => ElementIdEnum.PercentChange,
                    "Open"              => ElementIdEnum.Open,
                    "OpenTime"          => ElementIdEnum.OpenTime,
                    "High"              => ElementIdEnum.High,
                    "HighTime"          => ElementIdEnum.HighTime,
                    "Low"               => ElementIdEnum.Low,
                    "LowTime"           => ElementIdEnum.LowTime,
                    "DayVolume"         => ElementIdEnum.DayVolume,
                    "DayVolumeTime"     => ElementIdEnum.DayVolumeTime,
                    "Vwap"              => ElementIdEnum.Vwap,
                    "ExecutionVolume"   => ElementIdEnum.ExecutionVolume,
                    "Turnover"          => ElementIdEnum.Turnover,
                    "TradeUnit"         => ElementIdEnum.TradeUnit,
                    "MarketCap"         => ElementIdEnum.MarketCap,
                    "EarningsPerShare"  => ElementIdEnum.EarningsPerShare,
                    "Cper"              => ElementIdEnum.Cper,
                    "Per"               => ElementIdEnum.Per,
                    "Pbr"               => ElementIdEnum.Pbr,
                    "YearHighPrice"     => ElementIdEnum.YearHighPrice,
                    "YearLowPrice"      => ElementIdEnum.YearLowPrice,
                    "AskSize"           => ElementIdEnum.AskSize,
                    "Ask"               => ElementIdEnum.Ask,
                    "AskTime"           => ElementIdEnum.AskTime,
                    "AskQuoteFlag"      => ElementIdEnum.AskQuoteFlag,
                    "AskMarketSize"     => ElementIdEnum.AskMarketSize,
                    "AskSize1"          => ElementIdEnum.AskSize1,
                    "AskSize2"          => ElementIdEnum.AskSize2,
                    "AskSize3"          => ElementIdEnum.AskSize3,
                    "AskSize4"          => ElementIdEnum.AskSize4,
                    "AskSize5"          => ElementIdEnum.AskSize5,
                    "AskSize6"          => ElementIdEnum.AskSize6,
                    "AskSize7"          => ElementIdEnum.AskSize7,
                    "AskSize8"          => ElementIdEnum.AskSize8,
                    "AskSize9"          => ElementIdEnum.AskSize9,
                    "AskSize10"         => ElementIdEnum.AskSize10,
                    "Ask1"              => ElementIdEnum.Ask1,
                    "Ask2"              => ElementIdEnum.Ask2,
                    "Ask3"              => ElementIdEnum.Ask3,
                    "Ask4"              => ElementIdEnum.Ask4,
                    "Ask5"              => ElementIdEnum.Ask5,
                    "Ask6"              => ElementIdEnum.Ask6,
                    "Ask7"              => ElementIdEnum.Ask7,
                    "Ask8"              => ElementIdEnum.Ask8,
                    "Ask9"              => ElementIdEnum.Ask9,
                    "Ask10"             => ElementIdEnum.Ask10,
                    "BidSize"           => ElementIdEnum.BidSize,
                    "Bid"               => ElementIdEnum.Bid,
                    "BidTime"           => ElementIdEnum.BidTime,
                    "BidQuoteFlag"      => ElementIdEnum.BidQuoteFlag,
                    "BidMarketSize"     => ElementIdEnum.BidMarketSize,
                    "BidSize1"          => ElementIdEnum.BidSize1,
                    "BidSize2"          => ElementIdEnum.BidSize2,
                    "BidSize3"          => ElementIdEnum.BidSize3,
                    "BidSize4"          => ElementIdEnum.BidSize4,
                    "BidSize5"          => ElementIdEnum.BidSize5,
                    "BidSize6"          => ElementIdEnum.BidSize6,
                    "BidSize7"          => ElementIdEnum.BidSize7,
                    "BidSize8"          => ElementIdEnum.BidSize8,
                    "BidSize9"          => ElementIdEnum.BidSize9,
                    "BidSize10"         => ElementIdEnum.BidSize10,
                    "Bid1"              => ElementIdEnum.Bid1,
                    "Bid2"              => ElementIdEnum.Bid2,
                    "Bid3"              => ElementIdEnum.Bid3,
                    "Bid4"              => ElementIdEnum.Bid4,
                    "Bid5"              => ElementIdEnum.Bid5,
                    "Bid6"              => ElementIdEnum.Bid6,
                    "Bid7"              => ElementIdEnum.Bid7,
                    "Bid8"              => ElementIdEnum.Bid8,
                    "Bid9"              => ElementIdEnum.Bid9,
                    "Bid10"             => ElementIdEnum.Bid10,
                    _                   => LogAndReturnDefault(colCode)
                };
                // Repeated tokens for one symbol and exchange merge into one set. Order matters:
                // "1234@T_Price,1234" ends with all elements, because the plain token resets the
                // entry to null. "1234,1234@T_Price" ends with Price and Close, because a null
                // entry is replaced by a fresh set.
                var symKey = (s, exchange);
                if (!symbolMap.TryGetValue(symKey, out var hs) || hs == null)
                {
                    hs = new HashSet<ElementIdEnum>();
                    symbolMap[symKey] = hs;
                }
                hs.Add(requestedElement.Value);
                // Requesting Price also subscribes to Close.
                if (requestedElement == ElementIdEnum.Price)
                {
                    hs.Add(ElementIdEnum.Close);
                }
            }
            else
            {
                // A plain token subscribes the default exchange with all elements. A token such as
                // "1234_Price" without '@' also lands here, so its column is ignored.
                var symKey = (s, exchange);
                symbolMap[symKey] = null;
            }
        }

        // Dictionaryの値をList(ElementIdList)に変換
        var symbols = symbolMap
            .Select(kvp =>
            (
                kvp.Key.Item1,
                kvp.Key.Item2,
                kvp.Value == null 
                    ? AllElementIds.ToList()
                    : kvp.Value.OrderBy(e => e).ToList()
            ))
            .ToArray();

        // Explicit sets are ordered by enum value, and null sets become a fresh copy of
        // AllElementIds. For example, "1234@T_Price,5678" yields 1234 on Tosho with Price and
        // Close, and 5678 on the default exchange with every element.
        StartStreamingWithSymbols(accessToken, symbols);
    }

    /// <summary>
    /// 初期値補完用のREST更新をキューに登録する
    /// </summary>
    /// <param name="symbolList">銘柄コード（カンマ区切り、*は全銘柄）</param>
    /// <param name="defaultExchange">市場コード未指定時のデフォルト市場</param>
    public void QueueInitialRestUpdate(string symbolList, ExchangeEnum defaultExchange = ExchangeEnum.Tosho)
    {
        // Only stock clients do REST seeding; future and index clients return immediately. Blank
        // and "*" lists produce no tickets, so a stream of all symbols gets no seeding.
        if (_symbolType != ElementSymbolTypeEnum.Stock)
        {
            return;
        }

        var tickets = BuildInitialRestTickets(symbolList, defaultExchange);
        if (tickets.Count == 0)
        {
            return;
        }

        // Tickets join the shared queue. StartInitialRestWorker starts a worker only when none is
        // running; a running worker keeps dequeuing from the same queue.
        foreach (var ticket in tickets)
        {
            _initialRestQueue.Enqueue(ticket);
        }

        Logger.Info($"REST初期更新を開始します: {tickets.Count}件");
        StartInitialRestWorker();
    }

    private void StartInitialRestWorker()
    {
        // The lock ensures that concurrent calls start at most one worker. A cancelled or missing
        // source is replaced by one linked to _localCancellation. If _localCancellation is itself
        // cancelled, the new token is cancelled from the start and the worker exits at once.
        lock (_initialRestLock)
        {
            if (_initialRestTask != null && !_initialRestTask.IsCompleted)
            {
                return;
            }

            if (_initialRestCancellation == null || _initialRestCancellation.IsCancellationRequested)
            {
                _initialRestCancellation?.Dispose();
                _initialRestCancellation = _localCancellation != null
                    ? CancellationTokenSource.CreateLinkedTokenSource(_localCancellation.Token)
                    : new CancellationTokenSource();
            }

            _initialRestTask = Task.Run(async () =>
                await ProcessInitialRestQueueAsync(_initialRestCancellation.Token));
        }
    }

    /// <summary>
    /// Drains the queue in batches of up to REST_BATCH_SIZE. Each batch is fetched with one
    /// GetStockPricesAsync call on a single KabucomRestApi built from the static credentials. Each
    /// returned price becomes a seed, and only values the stream has not yet supplied are applied
    /// and written.
    /// </summary>
    private async Task ProcessInitialRestQueueAsync(CancellationToken cancellationToken)
    {
        try
        {
            using var restapi = new KabucomRestApi(_access_token, _api_key);
            while (!cancellationToken.IsCancellationRequested)
            {
                List<string> batch = new(REST_BATCH_SIZE);
                // Dequeuing stops at 25 tickets or when the queue is empty. An empty batch ends
                // the worker.
                while (batch.Count < REST_BATCH_SIZE && _initialRestQueue.TryDequeue(out var ticket))
                {
                    batch.Add(ticket);
                }

                if (batch.Count == 0)
                {
                    break;
                }

                // The fallback map is built from this batch before the request. A price whose
                // response lacks a market code can then still take its exchange from its own
                // ticket.
                var exchangeFallback = BuildExchangeFallback(batch);
                var (result, stockPrices) = await restapi.GetStockPricesAsync(batch);
                // A failed request is logged and its batch is dropped. The tickets are not
                // re-queued, and the worker moves on to the next batch.
                if (result != KabucomRestApi.ApiResult.Success)
                {
                    Logger.Error($"REST初期更新に失敗しました: {restapi.GetLastErrorMessage()}", null);
                }
                else
                {
                    Logger.Info($"REST初期更新結果: 要求{batch.Count}件 取得{stockPrices.Count}件");
                    foreach (var price in stockPrices)
                    {
                        var seed = CreateMarketDataFromRest(price, exchangeFallback);
                        if (seed != null)
                        {
                            // Only the fields that ApplyRestSeed actually filled are written, so a
                            // REST value never overwrites one the stream already stored.
                            var applied = ApplyRestSeed(seed);
                            if (applied != null)
                            {
                                _repository.UpdateMarketData(applied);
                            }
                        }
                    }
                }

                // The worker exits as soon as the queue is empty after a batch, without the pause.
                // The 100 ms delay only separates consecutive requests.
                if (cancellationToken.IsCancellationRequested || _initialRestQueue.IsEmpty)
                {
                    break;
                }

                await Task.Delay(REST_BATCH_DELAY_MS, cancellationToken);
            }
        }
        catch (TaskCanceledException)
        {
            // シャットダウン中は正常終了扱い
        }
        catch (Exception ex)
        {
            // Any other error ends the worker after logging. Tickets still queued stay there until
            // StartInitialRestWorker runs again through a later QueueInitialRestUpdate.
            Logger.Error("REST初期更新処理でエラーが発生しました", ex);
        }
    }

    /// <summary>
    /// Maps each symbol to the raw exchange code of its "symbol@code" ticket, case-insensitively;
    /// "1234@T" gives "1234" mapped to "T". Tickets without '@' or with an empty part are skipped.
    /// For a repeated symbol, the last ticket wins.
    /// </summary>
    private static Dictionary<string, string> BuildExchangeFallback(IEnumerable<string> tickets)
    {
        var map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var ticket in tickets)
        {
            var parts = ticket.Split('@');
            if (parts.Length < 2)
            {
                continue;
            }

            var symbol = parts[0].Trim();
            var exchangeCode = parts[1].Trim();
            if (string.IsNullOrEmpty(symbol) || string.IsNullOrEmpty(exchangeCode))
            {
                continue;
            }

            map[symbol] = exchangeCode;
        }

        return map;
    }

    /// <summary>
    /// Merges a REST seed into the cache under the same lock as ProcessMarketData. For an existing
    /// record it fills only the Price, Open, High, Low and DayVolume fields that are still null. It
    /// returns a delta holding just those fields, or null when nothing changed. With no record, the
    /// seed becomes the cached record and is returned whole.
    /// </summary>
    private MarketData? ApplyRestSeed(MarketData seed)
    {
        lock (this)
        {
            var key = $"{seed.Symbol}_{seed.Exchange}";
            if (_marketDataCache.TryGetValue(key, out var existing))
            {
                // Example: the stream has set Price 100, which also set Open, High and Low to 100,
                // and DayVolume is still unset. A seed of Price 98, Open 97 and volume 5000 then
                // changes only DayVolume, and the delta carries Symbol, Exchange and DayVolume
                // 5000.
                MarketData delta = new MarketData { Symbol = seed.Symbol, Exchange = seed.Exchange };
                bool hasDelta = false;

                if (!existing.Price.HasValue && seed.Price.HasValue)
                {
                    existing.Price = seed.Price;
                    delta.Price = seed.Price;
                    hasDelta = true;
                }

                if (!existing.Open.HasValue && seed.Open.HasValue)
                {
                    existing.Open = seed.Open;
                    delta.Open = seed.Open;
                    hasDelta = true;
                }

                if (!existing.High.HasValue && seed.High.HasValue)
                {
                    existing.High = seed.High;
                    delta.High = seed.High;
                    hasDelta = true;
                }

                if (!existing.Low.HasValue && seed.Low.HasValue)
                {
                    existing.Low = seed.Low;
                    delta.Low = seed.Low;
                    hasDelta = true;
                }

                if (!existing.DayVolume.HasValue && seed.DayVolume.HasValue)
                {
                    existing.DayVolume = seed.DayVolume;
                    delta.DayVolume = seed.DayVolume;
                    hasDelta = true;
                }

                if (hasDelta)
                {
                    existing.UpdateTime = DateTime.Now;
                    _marketDataCache[key] = existing;
                    return delta;
                }

                return null;
            }

            // The seed object itself is cached, so later streamed elements update it and overwrite
            // its REST values field by field.
            _marketDataCache[key] = seed;
            return seed;
        }
    }

    /// <summary>
    /// Turns one REST price into a seed record. The exchange is resolved in this order: the
    /// response's market code, a code after '@' in the symbol, then the batch's fallback map. Each
    /// code is normalized to the enum name so the cache key matches streamed data. A price with no
    /// code at all is logged and skipped.
    /// </summary>
    private MarketData? CreateMarketDataFromRest(KabucomRestApi.StockPrice price,
        IReadOnlyDictionary<string, string> exchangeFallback)
    {
        if (string.IsNullOrWhiteSpace(price.Symbol))
        {
            return null;
        }

        var symbol = price.Symbol.Trim();
        var exchangeCode = NormalizeExchangeCode(price.MarketCode);

        if (symbol.Contains('@'))
        {
            var parts = symbol.Split('@');
            // Only the part before '@' is kept as the symbol. The part after it is used only when
            // the response carried no market code.
            symbol = parts[0];
            if (string.IsNullOrEmpty(exchangeCode) && parts.Length > 1)
            {
                exchangeCode = NormalizeExchangeCode(parts[1]);
            }
        }

        if (string.IsNullOrEmpty(symbol))
        {
            return null;
        }

        if (string.IsNullOrEmpty(exchangeCode)
            && exchangeFallback.TryGetValue(symbol, out var fallback))
        {
            exchangeCode = NormalizeExchangeCode(fallback);
        }

        if (string.IsNullOrEmpty(exchangeCode))
        {
            Logger.Error($"REST初期更新で市場コードが取得できません: {symbol}", null);
            return null;
        }

        return new MarketData
        {
            Symbol = symbol,
            Exchange = exchangeCode,
            Price = (decimal)price.CurrentPrice,
            Open = (decimal)price.OpenPrice,
            High = (decimal)price.HighPrice,
            Low = (decimal)price.LowPrice,
            DayVolume = (decimal)price.Volume
        };
    }

    /// <summary>
    /// Turns the comma-separated list into distinct "symbol@code" tickets, compared
    /// case-insensitively. Blank input and "*" both give an empty list. Invalid tokens are logged
    /// and skipped, so one bad token does not drop the others.
    /// </summary>
    private List<string> BuildInitialRestTickets(string symbolList, ExchangeEnum defaultExchange)
    {
        if (string.IsNullOrWhiteSpace(symbolList))
        {
            return new List<string>();
        }

        if (symbolList.Trim() == "*")
        {
            return new List<string>();
        }

        var tickets = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var tokens = symbolList.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
        foreach (var raw in tokens)
        {
            if (TryBuildRestTicket(raw, defaultExchange, out var ticket))
            {
                tickets.Add(ticket);
            }
        }

        return tickets.ToList();
    }

    /// <summary>
    /// Builds "symbol@code" from one token, using its first four characters and the exchange
    /// between '@' and an optional '_'. With default Tosho: "5678" gives "5678@T", "1234@s_Price"
    /// gives "1234@S", and "1234@_Price" keeps the default and gives "1234@T". An unknown code
    /// returns false.
    /// </summary>
    private static bool TryBuildRestTicket(string raw, ExchangeEnum defaultExchange, out string ticket)
    {
        ticket = string.Empty;
        var p = raw.Trim();
        if (p.Length < 4)
        {
            Logger.Error($"REST初期更新対象の銘柄コードが不正: '{p}'", null);
            return false;
        }

        var symbol = p.Substring(0, 4);
        var exchange = defaultExchange;

        var atIdx = p.IndexOf('@');
        if (atIdx >= 0)
        {
            var exCode = p.Substring(atIdx + 1);
            var underIdx = exCode.IndexOf('_');
            if (underIdx >= 0)
            {
                exCode = exCode.Substring(0, underIdx);
            }

            if (!string.IsNullOrWhiteSpace(exCode) && !TryParseExchangeCode(exCode, out exchange))
            {
                Logger.Error($"REST初期更新対象の市場コードが不正: '{exCode}'", null);
                return false;
            }
        }

        var exchangeCode = ExchangeEnumToCode(exchange);
        ticket = $"{symbol}@{exchangeCode}";
        return true;
    }

    /// <summary>
    /// Accepts the same seven codes as StartStreamingAsync after trimming and upper-casing, so " od
    /// " maps to IndexOsaka. On failure it still assigns Tosho because the out parameter must be
    /// set, so callers must check the return value.
    /// </summary>
    private static bool TryParseExchangeCode(string exchangeCode, out ExchangeEnum exchange)
    {
        switch (exchangeCode.Trim().ToUpperInvariant())
        {
            case "T":
                exchange = ExchangeEnum.Tosho;
                return true;
            case "S":
                exchange = ExchangeEnum.Saumusho;
                return true;
            case "M":
                exchange = ExchangeEnum.Mothers;
                return true;
            case "F":
                exchange = ExchangeEnum.Jasdaq;
                return true;
            case "O":
                exchange = ExchangeEnum.FutureOsaka;
                return true;
            case "OD":
                exchange = ExchangeEnum.IndexOsaka;
                return true;
            case "OE":
                exchange = ExchangeEnum.IndexSapporo;
                return true;
            default:
                exchange = ExchangeEnum.Tosho;
                return false;
        }
    }

    /// <summary>
    /// Inverse of TryParseExchangeCode for the seven known exchanges. Any other enum value falls
    /// back to its name.
    /// </summary>
    private static string ExchangeEnumToCode(ExchangeEnum exchange)
    {
        return exchange switch
        {
            ExchangeEnum.Tosho => "T",
            ExchangeEnum.Saumusho => "S",
            ExchangeEnum.Mothers => "M",
            ExchangeEnum.Jasdaq => "F",
            ExchangeEnum.FutureOsaka => "O",
            ExchangeEnum.IndexOsaka => "OD",
            ExchangeEnum.IndexSapporo => "OE",
            _ => exchange.ToString()
        };
    }

    /// <summary>
    /// Converts a short code to the enum name, so "t" becomes "Tosho", the same form that
    /// data.Exchange.ToString() gives in ProcessMarketData's key. Unrecognized input, including an
    /// enum name such as "Tosho", is returned trimmed, so both forms end up the same. Blank input
    /// gives an empty string, which callers treat as missing.
    /// </summary>
    private static string NormalizeExchangeCode(string exchangeCode)
    {
        if (string.IsNullOrWhiteSpace(exchangeCode))
        {
            return string.Empty;
        }

        if (TryParseExchangeCode(exchangeCode, out var exchange))
        {
            return exchange.ToString();
        }

        return exchangeCode.Trim();
    }

    /// <summary>
    /// ストリーミングの開始（複数銘柄対応）
    /// </summary>
    /// <param name="accessToken">アクセストークン</param>
    /// <param name="symbols">銘柄リスト</param>
    public void StartStreamingWithSymbols(string accessToken, IEnumerable<(string symbol, ExchangeEnum exchange, List<ElementIdEnum> elementIds)> symbols)
    {
        // One session per client: a second call throws until StopStreamingAsync has cleared
        // _streamTask.
        if (_streamTask != null)
        {
            throw new InvalidOperationException("Streaming is already started");
        }

        try
        {

            _currentToken = accessToken;
            _tokenExpirationTime = DateTime.Now.AddSeconds(14400);  // 認証トークンの有効期限は4時間
            // The token timer first fires five minutes before the computed expiry and then every
            // five minutes. Example: starting at 09:00 gives an expiry of 13:00 and a first check
            // near 12:55. That check already meets the condition in CheckTokenExpiration and sets
            // is_restart.
            _tokenRefreshTimer?.Change(_tokenExpirationTime.AddMinutes(-TOKEN_REFRESH_BUFFER_MINUTES) - DateTime.Now, TimeSpan.FromMinutes(TOKEN_REFRESH_BUFFER_MINUTES));
            _currentSymbols = symbols;
            // A new, unlinked source for each session. StopStreamingAsync cancels it; global and
            // local cancellation do not reach the stream directly.
            _cancellationTokenSource = new CancellationTokenSource();
            _lastMessageTime = DateTime.Now;

            var request = new QuotesRequest
            {
                Command = QuotesRequestCommandEnum.Streaming
            };

            foreach (var (symbol, exchange, elementIds) in symbols)
            {
                var ticket = new QuotesTicket
                {
                    Symbol = symbol,
                    Exchange = exchange
                };
                // A null or empty element list subscribes the symbol to every element in
                // AllElementIds.
                var requestedIds = (elementIds == null || elementIds.Count == 0) ? AllElementIds.ToList() : elementIds;
                ticket.ElementIdList.AddRange(requestedIds);
                request.QuotesTickets.Add(ticket);
            }

            // The access token is sent unchanged as the authorization metadata of the streaming
            // call.
            var metadata = new Metadata
            {
                { "authorization", accessToken }
            };

            // The stream runs on the thread pool and this method returns at once, so connection
            // errors surface in the task's catch blocks, not to the caller.
            _streamTask = Task.Run(async () =>
            {
                // The price handler is attached for the life of this task and removed in finally,
                // so a later session attaches its own.
                EventHandler<QuotesElementData> priceHandler = CreatePriceHandler();
                OnPriceReceived += priceHandler;
                try
                {
                    // _symbolType, fixed at construction, selects which server-streaming call is
                    // opened. Each loop refreshes _lastMessageTime for every response before
                    // HandleResponse sees it. A loop ends when the server closes the stream, which
                    // sets no flag, or when the token is cancelled.
                    switch (_symbolType)
                    {
                        case ElementSymbolTypeEnum.Stock:
                            Logger.Info("株式情報ストリームを開始します");
                            using (var streamStock = _client.StockInfoStream(request, metadata, null, _cancellationTokenSource.Token))
                            {
                                while (await streamStock.ResponseStream.MoveNext(_cancellationTokenSource.Token))
                                {
                                    _lastMessageTime = DateTime.Now;
                                    var response = streamStock.ResponseStream.Current;
                                    HandleResponse(response);
                                }
                            }
                            break;
                        case ElementSymbolTypeEnum.Future:
                            Logger.Info("先物情報ストリームを開始します");
                            using (var streamFuture = _client.FutureInfoStream(request, metadata, null, _cancellationTokenSource.Token))
                            {
                                while (await streamFuture.ResponseStream.MoveNext(_cancellationTokenSource.Token))
                                {
                                    _lastMessageTime = DateTime.Now;
                                    var response = streamFuture.ResponseStream.Current;
                                    HandleResponse(response);
                                }
                            }
                            break;
                        case ElementSymbolTypeEnum.Index:
                            Logger.Info("指数情報ストリームを開始します");
                            using (var streamIndex = _client.IndexInfoStream(request, metadata, null, _cancellationTokenSource.Token))
                            {
                                while (await streamIndex.ResponseStream.MoveNext(_cancellationTokenSource.Token))
                                {
                                    _lastMessageTime = DateTime.Now;
                                    var response = streamIndex.ResponseStream.Current;
                                    HandleResponse(response);
                                }
                             }
                            break;
                        default:
                            throw new ArgumentException($"サポートされていないシンボルタイプ: {_symbolType}");
                    }
                }
                catch (RpcException ex) when (ex.Status.StatusCode == StatusCode.Unavailable)
                {
                    // Server unavailability always requests a restart, whether or not the client
                    // is disposing.
                    is_restart = true;
                    Logger.Error($"サーバーが利用できません: {ex.Status.Detail}", null);
                    is_restart = true;
                }
                catch (RpcException ex) when (ex.Status.StatusCode == StatusCode.Cancelled)
                {
                    // Cancellation, like the general errors below, requests a restart only while
                    // _isDisposing is false.
                    if (!_isDisposing)
                    {
                        is_restart = true;
                        Logger.Info("ストリームがキャンセルされました");
                        is_restart = true;
                    }
                }
                catch (Exception ex)
                {
                    if (!_isDisposing)
                    {
                        is_restart = true;
                        Logger.Error("ストリーミング処理でエラーが発生しました", ex);
                        is_restart = true;
                    }
                }
                finally
                {
                    OnPriceReceived -= priceHandler;
                }
            });

        }
        catch (Exception ex)
        {
            // Only failures while building the request or arming the timer reach here. Errors
            // inside the stream task are handled within that task.
            Logger.Error("ストリーミング開始時にエラーが発生しました", ex);
            is_restart = true;
        }
    }

    private void HandleResponse(QuotesResponse response)
    {
        // Responses are ignored once the client is disposing or has failed.
        if (_isDisposing || _hasError)
        {
            return;
        }
        try
        {
            switch (response.ResponseType)
            {
                case ResponseTypeEnum.DisconnectBefore:
                    // A disconnect notice raises OnDisconnected and requests a restart, but the
                    // stream loop keeps reading until the server actually closes the stream.
                    string disconnectReason = GetDisconnectReasonMessage(response.DisconnectReason);
                    OnDisconnected?.Invoke(this, disconnectReason);
                    Logger.Info($"切断通知を受信: {disconnectReason}");
                    is_restart = true;
                    break;

                case ResponseTypeEnum.Execution:
                    DateTime now = DateTime.Now;
                    _lastMessageTime = now;
                    // Each element goes to ProcessMarketData first, then to OnPriceReceived
                    // subscribers. An exception from a subscriber lands in the catch below and
                    // skips the remaining elements of this response.
                    foreach (var data in response.ElementDataList)
                    {
                        ProcessMarketData(data);
                        OnPriceReceived?.Invoke(this, data);
                    }
                    break;

                case ResponseTypeEnum.KeepAlive:
                    _lastMessageTime = DateTime.Now;  // ハートビートも受信は受信として扱う
                    break;
            }
        }
        catch (Exception ex)
        {
            // After a processing error, _hasError makes this instance drop all further data and
            // makes the health check skip it, and the token timer is stopped. Recovery depends on
            // the host acting on is_restart.
            _hasError = true;
            StopTimers();
            Logger.Error($"レスポンス処理中にエラーが発生: {ex.Message}", ex);
            is_restart = true;
        }
    }

    /// <summary>
    /// トークンの有効期限チェック
    /// </summary>
    private void CheckTokenExpiration(object state)
    {
        // Runs on the token timer and has no way to renew the token. Inside the five-minute window
        // it only sets is_restart and returns, and the timer keeps firing every five minutes,
        // setting the flag again each time.
        try
        {
            DateTime now = DateTime.Now;
            // トークンの有効期限が5分以内に切れる場合も、アプリケーションの再起動が必要
            if (now.AddMinutes(TOKEN_REFRESH_BUFFER_MINUTES) >= _tokenExpirationTime)
            {
                Logger.Info("トークンの有効期限切れが近いため、アプリケーションの再起動が必要です");
                is_restart = true;
                return;
            }
        }
        catch (ApplicationRestartRequiredException)
        {
            throw;
        }
        catch (Exception ex)
        {
            Logger.Error("トークン有効期限チェック中にエラーが発生しました", ex);
            is_restart = true;
        }
    }

    /// <summary>
    /// 指定時刻が取引時間内かどうかを判定 (8:55～15:35) (月～金, 休場日以外)
    /// </summary>
    private static bool IsMarketOpenTime(DateTime time)
    {
        // Weekends and the shared holiday flag are checked first. _isTodayHoliday describes the
        // day of the last refresh, not the argument's date, so callers refresh it for the same day
        // beforehand.
        if (time.DayOfWeek == DayOfWeek.Saturday ||
            time.DayOfWeek == DayOfWeek.Sunday ||
            _isTodayHoliday)
        {
            return false;
        }

        TimeSpan timeOfDay = time.TimeOfDay;
        TimeSpan marketOpen = new TimeSpan(MARKET_OPEN_HOUR, MARKET_OPEN_MINUTE, 0);    // 8:55
        TimeSpan marketClose = new TimeSpan(MARKET_CLOSE_HOUR, MARKET_CLOSE_MINUTE, 0); // 15:35
        // Both ends are inclusive, so 15:35:00 counts as open and 15:35:01 as closed. The lunch
        // break is not excluded here; it has its own flag.
        return timeOfDay >= marketOpen && timeOfDay <= marketClose;
    }

    /// <summary>
    /// 指定時刻が昼休み時間帯かどうかを判定 (11:35～12:25)
    /// </summary>
    private static bool IsLunchBreakTime(DateTime time)
    {
        // 同じ日の11:35から12:25まで
        TimeSpan lunchBreakStart = new TimeSpan(MARKET_BREAK_START_HOUR, MARKET_BREAK_START_MINUTE, 0);   // 11:35
        TimeSpan lunchBreakEnd = new TimeSpan(MARKET_BREAK_END_HOUR, MARKET_BREAK_END_MINUTE, 0);       // 12:25

        TimeSpan timeOfDay = time.TimeOfDay;
        // Half-open interval: 11:35:00 is in the break and 12:25:00 is not. The day of week is not
        // checked, so this is also true at noon on weekends. The health check additionally
        // requires trading hours, so this does not change its outcome.
        return timeOfDay >= lunchBreakStart && timeOfDay < lunchBreakEnd;
    }

    /// <summary>
    /// 指定年月日が株式市場の営業日かどうかを判定 (営業日取得APIより判定)
    /// </summary>
    private static bool IsBusinessDay(DateTime time)
    {
        // Taskを使って非同期処理を同期的に実行
        return Task.Run(() => IsBusinessDayAsync(time)).Result;
    }

    /// <summary>
    /// 指定年月日が株式市場の営業日かどうかを判定 (非同期)
    /// </summary>
    private static async Task<bool> IsBusinessDayAsync(DateTime time)
    {
        // IsBusinessDay waits on this method through Task.Run(...).Result, so the constructor and
        // the health-check tick block until it finishes. The list is fetched once, with arguments
        // -365 and 365, into the static _businessDays and then only searched. A failed fetch or an
        // exception in the try returns false, so the day counts as a holiday, and the still-empty
        // list makes the next call retry.
        using var restapi = new KabucomRestApi(_access_token, _api_key);

        try
        {
            // _businessDaysが空の場合、APIから取得
            if (_businessDays.Count() == 0)
            {
                var (result, businessDays) = await restapi.GetBusinessDaysAsync(-365, 365);
                if (result != KabucomRestApi.ApiResult.Success)
                {
                    return false;
                }
                _businessDays = businessDays;
            }
            
            // 指定日付が営業日リストに含まれているかチェック
            string targetDate = time.ToString("yyyyMMdd");
            // Dates are compared as "yyyyMMdd" strings, so an entry's Date matches only if it uses
            // exactly that format.
            return _businessDays.Any(day => day.Date == targetDate);
        }
        catch (Exception ex)
        {
            Logger.Error($"営業日チェック中にエラーが発生しました: {ex.Message}", ex);
            return false;
        }
    }

    /// <summary>
    /// 次の取引開始時刻を取得
    /// </summary>
    private static DateTime GetNextMarketOpenTime(DateTime currentTime)
    {
        // 現在日の翌日から検索開始
        DateTime nextDay = currentTime.Date.AddDays(1);
        
        // 翌日以降の平日を探す
        while (nextDay.DayOfWeek == DayOfWeek.Saturday || nextDay.DayOfWeek == DayOfWeek.Sunday)
        {
            // Only weekends are skipped, not days missing from the business-day list, and the
            // search always starts on the following day; Friday evening gives Monday 8:55. The
            // result is used in log messages.
            nextDay = nextDay.AddDays(1);
        }
        
        // 営業日の取引開始時刻を返す
        return nextDay.Add(new TimeSpan(MARKET_OPEN_HOUR, MARKET_OPEN_MINUTE, 0)); // 8:55
    }

    /// <summary>
    /// 切断理由メッセージを取得
    /// </summary>
    private string GetDisconnectReasonMessage(DisconnectReasonEnum reason)
    {
        // Turns the server's reason into the log and event text. Unlisted reasons keep their enum
        // name in the message.
        return reason switch
        {
            DisconnectReasonEnum.IllegalRequest => "無効なリクエストパラメータ",
            DisconnectReasonEnum.AuthorizationError => "認証エラー",
            DisconnectReasonEnum.OutOfService => "サービスは現在利用できません",
            DisconnectReasonEnum.FatalError => "重大なエラーが発生しました",
            _ => $"不明な切断理由: {reason}"
        };
    }

    /// <summary>
    /// ストリーミングの停止
    /// </summary>
    public async Task StopStreamingAsync()
    {
        // Does nothing when no session was started. Otherwise it cancels the session token and
        // waits up to 30 seconds. The source and task are cleared even if the task is still
        // running after the wait, which lets StartStreamingWithSymbols be called again.
        if (_cancellationTokenSource != null)
        {
            _cancellationTokenSource.Cancel();
            if (_streamTask != null)
            {
                try
                {
                    await Task.WhenAny(_streamTask, Task.Delay(TimeSpan.FromSeconds(30)));
                    _cancellationTokenSource.Dispose();
                    _cancellationTokenSource = null;
                    _streamTask = null;
                }
                catch (Exception ex)
                {
                    Logger.Error("ストリーミング停止中にエラーが発生しました", ex);
                    throw;
                }
            }
        }
    }

    private async Task StopAllOperationsAsync()
    {
        // Shutdown order: stop the token timer, cancel the local token (which also stops the REST
        // worker), end the stream, then Dispose, which ends the process. Errors are logged, not
        // rethrown, because this method runs unobserved on the thread pool from the
        // GlobalErrorOccurred handler.
        try
        {
            StopTimers();
            
            if (_localCancellation != null && !_localCancellation.IsCancellationRequested)
            {
                _localCancellation.Cancel();
            }
            
            await StopStreamingAsync();
            
            if(!_isDisposing)
            {
                Dispose();
            }
        }
        catch (Exception ex)
        {
            Logger.Error($"停止処理中にエラーが発生: {ex.Message}", null);
        }
    }

    private void StopTimers()
    {
        try
        {
            // Stops only this instance's token timer; the shared health-check timer is handled by
            // Dispose and the timeout path. The field can be null when the constructor skipped
            // creating it.
            if (_tokenRefreshTimer != null)
            {
                _tokenRefreshTimer.Change(Timeout.Infinite, Timeout.Infinite);
            }

            Logger.Info("監視タイマーを停止しました");
        }
        catch (Exception ex)
        {
            Logger.Error($"タイマー停止中にエラーが発生: {ex.Message}", null);
        }
    }

    public void Dispose()
    {
        // The unlocked check is a cheap early exit. It is repeated under the lock so that two
        // concurrent callers cannot both decrement the count. While a health check runs, Dispose
        // returns without marking anything, so that call has no effect.
        if (_isDisposing) return;

        lock (_globalLock)
        {
            if (_isDisposing || _checkInProgress) return;

            _isDisposing = true;
            _instanceCount--;

            // The last instance to leave stops and releases the shared health-check timer. A later
            // constructor that brings the count back to one starts a new timer.
            if (_instanceCount == 0)
            {
                _globalHealthCheckTimer?.Change(Timeout.Infinite, Timeout.Infinite);
                _globalHealthCheckTimer?.Dispose();
                _globalHealthCheckTimer = null;
                Logger.Info("全てのインスタンスが終了したため、グローバルヘルスチェックタイマーを停止しました");
            }
        }

        try
        {
            // Cancels the REST worker's token, so its batch loop stops at the next check or during
            // the inter-batch delay.
            if (_initialRestCancellation != null && !_initialRestCancellation.IsCancellationRequested)
            {
                _initialRestCancellation.Cancel();
            }

            _initialRestCancellation?.Dispose();
            _initialRestCancellation = null;

            Logger.Info("クライアントの終了処理を開始します");
        }
        catch (Exception ex)
        {
            Logger.Error($"クライアントの終了処理でエラーが発生: {ex.Message}", null);
        }

        // Environment.Exit ends the whole process with exit code 0, so nothing after Dispose runs
        // in any caller, and every other instance ends with it.
        Environment.Exit(0); // プログラムを終了
    }
}
