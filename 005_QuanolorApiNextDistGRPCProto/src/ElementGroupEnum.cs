#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  #region Enums
  /// <summary>
  /// Groups of quote data a client can ask for. AllElements sits at 9999, far above the single
  /// groups, so new groups can take 9, 10 and onward without colliding with it.
  /// </summary>
  public enum ElementGroupEnum {
    /// <summary>
    /// Zero is the protobuf default, so an unset or unrecognised group reads as
    /// UnknownElementGroup; keep zero for this.
    /// </summary>
    [pbr::OriginalName("UNKNOWN_ELEMENT_GROUP")] UnknownElementGroup = 0,
    /// <summary>
    /// 全部
    /// </summary>
    [pbr::OriginalName("ALL_ELEMENTS")] AllElements = 9999,
    /// <summary>
    /// FourPrice
    /// </summary>
    [pbr::OriginalName("FOURPRICE")] Fourprice = 1,
    /// <summary>
    /// WMK
    /// </summary>
    [pbr::OriginalName("WMK")] Wmk = 2,
    /// <summary>
    /// WEX
    /// </summary>
    [pbr::OriginalName("WEX")] Wex = 3,
    /// <summary>
    /// WST
    /// </summary>
    [pbr::OriginalName("WST")] Wst = 4,
    /// <summary>
    /// WITA
    /// </summary>
    [pbr::OriginalName("WITA")] Wita = 5,
    /// <summary>
    /// ITA
    /// </summary>
    [pbr::OriginalName("ITA")] Ita = 6,
    /// <summary>
    /// ITAFIVE
    /// </summary>
    [pbr::OriginalName("ITAFIVE")] Itafive = 7,
    /// <summary>
    /// ITATHREE
    /// </summary>
    [pbr::OriginalName("ITATHREE")] Itathree = 8,
    /// <summary>
    /// Standard
    /// </summary>
    [pbr::OriginalName("STANDARD")] Standard = 9,
    /// <summary>
    /// Trade
    /// </summary>
    [pbr::OriginalName("TRADE")] Trade = 10,
    /// <summary>
    /// Sign
    /// </summary>
    [pbr::OriginalName("SIGN")] Sign = 11,
    /// <summary>
    /// Detail
    /// </summary>
    [pbr::OriginalName("DETAIL")] Detail = 12,
    /// <summary>
    /// Issuedetail
    /// </summary>
    [pbr::OriginalName("ISSUEDETAIL")] Issuedetail = 13,
    /// <summary>
    /// Marketdetail
    /// </summary>
    [pbr::OriginalName("MARKETDETAIL")] Marketdetail = 14,
    /// <summary>
    /// Increase
    /// </summary>
    [pbr::OriginalName("INCREASE")] Increase = 15,
  }

  #endregion
}

#endregion Designer generated code
