/*
 * Declares data types nested in PushClient: a price bar struct, two enums that track a request's
 * progress from sending through receiving to cleanup, an element ID extension, and two trade
 * execution records. None of them holds logic or shared state.
 */
using System.Net.Http;
using log4net;
using Grpc.Core;
using Google.Protobuf;
using Google.Protobuf.WellKnownTypes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace kabucomRTD
{
    public partial class PushClient
    {
        /// <summary>
        /// One bar: a time value, open/high/low/close prices, volume, VWAP, and two margin
        /// quantities. As a struct, it is copied by value when assigned.
        /// </summary>
        public struct Leg
        {
            public long time;
            public double high;
            public double low;
            public double open;
            public double close;
            public long volume;
            public double vwap;
            public long marginbuying;
            public long marginselling;
        }

        /// <summary>
        /// Values are numbered from 0 in declaration order, so None is 0, StartRESTRecv is 3 and
        /// End is 6.
        /// </summary>
        public enum eRecvStatus
        {
            None,        // まだRecvすら未起動
            CallStart,   // 電文送信済み
            StartRecv,   // 受信スレッドが開始し件数を取得済み
            StartRESTRecv,
            Recived,     // 全件受信済み
            EscapeRecv,  // タイムアウト
            End,         // 後処理終了
        }

        /// <summary>
        /// This has the same states without StartRESTRecv, so later same-named members differ in
        /// value: Recived is 3 here but 4 in eRecvStatus.
        /// </summary>
        public enum eRecvStatus_orderposition
        {
            None,        // まだRecvすら未起動
            CallStart,   // 電文送信済み
            StartRecv,   // 受信スレッドが開始し件数を取得済み
            Recived,     // 全件受信済み
            EscapeRecv,  // タイムアウト
            End,         // 後処理終了
        }

        enum ElementIdEnumEx
        {
            LastChangeDayVolume = 103,   // 当日最終約定区分

            /// <summary>
            /// Max takes the next value, 104, one past the last real element.
            /// </summary>
            Max,         // 列挙の最後
        }

        private partial class ExecutionStockInfo
        {
            public double commission { get; set; } // 現物手数料
            public double commissionTax { get; set; } // 現物消費税
        }

        /// <summary>
        /// Side, trade type and account type are kept as raw integer codes, and transactTime as a
        /// long.
        /// </summary>
        private class ExecutionMarginInfo
        {
            public string executionID { get; set; } // 約定ID
            public string orderID { get; set; } // 注文ID
            public string account { get; set; } // 口座番号
            public int accountType { get; set; } // 口座種別
            public string symbol { get; set; } // 銘柄コード
            public string exchange { get; set; } // 市場コード
            public string tradeDate { get; set; } // 約定日
            public string settleDate { get; set; } // 受渡日
            public double price { get; set; } // 約定単価
            public double quantity { get; set; } // 約定数量
            public int buySell { get; set; } // 売買区分
            public int tradeType { get; set; } // 取引区分
            public int marginTradeType { get; set; } // 信用取引区分
            public long transactTime { get; set; } // 時刻
            public string comment { get; set; } // 特記事項
            public double commission { get; set; } // 現物手数料
            public double commissionTax { get; set; } // 現物消費税
        }
    }
}
