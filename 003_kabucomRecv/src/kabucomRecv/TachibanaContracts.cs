/*
 * Declares immutable records that System.Text.Json maps to camelCase JSON symbol data through
 * JsonPropertyName attributes. BaseSymbol holds the symbol and exchange keys, which the stock,
 * index and future records inherit and serialize along with their own fields.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace kabucomRecv;

/// <summary>
/// Records compare by value, and the generated equality also checks the runtime type. So a
/// StockSymbol never equals an IndexSymbol with the same symbol and exchange.
/// </summary>
public record BaseSymbol
{
    [JsonPropertyName( "symbol" )]
    public string Symbol { get; init; }
    [JsonPropertyName( "exchange" )]
    public string Exchange { get; init; }
}

public record StockSymbol : BaseSymbol
{
    [JsonPropertyName("symbolName")]
    public string SymbolName { get; init; }
    [JsonPropertyName("symbolShortName")]
    public string SymbolShortName { get; init; }
    [JsonPropertyName("primaryExchange")]
    public string PrimaryExchange { get; init; }
    /// <summary>
    /// JSON keys that are missing leave properties at their defaults: 0 for TradeUnit, false for
    /// the flags and null for strings.
    /// </summary>
    [JsonPropertyName("tradeUnit")]
    public decimal TradeUnit { get; init; }
    [JsonPropertyName("isPetitTrade")]
    public bool IsPetitTrade { get; init; }
    [JsonPropertyName("isNisa")]
    public bool IsNisa { get; init; }
    [JsonPropertyName("isNisaGrow")]
    public bool IsNisaGrow { get; init; }
    [JsonPropertyName("sector")]
    public string Sector { get; init; }
    [JsonPropertyName("sectorName")]
    public string SectorName { get; init; }
}

public record IndexSymbol : BaseSymbol
{
    [JsonPropertyName("symbolName")]
    public string SymbolName { get; init; }
}

public record FutureSymbol : BaseSymbol
{
    [JsonPropertyName("symbolName")]
    public string SymbolName { get; init; }
    [JsonPropertyName("symbolShortName")]
    public string SymbolShortName { get; init; }
    [JsonPropertyName("securityType")]
    public string SecurityType { get; init; }
    [JsonPropertyName("underlyer")]
    public string Underlyer { get; init; }
    [JsonPropertyName("derivMonth")]
    public string DerivMonth { get; init; }
    [JsonPropertyName("tradeStart")]
    public string TradeStart { get; init; }
    [JsonPropertyName("tradeEnd")]
    public string TradeEnd { get; init; }
    [JsonPropertyName("tradeUnit")]
    public decimal TradeUnit { get; init; }
    [JsonPropertyName("isSorOrder")]
    public bool IsSorOrder { get; init; }
    /// <summary>
    /// Each array element deserializes into a FutureExchange. When the key is absent the list stays
    /// null rather than empty.
    /// </summary>
    [JsonPropertyName("exchanges")]
    public List<FutureExchange> Exchanges { get; init; }
}

/// <summary>
/// One exchange a future trades on (an element of FutureSymbol.Exchanges).
/// </summary>
public record FutureExchange;
