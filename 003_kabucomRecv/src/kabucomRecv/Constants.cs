/*
 * Translates index and futures symbols into an (Id, Name) pair through two fixed tables, and keeps
 * a process-wide cache of a security type per futures symbol. The tables are separate, so the same
 * symbol can mean different things: "101" gives Id "1000" as an index but "1003" as a future. The
 * cache is written by SetFutureSecurityType and read by TryGetFutureSecurityType, so a lookup
 * finds nothing until that symbol has been set.
 */
using System.Collections.Generic;
using System.Collections.Concurrent;

namespace kabucomRecv
{
    public static class Constants
    {
        // 指数シンボル → (Id, Name)
        public static readonly Dictionary<string, (string Id, string Name)> INDEX_MAPPING = new Dictionary<string, (string, string)>
        {
            {"101", ("1000", "日経平均")},
            {"151", ("1001", "TOPIX")},
            {"154", ("1007", "グロース250")},
            {"226", ("1012", "東証プライム)")},
            {"227", ("1013", "東証スタンダード)")},
            {"228", ("1014", "東証グロース)")}
        };

        // 先物シンボル → (Id, Name)
        public static readonly Dictionary<string, (string Id, string Name)> FUTURE_SYMBOL_MAPPING = new Dictionary<string, (string, string)>
        {
            {"101", ("1003", "日経先物")},
            {"901", ("1004", "日経先物mini")},
            {"1001", ("1008", "日経先物micro")},
            {"107", ("1005", "TOPIX先物")},
            {"907", ("1006", "TOPIX先物mini")}
        };

        // シンボル → SECURITY_TYPE のキャッシュ (プロセス寿命、スレッドセーフ)
        private static readonly ConcurrentDictionary<string, string> _futureSecurityTypeCache
            = new ConcurrentDictionary<string, string>();

        public static void SetFutureSecurityType(string symbol, string securityType)
        {
            // Last write wins: the update delegate ignores the stored value, so setting "101"
            // twice keeps only the second security type.
            _futureSecurityTypeCache.AddOrUpdate(symbol, securityType, (_, __) => securityType);
        }

        public static bool TryGetFutureSecurityType(string symbol, out string securityType)
        {
            // Returns false with securityType null when the symbol was never set; nothing falls
            // back to the mapping tables.
            return _futureSecurityTypeCache.TryGetValue(symbol, out securityType);
        }
    }
}
