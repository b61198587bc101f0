/*
 * Buffers market-data updates per symbol and exchange in memory and writes them to a SQLite
 * MarketData table in periodic batches. UpdateMarketData merges each incoming object into a
 * ConcurrentDictionary entry. A background loop started by the constructor drains that dictionary
 * every _batchIntervalMs and upserts the drained entries in one transaction through
 * SaveBatchAsync. Schema creation, the full and per-symbol resets and each batch save all run
 * under one static SemaphoreSlim with a 30-second acquisition limit, so they never overlap.
 * Dispose stops the loop and then saves whatever the dictionary still holds.
 */
using Microsoft.Data.Sqlite;
using System.Collections.Concurrent;
using System.Diagnostics.CodeAnalysis;
using static kabucomRecv.SimpleStockCrypto;

namespace kabucomRecv
{
    /// <summary>
    /// 株価,指数,先物などの市場データを保存するためのレポジトリ
    /// 
    /// 銘柄数が多い場合、10000銘柄x300EPS=3,000,000データ/sなど
    /// SQLite単発は5000insert/s程度が実測 ⇒ バッチ処理が必須
    /// 
    /// 概要：
    /// 1. MarketDataRepositoryクラス
    ///    - メモリ上のConcurrentDictionaryをキャッシュとして使用
    ///    - 5秒間隔でバッチ処理を実行
    ///    - マルチスレッド環境下でのスレッドセーフ性を確保
    ///  - _cancellationTokenSource: バトチ処理用
    ///  - _processingTask: バッチ処理用
	/// - _batchIntervalMs: バッチ間隔(ms)
	/// - _dataCache: ConcurrentDictionary対応社のメモリキャッシュ 
    /// 
    /// 2. バッチ処理のメカニズム
    ///    - ProcessCacheAsyncメソッドが定期的にキャッシュをチェック
    ///    - 銘柄タイプ(株式、指数:日経平均、先物:日経225)別にグループ化
    ///    - 一意キー(Symbol, Exchange)を利用してUpsertで上書き(n+1問題なし)
    ///    - 1データあたりSingle-CPU基準 : 10000symbol/5000insert/s=20sとなる
    /// 
    /// 3. データ型ごとの処理
    ///    - ProcessMarketDataメソッド内でデータタイプごとに分類
    ///    - 銘柄コードの先頭4桁によって銘柄タイプを判別:
    ///      * 1000: 指数(日経平均)
    ///      * 1001: 指数(TOPIX)
    ///      * 1003: 先物(日経225)
    ///      * 1005: 先物(TOPIX)
    /// 
    /// 4. スレッドセーフ性
    ///    - ConcurrentDictionaryを使用してマルチスレッド環境下での安全な操作を確保
    ///    - CancellationTokenによる安全な終了処理
    ///    - リソース解放の適切な実装
	/// </summary>
	[SuppressMessage("Performance", "CA1837:プロセス ID の取得には \'Environment.ProcessId\' を使用します", Justification = "<保留中>")]
	[SuppressMessage("Roslynator", "RCS1104:条件式を単純化", Justification = "<保留中>")]
	public class MarketDataRepository : IDisposable
    {

        /// <summary>
        /// 市場データを他スレッドから排他的に扱う
        /// SemaphoreSlim: リソースへの同時アクセス数を制御
        /// </summary>
        private static readonly SemaphoreSlim _semaphore = new SemaphoreSlim(1, 1);

        /// <summary>
        /// SQLite接続文字列
        /// </summary>
        private readonly string _connectionString;

        /// <summary>
        /// 市場データを一時的にキャッシュするデータ構造 
        /// キー:"{Symbol}_{Exchange}",値:MarketData型の市場データオブジェクト
        /// </summary>
        private readonly ConcurrentDictionary<string, MarketData> _dataCache;

        /// <summary>
        /// キャンセル制御
        /// kabu way はAPIのイベント通知型なので、SQlite保存を内部で行わない場合、キャッシュが互いに溢れる可能性が高い
        /// </summary>
        private readonly CancellationTokenSource _cancellationTokenSource;

        /// <summary>
        /// バッチ処理スレッドの管理変数/ApplicationのTaskを使わない場合かつ、バッチ処理のスレッドを個別に制御したい場合に使用する
        /// </summary>
        private readonly Task _processingTask;

        /// <summary>
        /// バッチ処理イベントを繰り返す間隔
        /// </summary>
        private readonly int _batchIntervalMs;

        /// <summary>
        /// 全体の累積処理件数
        /// </summary>
        private long _totalProcessedCount;

        /// <summary>
        /// データベース初期化状態フラグ
        /// </summary>
        private static bool _isInitializedToday = false;

        /// <summary>
        /// タイムアウト時間（秒)
        /// </summary>
		private const int SEMAPHORE_TIMEOUT_SECONDS = 30;

		/// <summary>
		/// SQLite DB 構造バージョン
		/// </summary>
		private string _db_version = "1.0.00";

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="dbPath"></param>
		/// <param name="batchIntervalMs"></param>
		public MarketDataRepository(string dbPath, int batchIntervalMs = 5_000)
        {
            // The interval is stored before the loop starts because ProcessCacheAsync reads it on
            // every cycle. Each cycle waits first and then saves, so with the default 5_000 a
            // flush happens about every five seconds plus the time the save itself takes.
            _batchIntervalMs = batchIntervalMs;
            _dataCache = new ConcurrentDictionary<string, MarketData>();
            _cancellationTokenSource = new CancellationTokenSource();
            // データベースディレクトリの確実な作成
            var dbDir = AppContext.BaseDirectory;
            // Only AppContext.BaseDirectory is checked and created when absent. The directory part
            // of dbPath is not examined here, so the folder that holds the database file is not
            // created by this step.
            if (!string.IsNullOrEmpty(dbDir) && !Directory.Exists(dbDir))
            {
                Directory.CreateDirectory(dbDir);
                Logger.Info($"データベースディレクトリを作成しました: {dbDir}");
            }

            // ReadWriteCreate lets the first open create the database file if it does not exist.
            // Shared cache mode lets connections opened in this process with the same string share
            // one SQLite page cache. No connection is kept open: every method opens its own
            // short-lived connection from this string.
            _connectionString = new SqliteConnectionStringBuilder
            {
                DataSource = dbPath,
                Mode = SqliteOpenMode.ReadWriteCreate,
                Cache = SqliteCacheMode.Shared
            }.ToString();

            // InitializeDatabase is asynchronous, but the constructor blocks on it so the
            // MarketData table exists before the background loop can try to save into it. Wait
            // limits the block to SEMAPHORE_TIMEOUT_SECONDS. A failure inside the task, including
            // the lock TimeoutException, surfaces here wrapped in an AggregateException; it is
            // logged and rethrown, so construction fails and no background loop is started.
            var initTask = InitializeDatabase();
            try
            {
                initTask.Wait(TimeSpan.FromSeconds(SEMAPHORE_TIMEOUT_SECONDS));
            }
            catch (Exception ex)
            {
                Logger.Error("データベース初期化中にタイムアウトまたはエラーが発生しました", ex);
                throw;
            }
            // Path.GetFullPath resolves dbPath against the current working directory, so the log
            // shows an absolute location even when a relative path was passed in.
            Logger.Info($"データベースを初期化しました - パス: {Path.GetFullPath(dbPath)}");
            // The background loop is started only after this point, that is, after initialization
            // has been waited on.
            Logger.Info($"バッチ処理間隔: {_batchIntervalMs}ミリ秒");

            // バッチ処理スレッドを開始
            _processingTask = Task.Run(() => ProcessCacheAsync(_cancellationTokenSource.Token));
        }

