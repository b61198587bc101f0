/*
 * Runs two background loops of the partial PushClient class until their CancellationToken is
 * cancelled. The first polls the REST API for order and execution lists about every five seconds.
 * The second subscribes to stock quotes over gRPC, passes each response stream to
 * receiveStockInfoData, and reconnects after each stream ends or fails. Both loops use static
 * state shared with the rest of the class: a last-receipt timestamp, the symbol list guarded by
 * lockObject, the gRPC client m_client, the stored access token and status fields. The streaming
 * request is rebuilt from the symbol list on every pass, so list changes take effect at the next
 * reconnection.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Specialized;
using Google.Protobuf.WellKnownTypes;
using Grpc.Core;
using Newtonsoft.Json;
using System.Diagnostics;
using Newtonsoft.Json.Linq;
using static Quanolor.ApiNext.Dist.GRPCProto.QuotesDistributionService;
using Quanolor.ApiNext.Dist.GRPCProto;
using FlaUI.Core.AutomationElements;
using FlaUI.UIA3;
using FlaUI.Core.Definitions;
using System.Threading;
using static System.Windows.Forms.VisualStyles.VisualStyleElement;
using static System.Formats.Asn1.AsnWriter;
using System.Windows.Forms;
using FlaUI.Core.Conditions;
using FlaUI.Core;
using static System.Windows.Forms.VisualStyles.VisualStyleElement.Window;
using System.Net.NetworkInformation;
using static System.Collections.Specialized.BitVector32;
using System.Diagnostics.Eventing.Reader;
using System.Net.Http;
using System.Net.Security;

namespace kabucomRTD {
    public partial class PushClient {

        /// <summary>
        /// Wakes about once a second and downloads only when at least five seconds have passed
        /// since m_lastrecvtime_positioninfo, so with downloads taking about 0.5 s a round starts
        /// roughly every 5 to 6 seconds. Download errors never end the loop; it exits only when
        /// cancelToken is cancelled.
        /// </summary>
        static private async Task recvRESTAPIOrderExecutionInfo(CancellationToken cancelToken) {


            log.Info("");

            //5秒ごとに受注・約定情報を取得するTask

            //受け取りをCancelするまでループ
            while (!cancelToken.IsCancellationRequested) {
                try {

                    // Elapsed time is measured from the last completed round. For example, 3.2 s
                    // since the last update skips this round, and the next check comes about a
                    // second later.
                    TimeSpan t = DateTime.Now - m_lastrecvtime_positioninfo;
                    if (5 <= t.TotalSeconds) {
                        // The range runs from the value RestApiClient.GetBussinessDay returns for
                        // -7 up to the one it returns for 15. Both values are cast to int and
                        // passed to both downloads, so orders and executions cover the same range.
                        long endday = RestApiClient.GetBussinessDay(15);
                        long startday = RestApiClient.GetBussinessDay(-7);

                        //受注一覧を取得
                        log.Debug("call DownloadOrderInfoRESTAPI()");
                        // Orders are downloaded before executions. If the order download throws,
                        // the execution download is skipped for this round.
                        DownloadOrderInfoRESTAPI((int)startday, (int)endday);

                        log.Debug("call DownloadExecutionInfoRESTAPI()");
                        // The timestamp below is updated only after both downloads return. Any
                        // exception therefore leaves it unchanged, and the next wake-up about a
                        // second later retries instead of waiting another five seconds.
                        DownloadExecutionInfoRESTAPI((int)startday, (int)endday);

                        //最終受信日時を更新
                        m_lastrecvtime_positioninfo = DateTime.Now;


                    }
                } catch (Exception e) {
                    // Errors are only logged as warnings; control falls through to the one-second
                    // wait and the loop carries on.
                    log.Warn(e.ToString());
                }

                // The wait polls the stopwatch every 10 ms instead of using one long delay.
                // Cancellation is then noticed within about 10 ms rather than after the full
                // second.
                Stopwatch sw = new Stopwatch();
                sw.Restart();
                //1秒待ち
                while (!cancelToken.IsCancellationRequested) {

                    if (sw.ElapsedMilliseconds >= 1000) {
                        break;
                    }
                    await Task.Delay(10);
                }
            }
            // Reached only once cancelToken is cancelled, since that is the sole exit of the outer
            // loop.
            log.Debug("task end");
        }

        /// <summary>
        /// Builds one quote request for every symbol in m_StartStockInfoStreaming_List, opens a
        /// gRPC stream with it, and waits for receiveStockInfoData to finish. It then waits a
        /// second and repeats until cancellation, until m_isStartStockInfoStreaming is cleared, or
        /// until m_client is found to be null. ElementGroup selects what data each symbol's ticket
        /// asks for.
        /// </summary>
        static public async Task StartStockInfoStreaming(bool isGetNewest, string accesstokenACG, int ElementGroup, CancellationToken cancelToken) {

            log.Info("");

            // The token is stored before the duplicate-call check. A second call made while a loop
            // is already running still replaces m_accessTokenACG before it returns.
            m_accessTokenACG = accesstokenACG;

            // The flag stays true until this method's loop ends. Any call made while a loop is
            // running logs a warning and returns at once without starting another loop.
            if (m_isStartStockInfoStreaming) { //StartStockInfoStreaming起動時
                log.Warn("StartStockInfoStreaming多重呼び出し");
                return;
            }

            // Clearing this flag elsewhere ends the loop at the next condition check, which comes
            // after the current stream finishes and the reconnect delay. The status is set to
            // CallStart only once here, not on each reconnect.
            m_isStartStockInfoStreaming = true;
            m_recvstatus = eRecvStatus.CallStart;

            //受け取りをCancelするまでループ
            while (m_isStartStockInfoStreaming && !cancelToken.IsCancellationRequested) {
                // Any exception in a pass, whether from building the request, opening the call or
                // receiving, is logged as fatal and followed by a one-second wait. That wait is
                // chained with ContinueWith, so a cancellation during it does not throw and the
                // loop ends through its condition instead.
                try {

                    if (cancelToken.IsCancellationRequested) break;

                    // Nothing is sent while the symbol list is null or empty. The continue
                    // statements skip the reconnect delay at the end of the pass, so these sleeps
                    // are the only pause: 1 s for a null list and 10 ms for an empty one. The
                    // sleeps run while lockObject is held, so other code that locks it waits
                    // during them.
                    lock(lockObject) {
                        if(null == m_StartStockInfoStreaming_List) {
                            System.Threading.Thread.Sleep(1000);
                            continue;
                        }
                        if(0 == m_StartStockInfoStreaming_List.Count()) {
                            System.Threading.Thread.Sleep(10);
                            continue;
                        }
                    }

                    // Metadata is rebuilt on each pass, so every reconnection sends the value
                    // CCGAccessToken.Get() returns at that moment as the authorization header.
                    Metadata metaData = new Metadata();
                    metaData.Add(new Metadata.Entry("authorization", CCGAccessToken.Get()));

                    QuotesRequest request = new QuotesRequest();

                    // One command is chosen for the whole request and applies to every ticket in
                    // it.
                    request.Command = isGetNewest ? QuotesRequestCommandEnum.Newest : QuotesRequestCommandEnum.Streaming;

                    // The list is read again under the lock while tickets are built, so the
                    // request reflects the list's contents at this moment. Symbols added later are
                    // picked up only at the next reconnection.
                    lock (lockObject) {
                        foreach (var item in m_StartStockInfoStreaming_List) {

                            // On cancellation the loop stops adding tickets and leaves a partial
                            // request. The call below receives the same token.
                            if (cancelToken.IsCancellationRequested) break;

                            QuotesTicket quote = new QuotesTicket();

                            // Only the first four characters of each key's string form become the
                            // symbol, so a key "12345" is sent as "1234". A key shorter than four
                            // characters makes Substring throw; the outer catch logs that and the
                            // pass is retried after the delay.
                            quote.Symbol = item.Key.ToString().Substring(0, 4);

                            // Logs this one symbol at debug level and has no effect on the
                            // request.
                            if ("2929" == quote.Symbol) {
                                log.Debug(quote.Symbol);
                            }

                            quote.Exchange = ExchangeEnum.UnknownExchange; //取引所は指定なし
                            // The same group is applied to every symbol in the request. The values
                            // 2, 3, 4, 6, 7, 8 and 9999 each map to a single group with no element
                            // IDs, while 10 and 11 use the Increase group plus an explicit list of
                            // element IDs.
                            switch (ElementGroup) {
                                case 2:
                                    quote.ElementGroup = ElementGroupEnum.Ita; //板情報で取得
                                    break;
                                case 3:
                                    quote.ElementGroup = ElementGroupEnum.Trade; //約定情報で取得
                                    break;
                                case 4:
                                    quote.ElementGroup = ElementGroupEnum.Sign; //気配情報で取得
                                    break;
                                case 8:
                                    quote.ElementGroup = ElementGroupEnum.Marketdetail;
                                    break;
                                case 7:
                                    quote.ElementGroup = ElementGroupEnum.Issuedetail;  //発行情報で取得
                                    break;
                                case 6:
                                    quote.ElementGroup = ElementGroupEnum.Detail;
                                    break;
                                case 9999:
                                    quote.ElementGroup = ElementGroupEnum.AllElements;
                                    break;
                                case 10:
                                    quote.ElementGroup = ElementGroupEnum.Increase; //100 は指定不可なので最も取得数の多いIncreaseを指定
                                    // For 10 the list requests price, open, high, low, close,
                                    // change, percent change and VWAP, plus the numbered ask and
                                    // bid entries with their sizes, times, quote flags and market
                                    // sizes.
                                    quote.ElementIdList.Add(ElementIdEnum.Price);                       //(4, "取引ステータス"),
                                    quote.ElementIdList.Add(ElementIdEnum.Open);                //(14, "IF歩み値価格"),
                                    quote.ElementIdList.Add(ElementIdEnum.High);                  //(16, "株価（直近気配値・終値参照）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Low);            //(18, "節交株価（売買不成立時の株価）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Close);                     //(10, "更新日時"),
                                    quote.ElementIdList.Add(ElementIdEnum.Change);                 //(12, "予約フラグ"),
                                    quote.ElementIdList.Add(ElementIdEnum.PercentChange);                 //(13, "信用扱いフラグ"),
                                    quote.ElementIdList.Add(ElementIdEnum.Vwap);                         //(22, "前日比"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskTime);                   //(30, "基準値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskQuoteFlag);                 //(31, "前日比（％）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskMarketSize);                       //(32, "騰落レシオ"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize1);             //(33, "呼値値段等情報"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize2);                //(34, "板寄（指標単価）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize3);                         //(35, "S高値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize4);                       //(36, "S安値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize5);              //(37, "寄付気配"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize6);            //(38, "寄付気配員数"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize7);         //(39, "寄付気配判別"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize8);        //(40, "寄付気配売／買判別"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize9);    //(41, "板寄せ気配（配分割合）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize1);             //(33, "呼値値段等情報"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask1);                   //(43, "名通貨単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask2);              //(44, "呼値単位（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask3);           //(45, "呼値単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask4);          //(46, "権利付最終日（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask5);           //(47, "権利付最終日（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask6);           //(48, "理論現物株価格（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask7);             //(49, "理論現物株価格（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask8);                //(50, "倍倍率（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask9);              //(51, "倍倍率（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask10);        //(52, "SQ値候補（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidTime);         //(55, "SQ値候補（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidQuoteFlag);               //(56, "清算値（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidMarketSize);          //(57, "清算値（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize1);                 //(58, "節交株価（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize2);              //(59, "節交株価（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize3);         //(60, "投資指標銘柄（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize4);          //(61, "投資指標銘柄（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize5);            //(62, "投資指標2（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize6);                 //(63, "投資指標型2（最終 銘柄名 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize7);       //(64, "投資指標型2（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize8);            //(65, "投資指標3（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize9);               //(66, "投資指標3（最終 銘柄名 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize10);            //(67, "投資指標3（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid1);              //(68, "不明単位株要素（価格　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid2);           //(69, "不明単位株要素（算出　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid3);        //(70, "不明単位株要素（値段・額　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid4);          //(71, "不明単位株要素（枚　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid5);             //(72, "株価移動方向"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid6);                      //(73, "ファンダメンタル指標"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid7);                 //(74, "マーケット表示"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid8); //(75, "寄付気配値発信区分（使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid9);             //(76, "マーケット設定方式"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid10);              //(77, "空売り規制値段継続 情報"),
                                    break;
                                // 11 requests every ID that 10 does and adds more. These include
                                // the time of each price, day volume, the overall ask and bid with
                                // sizes, over and under sizes, turnover, trade unit, regulation
                                // fields, market cap, EPS, PER, PBR, and year and previous highs
                                // and lows.
                                case 11:
                                    quote.ElementGroup = ElementGroupEnum.Increase; //100 は指定不可なので最も取得数の多いIncreaseを指定
                                    quote.ElementIdList.Add(ElementIdEnum.Price);                       //(4, "取引ステータス"),
                                    quote.ElementIdList.Add(ElementIdEnum.Open);                //(14, "IF歩み値価格"),
                                    quote.ElementIdList.Add(ElementIdEnum.High);                  //(16, "株価（直近気配値・終値参照）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Low);            //(18, "節交株価（売買不成立時の株価）"),
                                    quote.ElementIdList.Add(ElementIdEnum.PriceTime);              //(5, "発行済株式数"),
                                    quote.ElementIdList.Add(ElementIdEnum.DayPriceCompare);                  //(6, "VI区分"),
                                    quote.ElementIdList.Add(ElementIdEnum.DayPriceStatus);              //(7, "時価総額"),
                                    quote.ElementIdList.Add(ElementIdEnum.ActualPrice);               //(8, "始値種別"),
                                    quote.ElementIdList.Add(ElementIdEnum.ActualPriceTime);                //(9, "始値時刻"),
                                    quote.ElementIdList.Add(ElementIdEnum.Close);                     //(10, "更新日時"),
                                    quote.ElementIdList.Add(ElementIdEnum.CloseTime);                  //(11, "高安値更新区分"),
                                    quote.ElementIdList.Add(ElementIdEnum.Change);                 //(12, "予約フラグ"),
                                    quote.ElementIdList.Add(ElementIdEnum.PercentChange);                 //(13, "信用扱いフラグ"),
                                    quote.ElementIdList.Add(ElementIdEnum.OpenTime);           //(15)
                                    quote.ElementIdList.Add(ElementIdEnum.HighTime);             //(17)
                                    quote.ElementIdList.Add(ElementIdEnum.LowTime);       //(19)
                                    quote.ElementIdList.Add(ElementIdEnum.DayVolume);                   //(20)
                                    quote.ElementIdList.Add(ElementIdEnum.DayVolumeTime);               //(21)
                                    quote.ElementIdList.Add(ElementIdEnum.Vwap);                         //(22, "前日比"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize);                       //(28, "プロ率"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask);                    //(29, "基準値乖離"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskTime);                   //(30, "基準値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskQuoteFlag);                 //(31, "前日比（％）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskMarketSize);                       //(32, "騰落レシオ"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize1);             //(33, "呼値値段等情報"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize2);                //(34, "板寄（指標単価）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize3);                         //(35, "S高値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize4);                       //(36, "S安値"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize5);              //(37, "寄付気配"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize6);            //(38, "寄付気配員数"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize7);         //(39, "寄付気配判別"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize8);        //(40, "寄付気配売／買判別"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize9);    //(41, "板寄せ気配（配分割合）"),
                                    quote.ElementIdList.Add(ElementIdEnum.AskSize1);             //(33, "呼値値段等情報"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask1);                   //(43, "名通貨単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask2);              //(44, "呼値単位（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask3);           //(45, "呼値単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask4);          //(46, "権利付最終日（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask5);           //(47, "権利付最終日（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask6);           //(48, "理論現物株価格（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask7);             //(49, "理論現物株価格（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask8);                //(50, "倍倍率（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask9);              //(51, "倍倍率（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Ask10);        //(52, "SQ値候補（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize);   //(53)
                                    quote.ElementIdList.Add(ElementIdEnum.Bid);   //(54)
                                    quote.ElementIdList.Add(ElementIdEnum.BidTime);         //(55, "SQ値候補（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidQuoteFlag);               //(56, "清算値（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidMarketSize);          //(57, "清算値（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize1);                 //(58, "節交株価（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize2);              //(59, "節交株価（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize3);         //(60, "投資指標銘柄（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize4);          //(61, "投資指標銘柄（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize5);            //(62, "投資指標2（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize6);                 //(63, "投資指標型2（最終 銘柄名 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize7);       //(64, "投資指標型2（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize8);            //(65, "投資指標3（最終 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize9);               //(66, "投資指標3（最終 銘柄名 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BidSize10);            //(67, "投資指標3（最終 単位表示 使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid1);              //(68, "不明単位株要素（価格　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid2);           //(69, "不明単位株要素（算出　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid3);        //(70, "不明単位株要素（値段・額　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid4);          //(71, "不明単位株要素（枚　使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid5);             //(72, "株価移動方向"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid6);                      //(73, "ファンダメンタル指標"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid7);                 //(74, "マーケット表示"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid8); //(75, "寄付気配値発信区分（使用不可）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid9);             //(76, "マーケット設定方式"),
                                    quote.ElementIdList.Add(ElementIdEnum.Bid10);              //(77, "空売り規制値段継続 情報"),
                                    quote.ElementIdList.Add(ElementIdEnum.Over);                //(78, "単純平均足分類"),
                                    quote.ElementIdList.Add(ElementIdEnum.Under);                   //(79, "SO気配値前場分"),
                                    quote.ElementIdList.Add(ElementIdEnum.ExecutionVolume);                 //(80, "SO気配数量前場分"),
                                    quote.ElementIdList.Add(ElementIdEnum.Turnover);                   //(81, "SO気配値後場分"),
                                    quote.ElementIdList.Add(ElementIdEnum.TradeUnit);                  //(82, "SO気配数量後場分"),
                                    quote.ElementIdList.Add(ElementIdEnum.CurrentMaturity);           //(83, "売買価格到達日数"),
                                    quote.ElementIdList.Add(ElementIdEnum.RegulationType);                    //(87, "前通貨単位（単位表示・銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.RegulationTime);                     //(88, "前通貨単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.MarketCap);                  //(89, "前呼値単位（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.EarningsPerShare);                 //(90, "前呼値単位（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Cper);              //(92, "前権利付最終日（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Per);                    //(93, "前節交株価・ＳＭ清算値／布体参照株価（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.Pbr);                   //(94, "前節交株価（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.BalanceSheetDate);                 //(96, "前指標銘柄（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.YearHighPrice);                  //(97, "前指標銘柄（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.YearLowPrice);                   //(98, "前指標2（銘柄名）"),
                                    quote.ElementIdList.Add(ElementIdEnum.LastHighPrice);                 //(99, "前指標銘柄（単位表示）"),
                                    quote.ElementIdList.Add(ElementIdEnum.LastLowPrice);               //(100, "前不明単位株要素（価格のみ）"),
                                    break;
                                // 1, 5, 9 and any value without its own case, such as 0 or 12,
                                // fall back to the Standard group.
                                case 1:
                                case 5:
                                case 9:
                                default:
                                    quote.ElementGroup = ElementGroupEnum.Standard;
                                    break;
                            }

                            // Each symbol becomes one ticket. A list of 30 keys therefore yields
                            // one request with 30 tickets, sent over a single stream.
                            request.QuotesTickets.Add(quote);
                        }
                    }

                    // A null client ends streaming for good. The break leaves the loop without the
                    // reconnect delay and goes straight to the end-of-streaming state below.
                    if (null == m_client) {
                        log.Fatal("m_client = null");
                        break;
                    }

                    // The using declaration disposes the call at the end of this pass, before the
                    // reconnect delay. Passing cancelToken to the call lets cancellation close an
                    // open stream as well as stop the receive loop.
                    using var stockstreamingCall = m_client.StockInfoStream(request, metaData, null,cancelToken);

                    {
                        // The pass ends only when the response stream finishes or throws. After
                        // that the loop waits a moment and reconnects with a rebuilt request.
                        await receiveStockInfoData(stockstreamingCall.ResponseStream, cancelToken);
                    }

                } catch (Exception e) {
                    // Errors from building the request, the call or the receive are logged, and
                    // the loop retries after a short delay.
                    log.Fatal("StartStockInfoStreamingで例外発生(" + e.ToString() + ")");
                }
                // 再接続前に待機
                await Task.Delay(1000, cancelToken).ContinueWith(t => { });
            }

            // Marks streaming as ended and clears the flag, so a later call can start a new loop.
            // This is reached after cancellation, after the flag is cleared elsewhere, or after
            // the null-client break.
            m_recvstatus = eRecvStatus.End;
            m_isStartStockInfoStreaming = false;

        }
    }
}
