    /*
     * Ends the whole process when client activity stops or changes, by polling a locks directory
     * every 10 seconds. The constructor exits at once if installer.lock was written in the last 5
     * minutes. Otherwise each tick of MonitorClients checks, in order, a fresh installer lock, the
     * presence of other *.lock files, the content of a recently written one against
     * Globals._recvTickers, whether all of them are stale, and the stock and futures receive times
     * that NotifyPriceReceived and NotifyFuturesReceived refresh. Every exit from a tick goes
     * through Terminate, which stops the timer, runs the cleanup action and calls
     * Environment.Exit(0).
     */
    using System;
    using System.IO;
    using System.Threading;
    using System.Timers;
    using System.Linq;

    namespace kabucomRecv
    {
        public class ClientMonitor : IDisposable
        {
            private readonly System.Timers.Timer _monitorTimer;
            private readonly string _locksDirectoryPath;
            private readonly string _installerLockPath;
            private readonly Action _cleanupAction;
            private bool _disposed;
            /// <summary>
            /// Static so feeds can report without a monitor reference; both start at type
            /// initialisation, so feeds that never report still get 15 seconds measured from then.
            /// </summary>
            private static DateTime LastPriceReceivedTime = DateTime.UtcNow;
            private static DateTime LastFuturesReceivedTime = DateTime.UtcNow;

            /// <summary>
            /// Called for each received stock update; MonitorClients exits once more than 15
            /// seconds pass without one.
            /// </summary>
            public static void NotifyPriceReceived()
            {
                LastPriceReceivedTime = DateTime.UtcNow;
            }
            
            public static void NotifyFuturesReceived()
            {
                LastFuturesReceivedTime = DateTime.UtcNow;
            }
            
            /// <summary>
            /// Creates the directory if it is missing, then returns true only when installer.lock
            /// was written less than 5 minutes ago: 3 minutes ago gives true, 6 minutes gives
            /// false.
            /// </summary>
            public static bool IsInstallerLockActive(string locksDirectoryPath)
            {
                // ディレクトリの存在確認
                if (!Directory.Exists(locksDirectoryPath))
                {
                    Directory.CreateDirectory(locksDirectoryPath);
                }
            
                var installerLockPath = Path.Combine(locksDirectoryPath, "installer.lock");
            
                // インストーラーのロックファイル存在確認
                if (File.Exists(installerLockPath))
                {
                    var lastModified = File.GetLastWriteTimeUtc(installerLockPath);
                    // 5分以内に更新されたロックファイルが存在すれば、インストーラーが実行中とみなす
                    if ((DateTime.UtcNow - lastModified).TotalMinutes < 5)
                    {
                        return true;
                    }
                }
            
                return false;
            }

            public ClientMonitor(Action cleanupAction, string appDataFolderName = "renvarix")
            {
                // Rejects a null action because both the early exit below and Terminate invoke it.
                _cleanupAction = cleanupAction ?? throw new ArgumentNullException(nameof(cleanupAction));
            
                _locksDirectoryPath = Globals._locksDirectoryPath;
                _installerLockPath = Path.Combine(_locksDirectoryPath, "installer.lock");
                // Same 5-minute test as IsInstallerLockActive, but on a match it runs the cleanup
                // and exits from inside the constructor, so the timer is never started.
                if (File.Exists(_installerLockPath))
                {
                    var lastModified = File.GetLastWriteTimeUtc(_installerLockPath);
                    if ((DateTime.UtcNow - lastModified).TotalMinutes < 5)
                    {
                        Logger.Info("Installer lock is active and recently updated. Application will exit.");
                        _cleanupAction.Invoke();
                        System.Environment.Exit(0);
                    }
                }

                // 10000 ms with AutoReset, so MonitorClients runs about every 10 seconds on a
                // thread-pool thread until Terminate or Dispose stops it.
                _monitorTimer = new System.Timers.Timer(10000);
                _monitorTimer.Elapsed += MonitorClients;
                _monitorTimer.AutoReset = true;
                _monitorTimer.Start();
            }

            private void MonitorClients(object sender, ElapsedEventArgs e)
            {
                try
                {
                         // A fresh installer lock is checked before any client lock and takes
                         // priority over every other exit reason.
                         if(File.Exists(_installerLockPath)) {
                            DateTime lockFileLastModified = File.GetLastWriteTimeUtc(_installerLockPath);
                            TimeSpan timeSinceLockFileUpdate = DateTime.UtcNow - lockFileLastModified;

                            if (timeSinceLockFileUpdate.TotalMinutes < 5) {
                                Logger.Info("Installer lock detected during runtime. Application will exit.");
                                Terminate();
                                return;
                            }
                }    

                    // .lock拡張子を持つすべてのファイルを取得
                    var allLockFiles = Directory.GetFiles(_locksDirectoryPath, "*.lock")
                    .Where(file => !Path.GetFileName(file).Equals("installer.lock", StringComparison.OrdinalIgnoreCase))
                    .ToArray();
                // installer.lock is filtered out above, so this counts only client lock files;
                // with none left the process exits.
                if (allLockFiles.Length == 0)
                    {
                        Logger.Info("No lock files found. Application will exit.");
                        Terminate();
                        return;
                    }

                    // 有効なロックファイルが存在するかチェック
                    bool hasActiveLocks = false;
                    string currentRecvTickers = "";
                    // A file counts as active when written in the last 30 seconds; the loop stops
                    // at the first such file, so only its content is read, and an empty read
                    // leaves currentRecvTickers empty.
                    foreach (var file in allLockFiles)
                    {
                        DateTime lastModifiedTime = File.GetLastWriteTimeUtc(file);
                        if ((DateTime.UtcNow - lastModifiedTime).TotalSeconds < 30)
                        {
                            hasActiveLocks = true;
                            // ロックファイルの読み書き競合を避けるために、少し待ってから複数回試行する
                            string content = Globals.ReadFileSafely(file, 5, 100);
                            if (string.IsNullOrEmpty(content))
                            {
                                break;
                            }
                            if (!string.IsNullOrEmpty(currentRecvTickers))
                                currentRecvTickers += ",";
                            currentRecvTickers += content;                            
                            break;
                        }
                    }
                    // "*" is the value used when no content was read, so the comparison below
                    // always has a non-empty current value.
                    if(currentRecvTickers == "")
                    {
                        currentRecvTickers = "*";
                    }
                    // With a stored value, any difference exits: stored A,B against content A,C
                    // exits, and so does the "*" set when no lock was active, unless the stored
                    // value is also "*".
                    if(Globals._recvTickers != "" && currentRecvTickers != Globals._recvTickers){
                        Logger.Info("受信内容が変化したので終了");
                        Terminate();                        
                    }

                    // ロックファイルが存在するが、全て期限切れの場合、クリーンアップと終了
                    if (!hasActiveLocks && allLockFiles.Length > 0)
                    {
                        Logger.Info("All lock files are expired. Cleaning up locks and exiting.");

                        // 期限切れのロックファイルを削除
                        foreach (var file in allLockFiles)
                        {
                            try
                            {
                                File.Delete(file);
                            }
                            catch (Exception cleanupErr)
                            {
                                Logger.Info("Error deleting lock file: " + cleanupErr.Message);
                            }
                        }

                        Terminate();
                    }
                    
                    // With a 10-second tick, a silent feed is noticed between 15 and about 25
                    // seconds after its last notification.
                    if(DateTime.UtcNow - LastPriceReceivedTime > TimeSpan.FromSeconds(15)) {
                        Logger.Info("株式受信が規定時間なかったので終了.");
                        Terminate();
                    }
                    if(DateTime.UtcNow - LastFuturesReceivedTime > TimeSpan.FromSeconds(15)) {
                        Logger.Info("先物受信が規定時間なかったので終了.");
                        Terminate();
                    }                    
                }
                catch (Exception ex)
                {
                    // Any failure in a tick, such as GetFiles on a missing locks directory, is
                    // treated as a reason to exit.
                    Logger.Info("Error in client monitoring: " + ex.Message);
                    Terminate();
                }
            }

            /// <summary>
            /// The timer is stopped first so no new ticks are raised while cleanup runs; a cleanup
            /// exception is only logged and the exit still follows, always with code 0.
            /// </summary>
            private void Terminate()
            {
                // タイマー停止
                _monitorTimer.Stop();

                try
                {
                    _cleanupAction?.Invoke();
                }
                catch (Exception ex)
                {
                    Logger.Info("Error during cleanup: " + ex.Message);
                }

                System.Environment.Exit(0);
            }

            // Disposeメソッドはクリーンアップに使用する.
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// The _disposed flag makes repeat calls harmless; only the timer is released here, and
            /// the cleanup action is not run.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (!_disposed)
                {
                    if (disposing)
                    {
                        _monitorTimer.Stop();
                        _monitorTimer.Dispose();
                    }
                    _disposed = true;
                }
            }
        }
    }