		/// <summary>
		/// データベースの初期化
		/// テーブル作成 / インデックス作成
		/// </summary>
		/// <returns></returns>
		private async Task InitializeDatabase()
        {
            // Schema creation takes the same semaphore as the resets and the batch saves. The
            // field is static, so this holds across every instance of the class, not just this
            // one. If the lock is not obtained within 30 seconds, a TimeoutException is thrown
            // before the try block is entered, so the finally block never releases a lock that was
            // never taken.
            if (!await _semaphore.WaitAsync(TimeSpan.FromSeconds(SEMAPHORE_TIMEOUT_SECONDS)))
            {
                throw new TimeoutException("データベース初期化のためのロック取得がタイムアウトしました");
            }

            try
            {
                // Each call opens a fresh connection. The using declarations dispose the command
                // and the connection when the try block ends, which is before the finally block
                // releases the semaphore.
                using var connection = new SqliteConnection(_connectionString);
                await connection.OpenAsync();

                using var command = connection.CreateCommand();
				// Symbol and Exchange form the primary key, and the ON CONFLICT(Symbol, Exchange)
				// upserts in the reset and save methods depend on it. Every market field,
				// including the time and flag fields, is a nullable REAL. IF NOT EXISTS turns the
				// statement into a no-op on an existing file, so a column added to this text is
				// not added to a table that already exists. The index on UpdateTime serves lookups
				// by last update.
				command.CommandText = @"
                    CREATE TABLE IF NOT EXISTS MarketData (
                        Symbol TEXT NOT NULL,
                        Exchange TEXT NOT NULL,
                        Price REAL,
                        PriceTime REAL,
                        Close REAL,
                        CloseTime REAL,
                        Change REAL,
                        PercentChange REAL,
                        Open REAL,
                        OpenTime REAL,
                        High REAL,
                        HighTime REAL,
                        Low REAL,
                        LowTime REAL,
                        DayVolume REAL,
                        DayVolumeTime REAL,
                        Vwap REAL,
                        ExecutionVolume REAL,
                        Turnover REAL,
                        TradeUnit REAL,
                        MarketCap REAL,
                        EarningsPerShare REAL,
                        Cper REAL,
                        Per REAL,
                        Pbr REAL,
                        YearHighPrice REAL,
                        YearLowPrice REAL,
                        AskSize REAL,
                        Ask REAL,
                        AskTime REAL,
                        AskQuoteFlag REAL,
                        AskMarketSize REAL,
                        AskSize1 REAL,
                        AskSize2 REAL,
                        AskSize3 REAL,
                        AskSize4 REAL,
                        AskSize5 REAL,
                        AskSize6 REAL,
                        AskSize7 REAL,
                        AskSize8 REAL,
                        AskSize9 REAL,
                        AskSize10 REAL,
                        Ask1 REAL,
                        Ask2 REAL,
                        Ask3 REAL,
                        Ask4 REAL,
                        Ask5 REAL,
                        Ask6 REAL,
                        Ask7 REAL,
                        Ask8 REAL,
                        Ask9 REAL,
                        Ask10 REAL,
                        BidSize REAL,
                        Bid REAL,
                        BidTime REAL,
                        BidQuoteFlag REAL,
                        BidMarketSize REAL,
                        BidSize1 REAL,
                        BidSize2 REAL,
                        BidSize3 REAL,
                        BidSize4 REAL,
                        BidSize5 REAL,
                        BidSize6 REAL,
                        BidSize7 REAL,
                        BidSize8 REAL,
                        BidSize9 REAL,
                        BidSize10 REAL,
                        Bid1 REAL,
                        Bid2 REAL,
                        Bid3 REAL,
                        Bid4 REAL,
                        Bid5 REAL,
                        Bid6 REAL,
                        Bid7 REAL,
                        Bid8 REAL,
                        Bid9 REAL,
                        Bid10 REAL,
                        UpdateTime TEXT NOT NULL,
                        PRIMARY KEY (Symbol, Exchange)
                    );
                    
                    CREATE INDEX IF NOT EXISTS IX_MarketData_UpdateTime 
                    ON MarketData(UpdateTime);";

                // Both the CREATE TABLE and the CREATE INDEX run in this one call;
                // Microsoft.Data.Sqlite executes the statements of a multi-statement CommandText
                // in order.
                await command.ExecuteNonQueryAsync();
            }
            catch (Exception ex)
            {
                // The error is logged and rethrown so that the constructor's Wait observes it and
                // construction fails.
                Logger.Error("データベース初期化中にエラーが発生しました", ex);
                throw;
            }
            finally
            {
                // Release runs on every path that got past the wait, including failures, so a
                // failed initialization does not leave the lock held and block later saves.
                _semaphore.Release();
            }
        }

        /// <summary>
        /// データリセット(既に存在する銘柄データを保持、データをNULLリセットできる)
        /// </summary>
        /// <returns></returns>
        public async Task ResetDataToNull()
        {
            // 既に初期化済みの場合は早期リターン
            if (_isInitializedToday)
            {
                // _isInitializedToday is static. Once any instance has completed a reset, every
                // later call in this process returns here without touching the database, and
                // nothing in this class sets the flag back to false.
                return;
            }

            // The reset competes for the same lock as the batch saves, so a flush that is in
            // progress delays the reset and the reverse. A wait longer than 30 seconds throws
            // instead of resetting.
            if (!await _semaphore.WaitAsync(TimeSpan.FromSeconds(SEMAPHORE_TIMEOUT_SECONDS)))
            {
                throw new TimeoutException("データリセットのためのロック取得がタイムアウトしました");
            }

            try
            {
                using var connection = new SqliteConnection(_connectionString);
                await connection.OpenAsync();

                // The first script keeps the set of keys but discards every value. The distinct
                // (Symbol, Exchange) pairs are copied into a temporary table, MarketData is
                // emptied, and one row per pair is inserted back with NULL in every market column
                // and UpdateTime taken from SQLite's local time. For example, a table holding rows
                // for keys K1 and K2 ends with rows for exactly K1 and K2, and only their keys and
                // UpdateTime filled.
                using var command = connection.CreateCommand();
                // 全てのデータをNULLで更新（銘柄ごとのレコードは保持、更新時刻のみ、SQLiteのlocaltimeを使用）
                command.CommandText = @"
                    CREATE TEMP TABLE IF NOT EXISTS TempSymbols AS
                    SELECT DISTINCT Symbol, Exchange FROM MarketData;
                    
                    DELETE FROM MarketData;
                    
                    INSERT INTO MarketData 
                    (Symbol, Exchange, 
                    Price,PriceTime,Close,CloseTime,Change,PercentChange,Open,OpenTime,High,HighTime,Low,LowTime,DayVolume,DayVolumeTime,
                    Vwap,ExecutionVolume,Turnover,TradeUnit,MarketCap,
                    EarningsPerShare,Cper,Per,Pbr,YearHighPrice,YearLowPrice,
                    AskSize, Ask, AskTime, AskQuoteFlag, AskMarketSize, AskSize1, AskSize2, AskSize3, AskSize4, AskSize5, AskSize6, AskSize7, AskSize8, AskSize9, AskSize10, Ask1, Ask2, Ask3, Ask4, Ask5, Ask6, Ask7, Ask8, Ask9, Ask10,
                    BidSize, Bid, BidTime, BidQuoteFlag, BidMarketSize, BidSize1, BidSize2, BidSize3, BidSize4, BidSize5, BidSize6, BidSize7, BidSize8, BidSize9, BidSize10, Bid1, Bid2, Bid3, Bid4, Bid5, Bid6, Bid7, Bid8, Bid9, Bid10,
                    UpdateTime)
                    SELECT 
                        Symbol,
                        Exchange,
                        NULL,  -- Price
                        NULL,  -- PriceTime
                        NULL,  -- Close
                        NULL,  -- CloseTime
                        NULL,  -- Change
                        NULL,  -- PercentChange
                        NULL,  -- Open
                        NULL,  -- OpenTime
                        NULL,  -- High
                        NULL,  -- HighTime
                        NULL,  -- Low
                        NULL,  -- LowTime
                        NULL,  -- DayVolume
                        NULL,  -- DayVolumeTime
                        NULL,  -- Vwap
                        NULL,  -- ExecutionVolume
                        NULL,  -- Turnover
                        NULL,  -- TradeUnit
                        NULL,  -- MarketCap
                        NULL,  -- EarningsPerShare
                        NULL,  -- Cper
                        NULL,  -- Per
                        NULL,  -- Pbr
                        NULL,  -- YearHighPrice
                        NULL,  -- YearLowPrice
                        NULL,  -- AskSize
                        NULL,  -- Ask
                        NULL,  -- AskTime
                        NULL,  -- AskQuoteFlag
                        NULL,  -- AskMarketSize
                        NULL,  -- AskSize1
                        NULL,  -- AskSize2
                        NULL,  -- AskSize3
                        NULL,  -- AskSize4
                        NULL,  -- AskSize5
                        NULL,  -- AskSize6
                        NULL,  -- AskSize7
                        NULL,  -- AskSize8
                        NULL,  -- AskSize9
                        NULL,  -- AskSize10
                        NULL,  -- Ask1
                        NULL,  -- Ask2
                        NULL,  -- Ask3
                        NULL,  -- Ask4
                        NULL,  -- Ask5
                        NULL,  -- Ask6
                        NULL,  -- Ask7
                        NULL,  -- Ask8
                        NULL,  -- Ask9
                        NULL,  -- Ask10
                        NULL,  -- BidSize
                        NULL,  -- Bid
                        NULL,  -- BidTime
                        NULL,  -- BidQuoteFlag
                        NULL,  -- BidMarketSize
                        NULL,  -- BidSize1
                        NULL,  -- BidSize2
                        NULL,  -- BidSize3
                        NULL,  -- BidSize4
                        NULL,  -- BidSize5
                        NULL,  -- BidSize6
                        NULL,  -- BidSize7
                        NULL,  -- BidSize8
                        NULL,  -- BidSize9
                        NULL,  -- BidSize10
                        NULL,  -- Bid1
                        NULL,  -- Bid2
                        NULL,  -- Bid3
                        NULL,  -- Bid4
                        NULL,  -- Bid5
                        NULL,  -- Bid6
                        NULL,  -- Bid7
                        NULL,  -- Bid8
                        NULL,  -- Bid9
                        NULL,  -- Bid10
                        datetime('now', 'localtime')
                    FROM TempSymbols;
                    
                    DROP TABLE IF EXISTS TempSymbols;";

                // The whole reset script runs in one call. The TEMP table is visible only on this
                // connection and is dropped at the end of the script, so repeated resets start
                // from an empty TempSymbols.
                await command.ExecuteNonQueryAsync();

                // 初期化済みフラグを設定
                _isInitializedToday = true;
                // The flag is set only after the reset script has succeeded, so a failure in that
                // script leaves later calls free to try the reset again.
                Logger.Info("データベースの値をNULLで初期化しました");

				// スキーマバージョンテーブル作成
				command.CommandText = @"
                    BEGIN;

                    CREATE TABLE IF NOT EXISTS schema_version (
                        version TEXT NOT NULL
                    );

                    DELETE FROM schema_version;

                    INSERT INTO schema_version (version) VALUES ('XXX.XXX.XXX');

                    COMMIT;";

				// The SQL text is rewritten with the current value of _db_version before it runs.
				// The row written to schema_version therefore holds that string, for example
				// 1.0.00.
				command.CommandText = command.CommandText.Replace("XXX.XXX.XXX", _db_version);

				// The version script is an explicit BEGIN…COMMIT block. schema_version is cleared
				// and refilled as one unit and holds exactly one row afterwards, whatever it held
				// before.
				await command.ExecuteNonQueryAsync();

				// 初期化済みフラグを設定
				_isInitializedToday = true;
				Logger.Info("データベースの値をNULLで初期化しました");

				// The finally block still runs after this return and releases the semaphore.
				return;
            }
            catch (Exception ex)
            {
                // A failure in the first script leaves _isInitializedToday false, so a later call
                // retries the reset. A failure in the version script comes after the flag was set,
                // so later calls return early without retrying. In both cases the error is logged
                // and rethrown to the caller.
                Logger.Error("データリセット中にエラーが発生しました", ex);
                throw;
            }
            finally
            {
                // Release is reached only after a successful wait, because the timeout throws
                // before the try block.
                _semaphore.Release();
            }
        }

