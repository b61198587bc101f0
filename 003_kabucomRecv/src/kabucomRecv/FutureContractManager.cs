/*
 * Builds the list of six index futures contracts, all tied to the next quarterly expiry after the
 * current local time. GetMajorContracts finds that date once with GetNextExpiryDate, then
 * CreateContract derives each symbol and display name from it, so every contract from one call
 * shares the same expiry.
 */
using System;
using System.Collections.Generic;

namespace kabucomRecv
{
    public class FutureContract
    {
        public string BaseSymbol { get; }
        public string FullSymbol { get; }
        public DateTime ExpiryDate { get; }
        public string DisplayName { get; }

        public FutureContract(string baseSymbol, string fullSymbol, DateTime expiryDate, string displayName)
        {
            BaseSymbol = baseSymbol;
            FullSymbol = fullSymbol;
            ExpiryDate = expiryDate;
            DisplayName = displayName;
        }
    }

    public static class FutureContractManager
    {
        // 日経225系とTOPIX系先物の6銘柄
        private static readonly (string Code, string Name)[] TARGET_FUTURES = {
            ("NK225", "日経225先物"),
            ("NK225M", "日経225mini"),
            ("NK225MC", "日経225micro"),
            ("TOPIX", "TOPIX先物"),
            ("TOPIXM", "TOPIXmini"),
            ("TOPIXMC", "TOPIXmicro")
        };

        public static List<FutureContract> GetMajorContracts()
        {
            var contracts = new List<FutureContract>();
            // Local time is used, so the expiry chosen depends on the machine's clock and time
            // zone.
            var currentDate = DateTime.Now;
            var nextExpiryDate = GetNextExpiryDate(currentDate);

            // 全ての対象先物に対して契約情報を生成
            foreach (var (code, name) in TARGET_FUTURES)
            {
                contracts.Add(CreateContract(code, nextExpiryDate, name, 1));  // fullSymbolはCreateContract内で動的に生成
            }

            return contracts;
        }

        private static FutureContract CreateContract(string baseSymbol, DateTime expiryDate, string name, int monthCount)
        {
            // 現在の納会日から銘柄コードを動的に生成
            string fullSymbol = $"{baseSymbol}F{expiryDate:yyMM}";
            // The symbol is the base code, F, then two-digit year and month, so a March expiry
            // ends in 03; the display name adds the four-digit year, the month and the 限 suffix.
            string monthText = $"{expiryDate:yyyy年M月}限";
            string displayName = $"{name} {monthText}";
            return new FutureContract(baseSymbol, fullSymbol, expiryDate, displayName);
        }

        private static DateTime GetNextExpiryDate(DateTime fromDate)
        {
            var currentMonth = fromDate;
            
            // 向こう2年間分の納会日を生成して、現在日より後の日付を返す
            for (int i = 0; i < 24; i++)
            {
                var year = currentMonth.Year;
                var month = currentMonth.Month;
                
                if (IsExpiryMonth(month))
                {
                    var monthStart = new DateTime(year, month, 1);
                    // Days from the 1st to the first Friday: if the 1st is a Wednesday, (5 - 3 +
                    // 7) % 7 = 2, so the first Friday is the 3rd and adding 7 gives the second
                    // Friday, the 10th.
                    var daysUntilFriday = ((int)DayOfWeek.Friday - (int)monthStart.DayOfWeek + 7) % 7;
                    var friday = monthStart.AddDays(daysUntilFriday + 7); // 第2金曜日
                    
                    // friday is at midnight while fromDate carries the time of day, so on the
                    // second Friday itself this quarter is skipped and the next one returned.
                    if (friday > fromDate)
                    {
                        return friday;
                    }
                }
                
                currentMonth = currentMonth.AddMonths(1);
            }
            
            throw new InvalidOperationException("Cannot find next expiry date");
        }

        private static bool IsExpiryMonth(int month)
        {
            return month == 3 || month == 6 || month == 9 || month == 12;
        }
    }
}
