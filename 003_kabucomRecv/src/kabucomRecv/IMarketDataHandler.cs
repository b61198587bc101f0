using Quanolor.ApiNext.Dist.GRPCProto;

namespace kabucomRecv
{
    /// <summary>
    /// Takes one quote element into the market data (MarketPriceStreamClient).
    /// </summary>
    public interface IMarketDataHandler
    {
        void ProcessMarketData(QuotesElementData data);
    }
}