        /// <summary>
        /// 指定銘柄のみ既存データをNULLリセット（レコードが無い場合は作成）
        /// </summary>
        /// <param name="symbols">重複を除いた(symbol, exchange)ペア</param>
        /// <returns></returns>
        public async Task ResetDataForSymbolsAsync(IEnumerable<(string symbol, string exchange)> symbols)
        {
            // A null sequence is treated as nothing to reset rather than as an error, and no lock
            // is taken.
            if (symbols == null)
            {
                return;
            }

            // Pairs with a blank symbol or exchange are dropped and the rest are trimmed. Distinct
            // then compares the trimmed tuples with ordinal string equality, so (" A", "1") and
            // ("A", "1 ") collapse into a single target ("A", "1"), while ("a", "1") stays a
            // separate target. ToList materialises the result once, so the input is enumerated
            // only here.
            var targets = symbols
                .Where(symbol => !string.IsNullOrWhiteSpace(symbol.symbol) && !string.IsNullOrWhiteSpace(symbol.exchange))
                .Select(symbol => (symbol: symbol.symbol.Trim(), exchange: symbol.exchange.Trim()))
                .Distinct()
                .ToList();

            // If nothing is left after filtering, the method returns before taking the lock, so no
            // connection is opened.
            if (targets.Count == 0)
            {
                return;
            }

            // The per-symbol reset uses the same lock as the batch saves, so it cannot interleave
            // with a flush that is writing the same keys.
            if (!await _semaphore.WaitAsync(TimeSpan.FromSeconds(SEMAPHORE_TIMEOUT_SECONDS)))
            {
                throw new TimeoutException("指定銘柄のデータリセットのためのロック取得がタイムアウトしました");
            }

            try
            {
                using var connection = new SqliteConnection(_connectionString);
                await connection.OpenAsync();

                // All targets are written in one transaction. On an exception the transaction is
                // disposed without a commit and none of the resets take effect.
                // BeginTransactionAsync returns the base DbTransaction type, which is why its
                // result is cast to SqliteTransaction.
                using var transaction = (await connection.BeginTransactionAsync()) as SqliteTransaction
                    ?? throw new InvalidOperationException("SQLiteトランザクションの開始に失敗しました");

                using var command = connection.CreateCommand();
                command.Transaction = transaction;
                // Each execution is an upsert for one pair. A missing key gets a new row that
                // holds only Symbol, Exchange and UpdateTime. An existing row keeps its key and
                // has every market column set to NULL. Unlike ResetDataToNull, rows of other
                // symbols are left untouched, the cache is not cleared, and _isInitializedToday is
                // not changed.
                command.CommandText = @"
                    INSERT INTO MarketData (Symbol, Exchange, UpdateTime)
                    VALUES (@Symbol, @Exchange, datetime('now', 'localtime'))
                    ON CONFLICT(Symbol, Exchange) DO UPDATE SET
                        Price = NULL,
                        PriceTime = NULL,
                        Close = NULL,
                        CloseTime = NULL,
                        Change = NULL,
                        PercentChange = NULL,
                        Open = NULL,
                        OpenTime = NULL,
                        High = NULL,
                        HighTime = NULL,
                        Low = NULL,
                        LowTime = NULL,
                        DayVolume = NULL,
                        DayVolumeTime = NULL,
                        Vwap = NULL,
                        ExecutionVolume = NULL,
                        Turnover = NULL,
                        TradeUnit = NULL,
                        MarketCap = NULL,
                        EarningsPerShare = NULL,
                        Cper = NULL,
                        Per = NULL,
                        Pbr = NULL,
                        YearHighPrice = NULL,
                        YearLowPrice = NULL,
                        AskSize = NULL,
                        Ask = NULL,
                        AskTime = NULL,
                        AskQuoteFlag = NULL,
                        AskMarketSize = NULL,
                        AskSize1 = NULL,
                        AskSize2 = NULL,
                        AskSize3 = NULL,
                        AskSize4 = NULL,
                        AskSize5 = NULL,
                        AskSize6 = NULL,
                        AskSize7 = NULL,
                        AskSize8 = NULL,
                        AskSize9 = NULL,
                        AskSize10 = NULL,
                        Ask1 = NULL,
                        Ask2 = NULL,
                        Ask3 = NULL,
                        Ask4 = NULL,
                        Ask5 = NULL,
                        Ask6 = NULL,
                        Ask7 = NULL,
                        Ask8 = NULL,
                        Ask9 = NULL,
                        Ask10 = NULL,
                        BidSize = NULL,
                        Bid = NULL,
                        BidTime = NULL,
                        BidQuoteFlag = NULL,
                        BidMarketSize = NULL,
                        BidSize1 = NULL,
                        BidSize2 = NULL,
                        BidSize3 = NULL,
                        BidSize4 = NULL,
                        BidSize5 = NULL,
                        BidSize6 = NULL,
                        BidSize7 = NULL,
                        BidSize8 = NULL,
                        BidSize9 = NULL,
                        BidSize10 = NULL,
                        Bid1 = NULL,
                        Bid2 = NULL,
                        Bid3 = NULL,
                        Bid4 = NULL,
                        Bid5 = NULL,
                        Bid6 = NULL,
                        Bid7 = NULL,
                        Bid8 = NULL,
                        Bid9 = NULL,
                        Bid10 = NULL,
                        UpdateTime = datetime('now', 'localtime');";

                // The single command is reused. Its parameters are cleared and rebound for each
                // target, so three targets mean three executions inside the one transaction.
                foreach (var target in targets)
                {
                    command.Parameters.Clear();
                    command.Parameters.AddWithValue("@Symbol", target.symbol);
                    command.Parameters.AddWithValue("@Exchange", target.exchange);
                    await command.ExecuteNonQueryAsync();
                }

                // Other connections see nothing until this commit. The count logged is the number
                // of targets left after filtering, not the length of the input.
                await transaction.CommitAsync();
                Logger.Info($"指定銘柄のデータをNULLで初期化しました: {targets.Count}件");
            }
            catch (Exception ex)
            {
                // The error is logged and rethrown. The using declarations dispose the uncommitted
                // transaction, which leaves every pair as it was.
                Logger.Error("指定銘柄のデータリセット中にエラーが発生しました", ex);
                throw;
            }
            finally
            {
                // The lock is released on success and on failure alike.
                _semaphore.Release();
            }
        }

