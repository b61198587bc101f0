/*
 * Holds the latest known values of one symbol on one exchange as a row of the MarketData table,
 * with Symbol and Exchange naming the row. Every market value is a nullable decimal, so a field
 * not yet received stays null rather than zero. Each time field is kept as a decimal beside the
 * value it stamps.
 */
namespace kabucomRecv
{
    /// <summary>
    /// One row of the MarketData table: the latest values of one symbol on one exchange. A null
    /// value is one not received yet.
    /// </summary>
    public class MarketData
    {
        /// <summary>
        /// Symbol and Exchange start as "" so a new row never holds null in its key fields.
        /// </summary>
        public string Symbol { get; set; } = "";
        public string Exchange { get; set; } = "";
        /// <summary>
        /// UpdateTime is not nullable, so until it is set it holds DateTime.MinValue.
        /// </summary>
        public DateTime UpdateTime { get; set; }
        public decimal? Price { get; set; }
        /// <summary>
        /// Time fields such as PriceTime are decimals like the values, not DateTime, and stay null
        /// until received.
        /// </summary>
        public decimal? PriceTime { get; set; }
        public decimal? Close { get; set; }
        public decimal? CloseTime { get; set; }
        public decimal? Change { get; set; }
        public decimal? PercentChange { get; set; }
        public decimal? Open { get; set; }
        public decimal? OpenTime { get; set; }
        public decimal? High { get; set; }
        public decimal? HighTime { get; set; }
        public decimal? Low { get; set; }
        public decimal? LowTime { get; set; }
        /// <summary>
        /// DayVolume and DayVolumeTime follow the same value-and-time pairing as Price and
        /// PriceTime.
        /// </summary>
        public decimal? DayVolume { get; set; }
        public decimal? DayVolumeTime { get; set; }
        public decimal? Vwap { get; set; }
        public decimal? ExecutionVolume { get; set; }
        public decimal? Turnover { get; set; }
        public decimal? TradeUnit { get; set; }
        public decimal? MarketCap { get; set; }
        public decimal? EarningsPerShare { get; set; }
        public decimal? Cper { get; set; }
        public decimal? Per { get; set; }
        public decimal? Pbr { get; set; }
        public decimal? YearHighPrice { get; set; }
        public decimal? YearLowPrice { get; set; }
        /// <summary>
        /// The ask side carries the best ask with its size, time, quote flag and market size, then
        /// ten numbered sizes and ten numbered prices, AskSize1 to AskSize10 and Ask1 to Ask10,
        /// paired by their numbering.
        /// </summary>
        public decimal? AskSize { get; set; }
        public decimal? Ask { get; set; }
        public decimal? AskTime { get; set; }
        public decimal? AskQuoteFlag { get; set; }
        public decimal? AskMarketSize { get; set; }
        public decimal? AskSize1 { get; set; }
        public decimal? AskSize2 { get; set; }
        public decimal? AskSize3 { get; set; }
        public decimal? AskSize4 { get; set; }
        public decimal? AskSize5 { get; set; }
        public decimal? AskSize6 { get; set; }
        public decimal? AskSize7 { get; set; }
        public decimal? AskSize8 { get; set; }
        public decimal? AskSize9 { get; set; }
        public decimal? AskSize10 { get; set; }
        public decimal? Ask1 { get; set; }
        public decimal? Ask2 { get; set; }
        public decimal? Ask3 { get; set; }
        public decimal? Ask4 { get; set; }
        public decimal? Ask5 { get; set; }
        public decimal? Ask6 { get; set; }
        public decimal? Ask7 { get; set; }
        public decimal? Ask8 { get; set; }
        public decimal? Ask9 { get; set; }
        public decimal? Ask10 { get; set; }
        /// <summary>
        /// The bid side mirrors the ask side field for field, with Bid1 to Bid10 and BidSize1 to
        /// BidSize10.
        /// </summary>
        public decimal? BidSize { get; set; }
        public decimal? Bid { get; set; }
        public decimal? BidTime { get; set; }
        public decimal? BidQuoteFlag { get; set; }
        public decimal? BidMarketSize { get; set; }
        public decimal? BidSize1 { get; set; }
        public decimal? BidSize2 { get; set; }
        public decimal? BidSize3 { get; set; }
        public decimal? BidSize4 { get; set; }
        public decimal? BidSize5 { get; set; }
        public decimal? BidSize6 { get; set; }
        public decimal? BidSize7 { get; set; }
        public decimal? BidSize8 { get; set; }
        public decimal? BidSize9 { get; set; }
        public decimal? BidSize10 { get; set; }
        public decimal? Bid1 { get; set; }
        public decimal? Bid2 { get; set; }
        public decimal? Bid3 { get; set; }
        public decimal? Bid4 { get; set; }
        public decimal? Bid5 { get; set; }
        public decimal? Bid6 { get; set; }
        public decimal? Bid7 { get; set; }
        public decimal? Bid8 { get; set; }
        public decimal? Bid9 { get; set; }
        public decimal? Bid10 { get; set; }
    }
}