        #region CacheAction

        /// <summary>
        /// 市場データの更新
        /// </summary>
        /// <param name="data"></param>
        public void UpdateMarketData(MarketData data)
        {
            // The cache key joins Symbol and Exchange with an underscore, so Symbol "A" and
            // Exchange "1" give "A_1". data must not be null, because its members are read here.
            // For a new key, the object passed in becomes the cache entry itself with no copy, and
            // every later update for that key mutates that same instance.
            string dataKey = data.Symbol + "_" + data.Exchange;

            //ConcurrentDictionary はスレッドセーフな Dictionary (https://learn.microsoft.com/ja-jp/dotnet/standard/collections/thread-safe/what-is-a-concurrentdictionary)
            _ = _dataCache.AddOrUpdate(dataKey, data, (_, existingData) =>
            {
				// Priceが更新される場合は、OpenのnullチェックとHigh/Lowの比較処理を実行
				if (data.Price != null)
				{
					// 価格が更新される場合は、始値と高値・安値も更新する
					existingData.Price = data.Price;
					// Open, High and Low are derived from the price only when an entry for the key
					// already exists. The first message for a key is stored exactly as it arrived.
					// Open is filled from a price only while the cached entry has no open yet.
					if (existingData.Open == null)
					{
						existingData.Open = data.Price;
					}
					// Example: with High 100 and Low 95 cached, a price of 102 raises High to 102
					// and leaves Low at 95. A null High is replaced by any price.
					if (existingData.High == null || data.Price > existingData.High)
					{
						existingData.High = data.Price;
					}
					// Continuing the example, a later price of 94 lowers Low to 94 and leaves High
					// at 102. A null Low is replaced by any price.
					if (existingData.Low == null || data.Price < existingData.Low)
					{
						existingData.Low = data.Price;
					}
				}

				// 各フィールドは存在する場合（nullでない場合）にのみ更新
				if (data.Price != null)
                    existingData.Price = data.Price;

                // Each field below is copied only when the incoming value is non-null. A partial
                // push, for instance one carrying only Bid and BidSize, therefore leaves every
                // other cached field as it was.
                if (data.PriceTime != null)
                    existingData.PriceTime = data.PriceTime;

                if (data.Close != null)
                    existingData.Close = data.Close;

                if (data.CloseTime != null)
                    existingData.CloseTime = data.CloseTime;

                if (data.Change != null)
                    existingData.Change = data.Change;

                if (data.PercentChange != null)
                    existingData.PercentChange = data.PercentChange;

                // This overwrite runs after the price-derived Open above, so an Open that the
                // message carries itself wins over the derived one.
                if (data.Open != null)
                    existingData.Open = data.Open;

                if (data.OpenTime != null)
                    existingData.OpenTime = data.OpenTime;

                // Same order for High: a message with Price 102 and High 101 first sets High to
                // 102 through the price step and then to 101 here.
                if (data.High != null)
                    existingData.High = data.High;

                if (data.HighTime != null)
                    existingData.HighTime = data.HighTime;

                // Same order for Low: a Low carried by the message replaces whatever the price
                // comparison chose.
                if (data.Low != null)
                    existingData.Low = data.Low;

                if (data.LowTime != null)
                    existingData.LowTime = data.LowTime;

                // Volume, VWAP, turnover and the valuation fields are plain latest-value fields.
                // Nothing is accumulated across messages; the newest non-null value replaces the
                // cached one.
                if (data.DayVolume != null)
                    existingData.DayVolume = data.DayVolume;

                if (data.DayVolumeTime != null)
                    existingData.DayVolumeTime = data.DayVolumeTime;

                if (data.Vwap != null)
                    existingData.Vwap = data.Vwap;

                if (data.ExecutionVolume != null)
                    existingData.ExecutionVolume = data.ExecutionVolume;

                if (data.Turnover != null)
                    existingData.Turnover = data.Turnover;

                if (data.TradeUnit != null)
                    existingData.TradeUnit = data.TradeUnit;

                if (data.MarketCap != null)
                    existingData.MarketCap = data.MarketCap;

                if (data.EarningsPerShare != null)
                    existingData.EarningsPerShare = data.EarningsPerShare;

                if (data.Cper != null)
                    existingData.Cper = data.Cper;

                if (data.Per != null)
                    existingData.Per = data.Per;

                if (data.Pbr != null)
                    existingData.Pbr = data.Pbr;

                if (data.YearHighPrice != null)
                    existingData.YearHighPrice = data.YearHighPrice;

                if (data.YearLowPrice != null)
                    existingData.YearLowPrice = data.YearLowPrice;

                // The best ask fields are merged one by one, so an AskTime can remain from an
                // earlier message when the newer message carries only Ask.
                if (data.AskSize != null)
                    existingData.AskSize = data.AskSize;

                if (data.Ask != null)
                    existingData.Ask = data.Ask;

                if (data.AskTime != null)
                    existingData.AskTime = data.AskTime;

                if (data.AskQuoteFlag != null)
                    existingData.AskQuoteFlag = data.AskQuoteFlag;

                if (data.AskMarketSize != null)
                    existingData.AskMarketSize = data.AskMarketSize;

                // Levels 1 to 10 of ask size are merged independently. A message that carries only
                // some levels keeps the other levels from earlier messages received since the last
                // flush.
                if (data.AskSize1 != null)
                    existingData.AskSize1 = data.AskSize1;

                if (data.AskSize2 != null)
                    existingData.AskSize2 = data.AskSize2;

                if (data.AskSize3 != null)
                    existingData.AskSize3 = data.AskSize3;

                if (data.AskSize4 != null)
                    existingData.AskSize4 = data.AskSize4;

                if (data.AskSize5 != null)
                    existingData.AskSize5 = data.AskSize5;

                if (data.AskSize6 != null)
                    existingData.AskSize6 = data.AskSize6;

                if (data.AskSize7 != null)
                    existingData.AskSize7 = data.AskSize7;

                if (data.AskSize8 != null)
                    existingData.AskSize8 = data.AskSize8;

                if (data.AskSize9 != null)
                    existingData.AskSize9 = data.AskSize9;

                if (data.AskSize10 != null)
                    existingData.AskSize10 = data.AskSize10;

                // The ten ask price levels follow the same rule as their sizes. A level and its
                // size can come from different messages if only one of them was sent.
                if (data.Ask1 != null)
                    existingData.Ask1 = data.Ask1;

                if (data.Ask2 != null)
                    existingData.Ask2 = data.Ask2;

                if (data.Ask3 != null)
                    existingData.Ask3 = data.Ask3;

                if (data.Ask4 != null)
                    existingData.Ask4 = data.Ask4;

                if (data.Ask5 != null)
                    existingData.Ask5 = data.Ask5;

                if (data.Ask6 != null)
                    existingData.Ask6 = data.Ask6;

                if (data.Ask7 != null)
                    existingData.Ask7 = data.Ask7;

                if (data.Ask8 != null)
                    existingData.Ask8 = data.Ask8;

                if (data.Ask9 != null)
                    existingData.Ask9 = data.Ask9;

                if (data.Ask10 != null)
                    existingData.Ask10 = data.Ask10;

                // The bid side mirrors the ask side: only non-null incoming values replace cached
                // ones.
                if (data.BidSize != null)
                    existingData.BidSize = data.BidSize;

                if (data.Bid != null)
                    existingData.Bid = data.Bid;

                if (data.BidTime != null)
                    existingData.BidTime = data.BidTime;

                if (data.BidQuoteFlag != null)
                    existingData.BidQuoteFlag = data.BidQuoteFlag;

                if (data.BidMarketSize != null)
                    existingData.BidMarketSize = data.BidMarketSize;

                // Bid size levels 1 to 10 are merged independently, in the same way as the ask
                // levels.
                if (data.BidSize1 != null)
                    existingData.BidSize1 = data.BidSize1;

                if (data.BidSize2 != null)
                    existingData.BidSize2 = data.BidSize2;

                if (data.BidSize3 != null)
                    existingData.BidSize3 = data.BidSize3;

                if (data.BidSize4 != null)
                    existingData.BidSize4 = data.BidSize4;

                if (data.BidSize5 != null)
                    existingData.BidSize5 = data.BidSize5;

                if (data.BidSize6 != null)
                    existingData.BidSize6 = data.BidSize6;

                if (data.BidSize7 != null)
                    existingData.BidSize7 = data.BidSize7;

                if (data.BidSize8 != null)
                    existingData.BidSize8 = data.BidSize8;

                if (data.BidSize9 != null)
                    existingData.BidSize9 = data.BidSize9;

                if (data.BidSize10 != null)
                    existingData.BidSize10 = data.BidSize10;

                // The bid price levels are updated independently of the bid size levels.
                if (data.Bid1 != null)
                    existingData.Bid1 = data.Bid1;

                if (data.Bid2 != null)
                    existingData.Bid2 = data.Bid2;

                if (data.Bid3 != null)
                    existingData.Bid3 = data.Bid3;

                if (data.Bid4 != null)
                    existingData.Bid4 = data.Bid4;

                if (data.Bid5 != null)
                    existingData.Bid5 = data.Bid5;

                if (data.Bid6 != null)
                    existingData.Bid6 = data.Bid6;

                if (data.Bid7 != null)
                    existingData.Bid7 = data.Bid7;

                if (data.Bid8 != null)
                    existingData.Bid8 = data.Bid8;

                if (data.Bid9 != null)
                    existingData.Bid9 = data.Bid9;

                if (data.Bid10 != null)
                    existingData.Bid10 = data.Bid10;

                // UpdateTime records when this merge ran, in the process's local time. It is never
                // bound when saving, because the database column is filled by SQLite's own clock,
                // so this value stays in memory only.
                existingData.UpdateTime = DateTime.Now;
                // Returning the mutated instance keeps the same object stored under the key.
                return existingData;
            });
        }

        /// <summary>
        /// キャッシュデータをSQLiteデータベースへバッチ保存（Producer-Consumer実装、非同期）
        /// Task.Delayを使用（Thread.Sleepを使わない設計）
        /// </summary>
        /// <param name="cancellationToken">カンセレーショントークン</param>
        /// <returns></returns>
        private async Task ProcessCacheAsync(CancellationToken cancellationToken)
        {
            // The loop runs until Dispose cancels the token. Each cycle waits first, so the first
            // flush happens one interval after construction.
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    // When the token is cancelled, Delay ends early with an
                    // OperationCanceledException, and the outer catch turns it into a loop exit.
                    await Task.Delay(_batchIntervalMs, cancellationToken);

                    // The two lists grow together: keysToRemove[i] is the key of dataToUpdate[i],
                    // and the restore path below depends on that pairing.
                    var dataToUpdate = new List<MarketData>();
                    var keysToRemove = new List<string>();

                    // The loop takes each entry present now out of the cache. Updates arriving
                    // after this point start a new entry that a later cycle saves.
                    foreach (var kvp in _dataCache)
                    {
                        // Removing while enumerating is allowed on a ConcurrentDictionary. If a
                        // key is already gone when TryRemove runs, that entry is simply not part
                        // of this batch.
                        if (_dataCache.TryRemove(kvp.Key, out var taken))
                        {
                            dataToUpdate.Add(taken);
                            keysToRemove.Add(kvp.Key);
                        }
                    }

                    // An empty cache skips the save, so an idle interval takes no lock and opens
                    // no connection.
                    if (dataToUpdate.Count > 0)
                    {
                        // 銘柄タイプごとに件数集計して、情報ログだけに出力する
                        var groupedData = dataToUpdate
                            .GroupBy(d => GetDataTypeName(d.Symbol))
                            .ToDictionary(g => g.Key, g => g.ToList());

                        // The per-type counts are built before saving and are used only in the
                        // success log, for example "株式: 120件, 指数(TOPIX): 1件".
                        List<string> summary = groupedData.Select(g => $"{g.Key}: {g.Value.Count}件").ToList();

                        // データベースに保存
                        try
                        {
                            // SaveBatchAsync writes the batch in one transaction. It either
                            // commits every keyed entry or rolls back and throws.
                            await SaveBatchAsync(dataToUpdate);
                        }
                        catch
                        {
                            // If the save throws, every taken entry goes back into the cache with
                            // any newer values merged over it, so the next cycle saves it again.
                            for (int i = 0; i < keysToRemove.Count; i++)
                            {
                                // Restore example: the batch held Price 100 for key K, and during
                                // the failed save a new update with Bid 99 created a fresh K
                                // entry. TryRemove takes that newer entry out, UpdateMarketData
                                // puts the old object back as K, and merging the newer entry
                                // applies Bid 99 and its other non-null fields on top. Newer
                                // values win, and older ones fill the gaps.
                                _ = _dataCache.TryRemove(keysToRemove[i], out var newer);
                                UpdateMarketData(dataToUpdate[i]);
                                if (newer != null)
                                {
                                    UpdateMarketData(newer);
                                }
                            }
                            // Rethrowing skips the success count and log. The outer catch logs the
                            // error, and the next cycle retries the restored entries after another
                            // interval.
                            throw;
                        }
                        // The running total grows only after a save that did not throw.
                        _totalProcessedCount += dataToUpdate.Count;
                        Logger.Info($"バッチ処理完了: {dataToUpdate.Count}件保存 ({string.Join(", ", summary)}), 累計{_totalProcessedCount}件");
                    }
                }
                catch (OperationCanceledException)
                {
                    // Cancellation is the only way out of the loop. Any other exception is logged
                    // below, and the loop continues with the next interval.
                    break;
                }
                catch (Exception ex)
                {
                    // A failed cycle is logged but does not stop the background task, so saving
                    // resumes on the next interval.
                    Logger.Error("バッチ処理でエラーが発生しました", ex);
                }
            }
        }

        /// <summary>
        /// kabucomのsymspecから対して、銘柄タイプ判別文字列を返す
        /// </summary>
        /// <param name="symbol"></param>
        /// <returns></returns>
        private string GetDataTypeName(string symbol)
        {
            // The symbol is classified by its leading characters, for instance one beginning with
            // 1005 is labelled 先物(TOPIX). Any symbol that matches none of these prefixes is
            // labelled 株式. The label only groups the counts in log messages, so changing it does
            // not affect what is stored. symbol must not be null, because StartsWith is called on
            // it.
            if (symbol.StartsWith("1000"))
                return "指数(日経平均)";
            else if (symbol.StartsWith("1001"))
                return "指数(TOPIX)";
            else if (symbol.StartsWith("1007"))
                return "指数(グロース250)";
            else if (symbol.StartsWith("1010"))
                return "指数(東証スタンダード市場TOP20)";
            else if (symbol.StartsWith("1011"))
                return "指数(東証グロース市場Core)";
            else if (symbol.StartsWith("1012"))
                return "指数(東証プライム)";
            else if (symbol.StartsWith("1013"))
                return "指数(東証スタンダード)";
            else if (symbol.StartsWith("1014"))
                return "指数(東証グロース)";
            else if (symbol.StartsWith("1003"))
                return "先物(日経225)";
            else if (symbol.StartsWith("1004"))
                return "先物(日経225mini)";
            else if (symbol.StartsWith("1005"))
                return "先物(TOPIX)";
            else if (symbol.StartsWith("1006"))
                return "先物(TOPIXmini)";
            else if (symbol.StartsWith("1008"))
                return "先物(日経225micro)";
            else
                return "株式";
        }

        /// <summary>
        /// データベースに、指定した市場データを1トランザクションで一括挿入する
        /// タイムアウトを30sに設定
        /// </summary>
        /// <param name="batch"></param>
        /// <returns></returns>
        private async Task SaveBatchAsync(List<MarketData> batch)
        {
            // SaveBatchAsync is called both by the background loop and by Dispose, and the
            // semaphore keeps those calls and the reset methods from writing at the same time. A
            // timeout throws before anything is written, which the loop handles as a failed save
            // by restoring the batch.
            if (!await _semaphore.WaitAsync(TimeSpan.FromSeconds(SEMAPHORE_TIMEOUT_SECONDS)))
            {
                throw new TimeoutException("データ保存のためのロック取得がタイムアウトしました");
            }

            try
            {
                // 銘柄タイプごとに件数集計して、情報ログだけに出力する
                var groupedData = batch
                    .GroupBy(d => GetDataTypeName(d.Symbol))
                    .ToDictionary(g => g.Key, g => g.ToList());

                // The summary is computed before the connection opens and is used only in the
                // commit log.
                List<string> summary = groupedData.Select(g => $"{g.Key}: {g.Value.Count}件").ToList();

                // A new connection is opened for each batch, and it is disposed when this block
                // ends, after the commit or the rollback.
                using var connection = new SqliteConnection(_connectionString);
                await connection.OpenAsync();

                // One transaction covers the whole batch, so all of its upserts are committed
                // together.
                using var transaction = (await connection.BeginTransactionAsync()) as SqliteTransaction ??
                    throw new InvalidOperationException("SQLiteトランザクションの開始に失敗しました");
                // Any exception from binding or executing a row, or from the commit, reaches the
                // catch below, which rolls back the whole batch.
                try
                {
                    using var command = connection.CreateCommand();
                    command.Transaction = transaction;
                    // Insert-or-overwrite keyed by (Symbol, Exchange). On conflict every market
                    // column is set from the bound parameters. A field that is null in the batch
                    // entry therefore becomes NULL in the row instead of keeping its stored value.
                    // UpdateTime comes from SQLite's local clock at write time.
                    command.CommandText = @"
                        INSERT INTO MarketData 
                        (Symbol, Exchange, Price, PriceTime, Close, CloseTime, Change, PercentChange,Open, OpenTime, High, HighTime, Low, LowTime, DayVolume, DayVolumeTime, 
                        Vwap, ExecutionVolume, Turnover, TradeUnit, MarketCap, EarningsPerShare, 
                        Cper, Per, Pbr, YearHighPrice, YearLowPrice,
                        AskSize, Ask, AskTime, AskQuoteFlag, AskMarketSize, AskSize1, AskSize2, AskSize3, AskSize4, AskSize5, AskSize6, AskSize7, AskSize8, AskSize9, AskSize10, Ask1, Ask2, Ask3, Ask4, Ask5, Ask6, Ask7, Ask8, Ask9, Ask10,
                        BidSize, Bid, BidTime, BidQuoteFlag, BidMarketSize, BidSize1, BidSize2, BidSize3, BidSize4, BidSize5, BidSize6, BidSize7, BidSize8, BidSize9, BidSize10, Bid1, Bid2, Bid3, Bid4, Bid5, Bid6, Bid7, Bid8, Bid9, Bid10,
                        UpdateTime)
                        VALUES 
                        (@Symbol, @Exchange, @Price, @PriceTime, @Close, @CloseTime, @Change, @PercentChange,@Open, @OpenTime, @High, @HighTime, @Low, @LowTime, @DayVolume, @DayVolumeTime,
                        @Vwap, @ExecutionVolume, @Turnover, @TradeUnit, @MarketCap, @EarningsPerShare,
                        @Cper, @Per, @Pbr, @YearHighPrice, @YearLowPrice,
						@AskSize, @Ask, @AskTime,@AskQuoteFlag,@AskMarketSize, @AskSize1, @AskSize2, @AskSize3, @AskSize4, @AskSize5, @AskSize6, @AskSize7, @AskSize8, @AskSize9, @AskSize10, @Ask1, @Ask2, @Ask3, @Ask4, @Ask5, @Ask6, @Ask7, @Ask8, @Ask9, @Ask10,
						@BidSize, @Bid, @BidTime,@BidQuoteFlag,@BidMarketSize, @BidSize1, @BidSize2, @BidSize3, @BidSize4, @BidSize5, @BidSize6, @BidSize7, @BidSize8, @BidSize9, @BidSize10, @Bid1, @Bid2, @Bid3, @Bid4, @Bid5, @Bid6, @Bid7, @Bid8, @Bid9, @Bid10,
                        datetime('now', 'localtime'))
                        ON CONFLICT(Symbol, Exchange) DO UPDATE SET
                            Price = @Price,
                            PriceTime = @PriceTime,
                            Close = @Close,
                            CloseTime = @CloseTime,
                            Change = @Change,
                            PercentChange = @PercentChange,
                            Open = @Open,
                            OpenTime = @OpenTime,
                            High = @High,
                            HighTime = @HighTime,
                            Low = @Low,
                            LowTime = @LowTime,
                            DayVolume = @DayVolume,
                            DayVolumeTime = @DayVolumeTime,
                            Vwap = @Vwap,
                            ExecutionVolume = @ExecutionVolume,
                            Turnover = @Turnover,
                            TradeUnit = @TradeUnit,
                            MarketCap = @MarketCap,
                            EarningsPerShare = @EarningsPerShare,
                            Cper = @Cper,
                            Per = @Per,
                            Pbr = @Pbr,
                            YearHighPrice = @YearHighPrice,
                            YearLowPrice = @YearLowPrice,
                            AskSize = @AskSize,
                            Ask = @Ask,
                            AskTime = @AskTime,
                            AskQuoteFlag = @AskQuoteFlag,
							AskMarketSize = @AskMarketSize,
							AskSize1 = @AskSize1,
							AskSize2 = @AskSize2,
							AskSize3 = @AskSize3,
							AskSize4 = @AskSize4,
							AskSize5 = @AskSize5,
							AskSize6 = @AskSize6,
							AskSize7 = @AskSize7,
							AskSize8 = @AskSize8,
							AskSize9 = @AskSize9,
							AskSize10 = @AskSize10,
							Ask1 = @Ask1,
							Ask2 = @Ask2,
							Ask3 = @Ask3,
							Ask4 = @Ask4,
							Ask5 = @Ask5,
							Ask6 = @Ask6,
							Ask7 = @Ask7,
							Ask8 = @Ask8,
							Ask9 = @Ask9,
							Ask10 = @Ask10,
                            BidSize = @BidSize,
                            Bid = @Bid,
                            BidTime = @BidTime,
                            BidQuoteFlag = @BidQuoteFlag,
							BidMarketSize = @BidMarketSize,
							BidSize1 = @BidSize1,
							BidSize2 = @BidSize2,
							BidSize3 = @BidSize3,
							BidSize4 = @BidSize4,
							BidSize5 = @BidSize5,
							BidSize6 = @BidSize6,
							BidSize7 = @BidSize7,
							BidSize8 = @BidSize8,
							BidSize9 = @BidSize9,
							BidSize10 = @BidSize10,
							Bid1 = @Bid1,
							Bid2 = @Bid2,
							Bid3 = @Bid3,
							Bid4 = @Bid4,
							Bid5 = @Bid5,
							Bid6 = @Bid6,
							Bid7 = @Bid7,
							Bid8 = @Bid8,
							Bid9 = @Bid9,
							Bid10 = @Bid10,
                            UpdateTime = datetime('now', 'localtime');";

                    // 共通の値追加処理（型パラメータ対応）
                    // ※値がnullの場合は明示的に DBNull.Value を使う必要がある
                    void AddParam<T>(string paramName, T value)
                    {
                        // The local function captures command, so each call adds to the parameter
                        // set of the row currently being bound. The generic parameter lets
                        // nullable numbers and EncryptPrice results share one helper.
                        command.Parameters.AddWithValue(paramName, value == null ? (object)DBNull.Value : (object)value);
                    }

                    // Rows execute one by one on the same command inside the transaction, so a
                    // batch of 500 entries means 500 executions but only one commit.
                    foreach (var data in batch)
                    {
                        //コマンドのパラメータをクリア
                        command.Parameters.Clear();

                        try
                        {
                            // NULLチェックを追加
                            if (string.IsNullOrEmpty(data.Symbol) || string.IsNullOrEmpty(data.Exchange))
                            {
                                // An entry without a key cannot be stored, so it is logged and
                                // skipped while the rest of the batch is still saved.
                                Logger.Error("Symbol または Exchange が null または空です。", null);
                                continue;
                            }

                            // Symbol and Exchange are bound without passing through EncryptPrice,
                            // so the conflict key and any lookup by symbol work on the plain
                            // values.
                            command.Parameters.AddWithValue("@Symbol", data.Symbol);
                            command.Parameters.AddWithValue("@Exchange", data.Exchange);

                            // SQLiteにセットする値を暗号化するか
                            bool encrypt_physical = true; // true: 暗号化、false: 非暗号化

                            // 値が暗号化する必要があるなら暗号化する
                            // 補足：暗号化はSQLiteレベルで行い、UI上は平文を取り扱う
                            if (encrypt_physical)
                            {
                                // Every market field, including the time, size and quote-flag
                                // fields, is bound as the result of EncryptPrice rather than as
                                // the raw number, and AddParam turns a null result into DBNull.
                                // The cached MarketData object itself is not modified.
                                AddParam("@Price", EncryptPrice(data.Price));
                                AddParam("@PriceTime", EncryptPrice(data.PriceTime));
                                AddParam("@Close", EncryptPrice(data.Close));
                                AddParam("@CloseTime", EncryptPrice(data.CloseTime));
                                AddParam("@Change", EncryptPrice(data.Change));
                                AddParam("@PercentChange", EncryptPrice(data.PercentChange));
                                AddParam("@Open", EncryptPrice(data.Open));
                                AddParam("@OpenTime", EncryptPrice(data.OpenTime));
                                AddParam("@High", EncryptPrice(data.High));
                                AddParam("@HighTime", EncryptPrice(data.HighTime));
                                AddParam("@Low", EncryptPrice(data.Low));
                                AddParam("@LowTime", EncryptPrice(data.LowTime));
                                AddParam("@DayVolume", EncryptPrice(data.DayVolume));
                                AddParam("@DayVolumeTime", EncryptPrice(data.DayVolumeTime));
                                AddParam("@Vwap", EncryptPrice(data.Vwap));
                                AddParam("@ExecutionVolume", EncryptPrice(data.ExecutionVolume));
                                AddParam("@Turnover", EncryptPrice(data.Turnover));
                                AddParam("@TradeUnit", EncryptPrice(data.TradeUnit));
                                AddParam("@MarketCap", EncryptPrice(data.MarketCap));
                                AddParam("@EarningsPerShare", EncryptPrice(data.EarningsPerShare));
                                AddParam("@Cper", EncryptPrice(data.Cper));
                                AddParam("@Per", EncryptPrice(data.Per));
                                AddParam("@Pbr", EncryptPrice(data.Pbr));
                                AddParam("@YearHighPrice", EncryptPrice(data.YearHighPrice));
                                AddParam("@YearLowPrice", EncryptPrice(data.YearLowPrice));
                                AddParam("@AskSize", EncryptPrice(data.AskSize));
                                AddParam("@Ask", EncryptPrice(data.Ask));
                                AddParam("@AskTime", EncryptPrice(data.AskTime));
                                AddParam("@AskQuoteFlag", EncryptPrice(data.AskQuoteFlag));
                                AddParam("@AskMarketSize", EncryptPrice(data.AskMarketSize));
                                AddParam("@AskSize1", EncryptPrice(data.AskSize1));
                                AddParam("@AskSize2", EncryptPrice(data.AskSize2));
                                AddParam("@AskSize3", EncryptPrice(data.AskSize3));
                                AddParam("@AskSize4", EncryptPrice(data.AskSize4));
                                AddParam("@AskSize5", EncryptPrice(data.AskSize5));
                                AddParam("@AskSize6", EncryptPrice(data.AskSize6));
                                AddParam("@AskSize7", EncryptPrice(data.AskSize7));
                                AddParam("@AskSize8", EncryptPrice(data.AskSize8));
                                AddParam("@AskSize9", EncryptPrice(data.AskSize9));
                                AddParam("@AskSize10", EncryptPrice(data.AskSize10));
                                AddParam("@Ask1", EncryptPrice(data.Ask1));
                                AddParam("@Ask2", EncryptPrice(data.Ask2));
                                AddParam("@Ask3", EncryptPrice(data.Ask3));
                                AddParam("@Ask4", EncryptPrice(data.Ask4));
                                AddParam("@Ask5", EncryptPrice(data.Ask5));
                                AddParam("@Ask6", EncryptPrice(data.Ask6));
                                AddParam("@Ask7", EncryptPrice(data.Ask7));
                                AddParam("@Ask8", EncryptPrice(data.Ask8));
                                AddParam("@Ask9", EncryptPrice(data.Ask9));
                                AddParam("@Ask10", EncryptPrice(data.Ask10));
                                AddParam("@BidSize", EncryptPrice(data.BidSize));
                                AddParam("@Bid", EncryptPrice(data.Bid));
                                AddParam("@BidTime", EncryptPrice(data.BidTime));
                                AddParam("@BidQuoteFlag", EncryptPrice(data.BidQuoteFlag));
                                AddParam("@BidMarketSize", EncryptPrice(data.BidMarketSize));
                                AddParam("@BidSize1", EncryptPrice(data.BidSize1));
                                AddParam("@BidSize2", EncryptPrice(data.BidSize2));
                                AddParam("@BidSize3", EncryptPrice(data.BidSize3));
                                AddParam("@BidSize4", EncryptPrice(data.BidSize4));
                                AddParam("@BidSize5", EncryptPrice(data.BidSize5));
                                AddParam("@BidSize6", EncryptPrice(data.BidSize6));
                                AddParam("@BidSize7", EncryptPrice(data.BidSize7));
                                AddParam("@BidSize8", EncryptPrice(data.BidSize8));
                                AddParam("@BidSize9", EncryptPrice(data.BidSize9));
                                AddParam("@BidSize10", EncryptPrice(data.BidSize10));
                                AddParam("@Bid1", EncryptPrice(data.Bid1));
                                AddParam("@Bid2", EncryptPrice(data.Bid2));
                                AddParam("@Bid3", EncryptPrice(data.Bid3));
                                AddParam("@Bid4", EncryptPrice(data.Bid4));
                                AddParam("@Bid5", EncryptPrice(data.Bid5));
                                AddParam("@Bid6", EncryptPrice(data.Bid6));
                                AddParam("@Bid7", EncryptPrice(data.Bid7));
                                AddParam("@Bid8", EncryptPrice(data.Bid8));
                                AddParam("@Bid9", EncryptPrice(data.Bid9));
                                AddParam("@Bid10", EncryptPrice(data.Bid10));
                            }
                            else
                            {
                                AddParam("@Price", data.Price);
                                AddParam("@PriceTime", data.PriceTime);
                                AddParam("@Close", data.Close);
                                AddParam("@CloseTime", data.CloseTime);
                                AddParam("@Change", data.Change);
                                AddParam("@PercentChange", data.PercentChange);
                                AddParam("@Open", data.Open);
                                AddParam("@OpenTime", data.OpenTime);
                                AddParam("@High", data.High);
                                AddParam("@HighTime", data.HighTime);
                                AddParam("@Low", data.Low);
                                AddParam("@LowTime", data.LowTime);
                                AddParam("@DayVolume", data.DayVolume);
                                AddParam("@DayVolumeTime", data.DayVolumeTime);
                                AddParam("@Vwap", data.Vwap);
                                AddParam("@ExecutionVolume", data.ExecutionVolume);
                                AddParam("@Turnover", data.Turnover);
                                AddParam("@TradeUnit", data.TradeUnit);
                                AddParam("@MarketCap", data.MarketCap);
                                AddParam("@EarningsPerShare", data.EarningsPerShare);
                                AddParam("@Cper", data.Cper);
                                AddParam("@Per", data.Per);
                                AddParam("@Pbr", data.Pbr);
                                AddParam("@YearHighPrice", data.YearHighPrice);
                                AddParam("@YearLowPrice", data.YearLowPrice);
                                AddParam("@AskSize", data.AskSize);
                                AddParam("@Ask", data.Ask);
                                AddParam("@AskTime", data.AskTime);
                                AddParam("@AskQuoteFlag", data.AskQuoteFlag);
                                AddParam("@AskMarketSize", data.AskMarketSize);
                                AddParam("@AskSize1", data.AskSize1);
                                AddParam("@AskSize2", data.AskSize2);
                                AddParam("@AskSize3", data.AskSize3);
                                AddParam("@AskSize4", data.AskSize4);
                                AddParam("@AskSize5", data.AskSize5);
                                AddParam("@AskSize6", data.AskSize6);
                                AddParam("@AskSize7", data.AskSize7);
                                AddParam("@AskSize8", data.AskSize8);
                                AddParam("@AskSize9", data.AskSize9);
                                AddParam("@AskSize10", data.AskSize10);
                                AddParam("@Ask1", data.Ask1);
                                AddParam("@Ask2", data.Ask2);
                                AddParam("@Ask3", data.Ask3);
                                AddParam("@Ask4", data.Ask4);
                                AddParam("@Ask5", data.Ask5);
                                AddParam("@Ask6", data.Ask6);
                                AddParam("@Ask7", data.Ask7);
                                AddParam("@Ask8", data.Ask8);
                                AddParam("@Ask9", data.Ask9);
                                AddParam("@Ask10", data.Ask10);
                                AddParam("@BidSize", data.BidSize);
                                AddParam("@Bid", data.Bid);
                                AddParam("@BidTime", data.BidTime);
                                AddParam("@BidQuoteFlag", data.BidQuoteFlag);
                                AddParam("@BidMarketSize", data.BidMarketSize);
                                AddParam("@BidSize1", data.BidSize1);
                                AddParam("@BidSize2", data.BidSize2);
                                AddParam("@BidSize3", data.BidSize3);
                                AddParam("@BidSize4", data.BidSize4);
                                AddParam("@BidSize5", data.BidSize5);
                                AddParam("@BidSize6", data.BidSize6);
                                AddParam("@BidSize7", data.BidSize7);
                                AddParam("@BidSize8", data.BidSize8);
                                AddParam("@BidSize9", data.BidSize9);
                                AddParam("@BidSize10", data.BidSize10);
                                AddParam("@Bid1", data.Bid1);
                                AddParam("@Bid2", data.Bid2);
                                AddParam("@Bid3", data.Bid3);
                                AddParam("@Bid4", data.Bid4);
                                AddParam("@Bid5", data.Bid5);
                                AddParam("@Bid6", data.Bid6);
                                AddParam("@Bid7", data.Bid7);
                                AddParam("@Bid8", data.Bid8);
                                AddParam("@Bid9", data.Bid9);
                                AddParam("@Bid10", data.Bid10);
                            }

                            // The row is written here. Its effect stays inside the transaction
                            // until the commit.
                            await command.ExecuteNonQueryAsync();
                        }
                        catch (Exception ex)
                        {
                            // The failing key is logged and the exception is rethrown so the outer
                            // catch rolls back. One failing row therefore keeps every row of this
                            // batch from being committed.
                            Logger.Error($"データ処理エラー - Symbol: {data.Symbol}, Exchange: {data.Exchange}, Error: {ex.Message}", null);
                            throw;
                        }
                    }

                    // The commit makes all executed upserts visible at once. The count logged is
                    // the size of the batch passed in.
                    await transaction.CommitAsync();
                    Logger.Info($"DB更新完了: {batch.Count}件 ({string.Join(", ", summary)})");
                }
                catch (Exception ex)
                {
                    Logger.Error($"データベース更新エラー: {ex.Message}", null);
                    // The transaction is rolled back on any row failure or commit failure. The
                    // exception is rethrown so ProcessCacheAsync puts the batch back into the cache.
                    await transaction.RollbackAsync();
                    throw;
                }
            }
            finally
            {
                // Released on every path after the lock was obtained, including after a rollback,
                // so a failed save does not block the next cycle or Dispose.
                _semaphore.Release();
            }
        }

        #endregion CacheAction

        #region 終了処理

        /// <summary>
        /// 終了処理
        /// </summary>
        public void Dispose()
        {
            // The shutdown order matters: cancel the loop, wait for its current cycle to end, and
            // only then flush the leftovers, so the final save sees whatever the loop did not
            // drain.
            try
            {
                Logger.Info("リポジトリの終了処理を開始します");
                // Cancelling ends the loop's Delay at once. A save that is already running is not
                // given the token and finishes first.
                _cancellationTokenSource.Cancel();

                // 30秒のタイムアウトを設定して処理スレッドの終了を待つ
                if (!_processingTask.Wait(TimeSpan.FromSeconds(30)))
                {
                    // On timeout shutdown continues anyway, and the leftover flush below may then
                    // wait on the semaphore that the running cycle still holds.
                    Logger.Error("処理タスクの終了待機がタイムアウトしました", null);
                }

                // キャッシュに残っているデータを保存
                var remainingData = new List<MarketData>();
                // Entries are read, not removed, so every value present at this point goes into
                // one final batch.
                foreach (var kvp in _dataCache)
                {
                    remainingData.Add(kvp.Value);
                }

                // With an empty cache nothing is written and no lock is taken.
                if (remainingData.Count > 0)
                {
                    Logger.Info($"残りの{remainingData.Count}件のデータを保存します");
                    // 最大30秒まで待つ
                    var saveTask = SaveBatchAsync(remainingData);
                    // WhenAny against a 30-second Delay bounds the final save, and .Result blocks
                    // the disposing thread until one of the two tasks finishes. The save task is
                    // not cancelled when the delay wins.
                    if (Task.WhenAny(saveTask, Task.Delay(TimeSpan.FromSeconds(30))).Result != saveTask)
                    {
                        Logger.Error("最終データ保存がタイムアウトしました", null);
                    }
                    else
                    {
                        // The final batch is added to the running total only when the save task
                        // finished inside the 30 seconds.
                        _totalProcessedCount += remainingData.Count;
                        Logger.Info($"終了処理完了: 累計{_totalProcessedCount}件処理");
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors during shutdown are logged and not rethrown, so this block does not pass
                // them to the caller of Dispose.
                Logger.Error("リポジトリの終了処理でエラーが発生しました", ex);
            }
            finally
            {
                // The token source and the semaphore are disposed on every path. The semaphore is
                // static, so this disposes the lock shared by all instances of the class.
                _cancellationTokenSource.Dispose();
                _semaphore.Dispose();
            }
        }

        #endregion 終了処理
    }
}
