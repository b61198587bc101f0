/*
 * Keeps a shared per-symbol table of index quotes filled from a server-streaming gRPC call, and
 * answers order lookups from two sources: the dictionary fed by order notifications and the stock
 * and margin lists obtained through REST. StartIndexInfoStreaming repeats while its static flag is
 * set and its token is not cancelled: it opens a call, writes each recognised element into a fixed
 * slot of index_rtdata under index_rtdata_lockObject, and reconnects one second after the stream
 * ends, a disconnect notice arrives or an error escapes. Progress is published through
 * m_recvstatus_index and per-symbol change marks in index_rtdata_update. Terminate shuts down the
 * channel under lockObject and drops the client references. The order getters find an entry under
 * the matching lock and format it, and the REST getters first call RestoreOrderInfoRESTAPI when
 * both REST lists are null.
 */
using Google.Protobuf;
using Grpc.Core;
using Quanolor.ApiNext.Dist.GRPCProto;
using Newtonsoft.Json;
using System;
using System.CodeDom;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;

namespace kabucomRTD
{
    public partial class PushClient
    {
        // 指標の配信受信サブ
        public static async Task StartIndexInfoStreaming(bool isGetNewest, string accesstokenACG, int ElementGroup, CancellationToken cancelToken)
        {
            log.Info("", "StartIndexInfoStreaming");

            // A call made while m_isStartIndexInfoStreaming is already true only logs a warning
            // and returns, leaving the running loop and its status untouched; the flag is cleared
            // again only at the end of this method.
            if (m_isStartIndexInfoStreaming)
            {
                log.Warn("StartIndexInfoStreaming多重呼び出し", "StartIndexInfoStreaming");
                return;
            }
            // Setting the flag before the loop also makes it part of the loop's run condition: if
            // it is cleared, the loop ends at its next check, just as it does when the token is
            // cancelled.
            m_isStartIndexInfoStreaming = true;

            // Status moves from CallStart to StartRecv once a call is open, to Recived after each
            // applied element, to EscapeRecv when a call ends and to End when the method returns.
            m_recvstatus_index = eRecvStatus.CallStart;

            // Each pass opens one streaming call and reads it until it ends; the pass then waits a
            // second and builds a fresh request, so reconnection is simply the next pass of this
            // loop.
            while (m_isStartIndexInfoStreaming && cancelToken.IsCancellationRequested==false)
            {

                try
                {

                    // A cancellation seen here breaks straight out of the outer loop, which leads
                    // to the normal exit path that sets End and clears the flag.
                    if (cancelToken.IsCancellationRequested)
                    {
                        // 処理しない
                        break; 
                    }
                    // リクエストキーの設定
                    QuotesRequest request = new QuotesRequest();
                    // The header is rebuilt on every pass, so each reconnect sends whatever
                    // CCGAccessToken.Get returns at that moment rather than a value captured when
                    // the method started.
                    Metadata header = new Metadata();
                    header.Add(new Metadata.Entry("authorization", CCGAccessToken.Get()));

                    // The request carries the IndexInfoStreaming command and a single ticket with
                    // symbol "*", exchange Indices and element group AllElements.
                    request.Command = QuotesRequestCommandEnum.IndexInfoStreaming;
                    QuotesTicket ticket = new QuotesTicket();
                    ticket.Symbol = "*";
                    ticket.Exchange = ExchangeEnum.Indices;
                    ticket.ElementGroup = ElementGroupEnum.AllElements;
                    request.QuotesTickets.Add(ticket);

                    // 受信開始
                    using (var indexstreamingCall = m_client.IndexInfoStream(request, header, null, cancelToken))
                    {
                        // The call is disposed by the surrounding using block when this section
                        // ends, whether the stream finished, a disconnect notice broke the loop or
                        // an exception was caught below; the token passed to IndexInfoStream also
                        // cancels a pending read.
                        var streamReader = indexstreamingCall.ResponseStream;
                        // StartRecv marks that the call object exists; it does not mean that a
                        // message has arrived yet.
                        m_recvstatus_index = eRecvStatus.StartRecv;

                        try
                        {
                            log.Info("", "StartIndexInfoStreaming");

                            while (cancelToken.IsCancellationRequested == false)
                            {
                                // MoveNext returning false means the server completed the stream;
                                // breaking here disposes the call, sets EscapeRecv and reconnects
                                // after the one-second delay.
                                if (!await streamReader.MoveNext())
                                {
                                    // 切断?いったん受信終了して回復するまで待つ
                                    log.Info("StartIndexInfoStreaming streamReader.MoveNext()でfalseが来たので再登録", "StartIndexInfoStreaming");
                                    break;
                                }

                                // m_recvcnt counts every message read, keep-alive and disconnect
                                // notices included, because it is incremented before any type
                                // check.
                                m_recvcnt++;

                                if (cancelToken.IsCancellationRequested)
                                {
                                    log.Info("", "StartIndexInfoStreaming");
                                    break;
                                }

                                // ElementDataList is read only after the type checks below;
                                // keep-alive and unknown-type messages are skipped with continue
                                // and change neither the table nor the status.
                                QuotesResponse recv = streamReader.Current;

                                // 型が異なる場合はデータ形式が異なる可能性あり　要チェック
                                if (recv.ResponseType == ResponseTypeEnum.KeepAlive)
                                {
                                    string msg = string.Format("報告(StartIndexInfoStreaming ResponseTypeEnum.KeepAlive)");
                                    log.Info(msg, "StartIndexInfoStreaming");
                                    continue;
                                }
                                else if (recv.ResponseType == ResponseTypeEnum.UnknownType)
                                {
                                    // そんなデータはあり得ない
                                    string msg = string.Format("エラー(StartIndexInfoStreaming ResponseTypeEnum.UnknownType)");
                                    // An UnknownType message is logged as an error but does not
                                    // end the call; reading simply continues with the next
                                    // message.
                                    log.Error(msg, "StartIndexInfoStreaming");
                                    continue;
                                }
                                else if (recv.ResponseType == ResponseTypeEnum.DisconnectBefore)
                                {
                                    // いったん受信終了して回復するまで待つ
                                    string msg = string.Format("StartIndexInfoStreaming 切断通知受信[切断理由:{0}]", recv.DisconnectReason);
                                    // A disconnect notice ends the current call through the break
                                    // below, whatever its reason; the TokenAuthExpired reason
                                    // additionally changes the ACG token fields before the
                                    // reconnect.
                                    log.Warn(msg, "StartIndexInfoStreaming");

                                    // The test below compares with the empty string, so any other
                                    // value of m_reflashTokenACG, including null, takes the
                                    // refresh branch.
                                    if (recv.DisconnectReason == DisconnectReasonEnum.TokenAuthExpired)
                                    {
                                        // reflash token がない場合は致命的 accessトークン無効して終了
                                        // (これはアクセストークンが失われる)
                                        if (m_reflashTokenACG == "")
                                        {
                                            // Disable receives the old token before the field is
                                            // emptied, so the order of these two lines matters.
                                            ACGAccessToken.Disable(m_accessTokenACG);
                                            m_accessTokenACG = "";
                                        }
                                        else
                                        {
                                            // 成功時はリフレッシュトークンでアクセストークン更新
                                            m_accessTokenACG = ACGAccessToken.Refresh(m_reflashTokenACG, "");
                                        }
                                    }
                                    
                                    // 終了
                                    break;
                                }
                                else
                                {
                                    // データ更新
                                    try
                                    {
                                        // The whole message is applied under
                                        // index_rtdata_lockObject, so code taking the same lock
                                        // sees none or all of one message's elements, unless
                                        // cancellation or an exception cuts the element loop
                                        // short.
                                        lock (index_rtdata_lockObject)
                                        {
                                            // 送られてきたデータ項目をすべて編集
                                            foreach (QuotesElementData element in recv.ElementDataList)
                                            {
                                                // Cancellation exits only this element loop;
                                                // elements already written stay in the table, and
                                                // the outer read loop then stops on its own token
                                                // check.
                                                if (cancelToken.IsCancellationRequested)
                                                {
                                                    // 処理中断
                                                    break;
                                                }
                                                // Rows are created the first time a symbol is seen
                                                // and are not removed here. The element id's string
                                                // form is lowercased to match the lowercase case
                                                // labels, and after the switch every element,
                                                // recognised or not, marks its symbol in
                                                // index_rtdata_update and sets the status to
                                                // Recived.
                                                string Symbol = element.Symbol;
                                                if (index_rtdata.ContainsKey(Symbol) == false)
                                                {
                                                    index_rtdata[Symbol] = new RTData();
                                                }

                                                // 項目名(string)
                                                string Key = element.ElementId.ToString().ToLower();
                                                // 編集
                                                switch (Key)
                                                {
                                                    // symbol
                                                    case "symbol":
                                                        // Each recognised element is stored as its raw
                                                        // string in a fixed slot of the row's data array;
                                                        // this switch writes slots 1 to 22, 28 to 85, 87 to
                                                        // 100 and 103, and a later value for the same key
                                                        // overwrites the earlier one.
                                                        index_rtdata[Symbol].data[1] = element.Value;
                                                        break;
                                                    //symbolname
                                                    case "symbolshortname":
                                                        index_rtdata[Symbol].data[2] = element.Value;
                                                        break;
                                                    //exchange
                                                    case "exchange":
                                                        index_rtdata[Symbol].data[3] = element.Value;
                                                        break;
                                                    //Price
                                                    case "price":
                                                        index_rtdata[Symbol].data[4] = element.Value;
                                                        break;
                                                    //DayVolume
                                                    case "dayvolume":
                                                        // 出来高取得
                                                        long oldvol = 0;
                                                        // TryParse leaves 0 for text it cannot parse. Slot
                                                        // 20 keeps the last cumulative day volume as
                                                        // received, and slot 103 accumulates the differences
                                                        // between successive values.
                                                        long newvol = 0;
                                                        long.TryParse(element.Value, out newvol);
                                                        long.TryParse(index_rtdata[Symbol].data[20], out oldvol);
                                                        // A zero previous value, whether the symbol's first
                                                        // update or unparseable text, makes the change zero:
                                                        // for example an empty slot 20 and a new value of
                                                        // 1500 adds nothing to slot 103 and just stores
                                                        // 1500.
                                                        if (oldvol == 0)
                                                        {
                                                            // 前回値が無い場合は今回値で代用
                                                            oldvol = newvol;
                                                        }
                                                        // 変化分
                                                        long volchange = newvol - oldvol;
                                                        // 合算
                                                        long oldvol2 = 0;
                                                        // Example: slot 20 holds "1000", slot 103 holds
                                                        // "200" and the new value is "1500"; the change is
                                                        // 500, slot 103 becomes "700" and slot 20 becomes
                                                        // "1500". A smaller new value gives a negative
                                                        // change and lowers the sum.
                                                        long.TryParse(index_rtdata[Symbol].data[103], out oldvol2);
                                                        oldvol2 += volchange;

                                                        // Slot 20 gets the received text unchanged, not
                                                        // newvol, so a value that failed to parse is stored
                                                        // as it came.
                                                        index_rtdata[Symbol].data[20] = element.Value;
                                                        index_rtdata[Symbol].data[103] = oldvol2.ToString();

                                                        break;
                                                    //PriceTime
                                                    case "pricetime":
                                                        index_rtdata[Symbol].data[5] = element.Value;
                                                        break;                                                   
                                                    // DayPriceCompare
                                                    case "daypricecompare":
                                                        index_rtdata[Symbol].data[6] = element.Value;
                                                        break;
                                                    // DayPriceStatus
                                                    case "daypricestatus":
                                                        index_rtdata[Symbol].data[7] = element.Value;
                                                        break;
                                                    // ActualPrice
                                                    case "actualprice":
                                                        index_rtdata[Symbol].data[8] = element.Value;
                                                        break;
                                                    // ActualPriceTime
                                                    case "actualpricetime":
                                                        index_rtdata[Symbol].data[9] = element.Value;
                                                        break;
                                                    // Close
                                                    case "close":
                                                        index_rtdata[Symbol].data[10] = element.Value;
                                                        break;
                                                    // CloseTime
                                                    case "closetime":
                                                        index_rtdata[Symbol].data[11] = element.Value;
                                                        break;
                                                    // Change
                                                    case "change":
                                                        index_rtdata[Symbol].data[12] = element.Value;
                                                        break;
                                                    // PercentChange
                                                    case "percentchange":
                                                        index_rtdata[Symbol].data[13] = element.Value;
                                                        break;
                                                    // Open
                                                    case "open":
                                                        index_rtdata[Symbol].data[14] = element.Value;
                                                        break;
                                                    // OpenTime
                                                    case "opentime":
                                                        index_rtdata[Symbol].data[15] = element.Value;
                                                        break;
                                                    // High
                                                    case "high":
                                                        index_rtdata[Symbol].data[16] = element.Value;
                                                        break;
                                                    // HighTime
                                                    case "hightime":
                                                        index_rtdata[Symbol].data[17] = element.Value;
                                                        break;
                                                    // Low
                                                    case "low":
                                                        index_rtdata[Symbol].data[18] = element.Value;
                                                        break;
                                                    // LowTime
                                                    case "lowtime":
                                                        index_rtdata[Symbol].data[19] = element.Value;
                                                        break;
                                                    // DayVolumeTime
                                                    case "dayvolumetime":
                                                        // Besides storing the time in slot 21, a
                                                        // dayvolumetime element resets the slot 103 sum to
                                                        // "0"; within one message the element order decides
                                                        // whether a dayvolume change from the same message
                                                        // survives that reset.
                                                        index_rtdata[Symbol].data[21] = element.Value;

                                                        index_rtdata[Symbol].data[103] = "0";
                                                        break;
                                                    // Vwap
                                                    case "vwap":
                                                        index_rtdata[Symbol].data[22] = element.Value;
                                                        break;
                                                    // AskSize
                                                    case "asksize":
                                                        // Slots 23 to 27 are not written by any case, so the
                                                        // ask fields start at 28: size, price, time, quote
                                                        // flag and market size, followed by ten depth sizes
                                                        // and ten depth prices.
                                                        index_rtdata[Symbol].data[28] = element.Value;
                                                        break;
                                                    // Ask
                                                    case "ask":
                                                        index_rtdata[Symbol].data[29] = element.Value;
                                                        break;
                                                    // AskTime
                                                    case "asktime":
                                                        index_rtdata[Symbol].data[30] = element.Value;
                                                        break;
                                                    // AskQuoteFlag
                                                    case "askquoteflag":
                                                        index_rtdata[Symbol].data[31] = element.Value;
                                                        break;
                                                    // AskMarketSize
                                                    case "askmarketsize":
                                                        index_rtdata[Symbol].data[32] = element.Value;
                                                        break;
                                                    // AskSize1
                                                    case "asksize1":
                                                        // asksize1 to asksize10 occupy slots 33 to 42 and
                                                        // ask1 to ask10 occupy 43 to 52, so depth level n is
                                                        // slot 32+n for its size and 42+n for its price.
                                                        index_rtdata[Symbol].data[33] = element.Value;
                                                        break;
                                                    // AskSize2
                                                    case "asksize2":
                                                        index_rtdata[Symbol].data[34] = element.Value;
                                                        break;
                                                    // AskSize3
                                                    case "asksize3":
                                                        index_rtdata[Symbol].data[35] = element.Value;
                                                        break;
                                                    // AskSize4
                                                    case "asksize4":
                                                        index_rtdata[Symbol].data[36] = element.Value;
                                                        break;
                                                    // AskSize5
                                                    case "asksize5":
                                                        index_rtdata[Symbol].data[37] = element.Value;
                                                        break;
                                                    // AskSize6
                                                    case "asksize6":
                                                        index_rtdata[Symbol].data[38] = element.Value;
                                                        break;
                                                    // AskSize7
                                                    case "asksize7":
                                                        index_rtdata[Symbol].data[39] = element.Value;
                                                        break;
                                                    // AskSize8
                                                    case "asksize8":
                                                        index_rtdata[Symbol].data[40] = element.Value;
                                                        break;
                                                    // AskSize9
                                                    case "asksize9":
                                                        index_rtdata[Symbol].data[41] = element.Value;
                                                        break;
                                                    // AskSize10
                                                    case "asksize10":
                                                        index_rtdata[Symbol].data[42] = element.Value;
                                                        break;
                                                    // Ask1
                                                    case "ask1":
                                                        index_rtdata[Symbol].data[43] = element.Value;
                                                        break;
                                                    // Ask2
                                                    case "ask2":
                                                        index_rtdata[Symbol].data[44] = element.Value;
                                                        break;
                                                    // Ask3
                                                    case "ask3":
                                                        index_rtdata[Symbol].data[45] = element.Value;
                                                        break;
                                                    // Ask4
                                                    case "ask4":
                                                        index_rtdata[Symbol].data[46] = element.Value;
                                                        break;
                                                    // Ask5
                                                    case "ask5":
                                                        index_rtdata[Symbol].data[47] = element.Value;
                                                        break;
                                                    // Ask6
                                                    case "ask6":
                                                        index_rtdata[Symbol].data[48] = element.Value;
                                                        break;
                                                    // Ask7
                                                    case "ask7":
                                                        index_rtdata[Symbol].data[49] = element.Value;
                                                        break;
                                                    // Ask8
                                                    case "ask8":
                                                        index_rtdata[Symbol].data[50] = element.Value;
                                                        break;
                                                    // Ask9
                                                    case "ask9":
                                                        index_rtdata[Symbol].data[51] = element.Value;
                                                        break;
                                                    // Ask10
                                                    case "ask10":
                                                        index_rtdata[Symbol].data[52] = element.Value;
                                                        break;
                                                    // BidSize
                                                    case "bidsize":
                                                        // The bid side mirrors the ask side 25 slots higher:
                                                        // bidsize at 53 against asksize at 28, with bid
                                                        // level n at 57+n for its size and at 67+n for its
                                                        // price.
                                                        index_rtdata[Symbol].data[53] = element.Value;
                                                        break;
                                                    // Bid
                                                    case "bid":
                                                        index_rtdata[Symbol].data[54] = element.Value;
                                                        break;
                                                    // BidTime
                                                    case "bidtime":
                                                        index_rtdata[Symbol].data[55] = element.Value;
                                                        break;
                                                    // BidQuoteFlag
                                                    case "bidquoteflag":
                                                        index_rtdata[Symbol].data[56] = element.Value;
                                                        break;
                                                    // BidMarketSize
                                                    case "bidmarketsize":
                                                        index_rtdata[Symbol].data[57] = element.Value;
                                                        break;
                                                    // BidSize1
                                                    case "bidsize1":
                                                        index_rtdata[Symbol].data[58] = element.Value;
                                                        break;
                                                    // BidSize2
                                                    case "bidsize2":
                                                        index_rtdata[Symbol].data[59] = element.Value;
                                                        break;
                                                    // BidSize3
                                                    case "bidsize3":
                                                        index_rtdata[Symbol].data[60] = element.Value;
                                                        break;
                                                    // BidSize4
                                                    case "bidsize4":
                                                        index_rtdata[Symbol].data[61] = element.Value;
                                                        break;
                                                    // BidSize5
                                                    case "bidsize5":
                                                        index_rtdata[Symbol].data[62] = element.Value;
                                                        break;
                                                    // BidSize6
                                                    case "bidsize6":
                                                        index_rtdata[Symbol].data[63] = element.Value;
                                                        break;
                                                    // BidSize7
                                                    case "bidsize7":
                                                        index_rtdata[Symbol].data[64] = element.Value;
                                                        break;
                                                    // BidSize8
                                                    case "bidsize8":
                                                        index_rtdata[Symbol].data[65] = element.Value;
                                                        break;
                                                    // BidSize9
                                                    case "bidsize9":
                                                        index_rtdata[Symbol].data[66] = element.Value;
                                                        break;
                                                    // BidSize10
                                                    case "bidsize10":
                                                        index_rtdata[Symbol].data[67] = element.Value;
                                                        break;
                                                    // Bid1
                                                    case "bid1":
                                                        index_rtdata[Symbol].data[68] = element.Value;
                                                        break;
                                                    // Bid2
                                                    case "bid2":
                                                        index_rtdata[Symbol].data[69] = element.Value;
                                                        break;
                                                    // Bid3
                                                    case "bid3":
                                                        index_rtdata[Symbol].data[70] = element.Value;
                                                        break;
                                                    // Bid4
                                                    case "bid4":
                                                        index_rtdata[Symbol].data[71] = element.Value;
                                                        break;
                                                    // Bid5
                                                    case "bid5":
                                                        index_rtdata[Symbol].data[72] = element.Value;
                                                        break;
                                                    // Bid6
                                                    case "bid6":
                                                        index_rtdata[Symbol].data[73] = element.Value;
                                                        break;
                                                    // Bid7
                                                    case "bid7":
                                                        index_rtdata[Symbol].data[74] = element.Value;
                                                        break;
                                                    // Bid8
                                                    case "bid8":
                                                        index_rtdata[Symbol].data[75] = element.Value;
                                                        break;
                                                    // Bid9
                                                    case "bid9":
                                                        index_rtdata[Symbol].data[76] = element.Value;
                                                        break;
                                                    // Bid10
                                                    case "bid10":
                                                        index_rtdata[Symbol].data[77] = element.Value;
                                                        break;
                                                    // Over
                                                    case "over":
                                                        index_rtdata[Symbol].data[78] = element.Value;
                                                        break;
                                                    // Under
                                                    case "under":
                                                        index_rtdata[Symbol].data[79] = element.Value;
                                                        break;
                                                    // ExecutionVolume
                                                    case "executionvolume":
                                                        index_rtdata[Symbol].data[80] = element.Value;
                                                        break;
                                                    // Turnover
                                                    case "turnover":
                                                        index_rtdata[Symbol].data[81] = element.Value;
                                                        break;
                                                    // TradeUnit
                                                    case "tradeunit":
                                                        index_rtdata[Symbol].data[82] = element.Value;
                                                        break;
                                                    // CurrentMaturity
                                                    case "currentmaturity":
                                                        index_rtdata[Symbol].data[83] = element.Value;
                                                        break;
                                                    // EveClose
                                                    case "eveclose":
                                                        index_rtdata[Symbol].data[84] = element.Value;
                                                        break;
                                                    // EveCloseTime
                                                    case "eveclosetime":
                                                        index_rtdata[Symbol].data[85] = element.Value;
                                                        break;
                                                    // RegulationType
                                                    case "regulationtype":
                                                        // regulationtype goes to slot 87, so slot 86,
                                                        // between eveclosetime at 85 and this case, is not
                                                        // written by this switch.
                                                        index_rtdata[Symbol].data[87] = element.Value;
                                                        break;
                                                    // RegulationTime
                                                    case "regulationtime":
                                                        index_rtdata[Symbol].data[88] = element.Value;
                                                        break;
                                                    // MarketCap
                                                    case "marketcap":
                                                        index_rtdata[Symbol].data[89] = element.Value;
                                                        break;
                                                    // EarningsPerShare
                                                    case "earningspershare":
                                                        index_rtdata[Symbol].data[90] = element.Value;
                                                        break;
                                                    // DividendPerShare
                                                    case "dividendpershare":
                                                        index_rtdata[Symbol].data[91] = element.Value;
                                                        break;
                                                    // Cper
                                                    case "cper":
                                                        index_rtdata[Symbol].data[92] = element.Value;
                                                        break;
                                                    // Per
                                                    case "per":
                                                        index_rtdata[Symbol].data[93] = element.Value;
                                                        break;
                                                    // Pbr
                                                    case "pbr":
                                                        index_rtdata[Symbol].data[94] = element.Value;
                                                        break;
                                                    // ReturnOnEquity
                                                    case "returnonequity":
                                                        index_rtdata[Symbol].data[95] = element.Value;
                                                        break;
                                                    // BalanceSheetDate
                                                    case "balancesheetdate":
                                                        index_rtdata[Symbol].data[96] = element.Value;
                                                        break;
                                                    // YearHighPrice
                                                    case "yearhighprice":
                                                        index_rtdata[Symbol].data[97] = element.Value;
                                                        break;
                                                    // YearLowPrice
                                                    case "yearlowprice":
                                                        index_rtdata[Symbol].data[98] = element.Value;
                                                        break;
                                                    // LastHighPrice
                                                    case "lasthighprice":
                                                        index_rtdata[Symbol].data[99] = element.Value;
                                                        break;
                                                    // LastLowPrice
                                                    case "lastlowprice":
                                                        // lastlowprice at 100 is the highest slot filled
                                                        // directly from an element; 101 and 102 are not
                                                        // written here, and 103 holds the derived volume
                                                        // sum.
                                                        index_rtdata[Symbol].data[100] = element.Value;
                                                        break;
                                        
                                                    // Keys without a case are not stored, but control
                                                    // still reaches the change mark after the switch, so
                                                    // an unknown element on its own flags its symbol as
                                                    // changed.
                                                    default:

                                                        // 無視リスト（未知と表示しない項目）
                                                        string lowerkey = Key.ToLower();
                                                        // The inner switch has no case labels, only default,
                                                        // so every unmatched key is logged; Key is already
                                                        // lowercase, so lowerkey equals it.
                                                        switch (lowerkey)
                                                        {

                                                            default:

                                                                // 処理で用いない未知のデータ発見
                                                                string msg = string.Format("未知の指標発見![{0}]", Key);
                                                                // The error is logged for each occurrence, so a
                                                                // recurring unknown element produces one error line
                                                                // for every message that contains it.
                                                                log.Error(msg, "StartIndexInfoStreaming");
                                                                break;
                                                        }
                                                        break;
                                                    }

                                                // 変化したらtrue
                                                index_rtdata_update[Symbol] = true;

                                                // 報告
                                                m_recvstatus_index = eRecvStatus.Recived;
                                            }
                                        }

                                    }
                                    catch (RpcException ex)
                                    {
                                        // Only a Cancelled status is rethrown from here, to the
                                        // RpcException handler after the read loop; any other
                                        // RpcException raised while applying elements passes
                                        // through this handler without a log line, and reading
                                        // continues.
                                        if (ex.Status.StatusCode == StatusCode.Cancelled)
                                        {
                                            // キャンセルは自分でした
                                            log.Info(string.Format("自分で受信キャンセルした"), "StartIndexInfoStreaming");

                                            // キャンセルは止める
                                            throw ex;
                                        }
                                    }
                                    catch (IOException ex)
                                    {
                                        // An IOException is logged with its full text, the rest of
                                        // this message's elements are dropped, and the stream
                                        // keeps being read.
                                        string msg;
                                        msg = "受信エラー発生(" + ex.ToString() + ")";
                                        // 継続
                                        log.Error(msg, "StartIndexInfoStreaming");
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any other exception is handled the same way: it is
                                        // logged, the rest of the message is skipped, and the next
                                        // message is read.
                                        string msg;
                                        msg = "受信エラー発生(" + ex.ToString() + ")";
                                        // 継続
                                        log.Error(msg, "StartIndexInfoStreaming");
                                    }
                                }
                            }
                        }
                        catch (RpcException ex)
                        {
                            // Reached when a read or the rethrow above fails with an RpcException,
                            // including Cancelled caused by the token passed to the call; both
                            // branches end this call and move on to the reconnect delay, where the
                            // loop condition decides whether to go on.
                            if (ex.Status.StatusCode == StatusCode.Cancelled)
                            {
                                // キャンセルは自分でした
                                log.Info(string.Format("受信キャンセルした"), "StartIndexInfoStreaming");
                            }
                            else
                            {
                                // A gRPC failure other than Cancelled is logged as a warning
                                // rather than an error, and the next pass opens a new call.
                                string msg;
                                msg = "受信エラー発生(" + ex.ToString() + ")";
                                // 継続
                                log.Warn(msg, "StartIndexInfoStreaming");
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any other exception that escapes the read loop is logged as an
                            // error; as in the cases above, it ends only this call, not the
                            // method.
                            string msg;
                            msg = "受信エラー発生(" + ex.ToString() + ")";
                            // 継続
                            log.Error(msg, "StartIndexInfoStreaming");
                        }

                        // キャンセル追加
                        m_recvstatus_index = eRecvStatus.EscapeRecv;
                        // EscapeRecv is set before the call is disposed and stays until the next
                        // pass sets StartRecv or the method sets End.
                        log.Info("", "StartIndexInfoStreaming");
                    }
                    // 再接続前に待機
                    await Task.Delay(1000, cancelToken).ContinueWith(t => { });
                }
                catch (Exception ex)
                {
                    // Failures while setting up the call are logged and retried after a short
                    // delay.
                    log.Fatal(ex.ToString(), "StartIndexInfoStreaming");
                    // Here, as in the delay after each call, ContinueWith with an empty body turns
                    // the delay's cancellation into a normally completed task, so cancelling
                    // during the wait ends it early without an exception; the loop condition then
                    // sees the token and exits.
                    await Task.Delay(1000, cancelToken).ContinueWith(t => { });
                    continue;
                }
            }

            // Reached when the flag is cleared, when the token is cancelled, or through the early
            // cancel check at the top of a pass; End is published and the flag is cleared so that
            // a later call can start streaming again.
            m_recvstatus_index = eRecvStatus.End;
            m_isStartIndexInfoStreaming = false;
        }

        // チャンネルを閉じる
        public static void Terminate()
        {
            log.Info("Terminate", "Terminate");
            // The whole shutdown runs under lockObject, so it does not interleave with other code
            // that takes the same lock.
            lock (lockObject)
            {
                try
                {
                    // シャットダウン
                    if (m_channel != null)
                    {
                        // ShutdownAsync is waited on synchronously, so this method blocks until
                        // the channel has finished shutting down; only m_channel is shut down
                        // here, while the order-notify channel field is set to null below.
                        m_channel.ShutdownAsync().Wait();
                    }
                    // If the shutdown throws, these assignments are skipped and the old references
                    // remain; the exception is logged and not rethrown.
                    m_channel = null;
                    m_channel_ordernotify = null;
                    m_client = null;
                    m_client_ordernotify = null;
                }
                catch (Exception ex)
                {
                    string msg;
                    msg = "シャットダウンでエラー発生(" + ex.ToString() + ")";
                    // 処理中断
                    log.Error(msg,"Terminate");
                }
            }
        }
        /// <summary>
        /// Returns the empty string for an unknown order id; otherwise it takes the last entry of
        /// the order's OrderDetails and returns its RecType name, a hyphen and its tradeDetailState
        /// name.
        /// </summary>
        public static string GetOrderStatefromOrderNotification(string aOrderID)
        {
            OrderInfo info;
            lock (dic_orderinfo_lockObject)
            {
                // Only the lookup runs under dic_orderinfo_lockObject; the found reference is kept
                // and read after the lock has been released.
                if (dic_orderinfo.ContainsKey(aOrderID))
                {
                }
                else
                {
                    return "";
                }
                info = dic_orderinfo[aOrderID];
            }
            // Last throws InvalidOperationException when OrderDetails is empty, so an order stored
            // without details fails here instead of returning the empty string.
            OrderDetailInfo detail = info.OrderDetails.Last();

            // The numeric fields are cast to enums, and Enum.ToString gives the member name, or
            // the number itself when the enum defines no member for that value.
            RecType reccode = (RecType)detail.RecType;
            tradeDetailState state = (tradeDetailState)detail.State;
            return reccode.ToString() + "-" + state.ToString();
        }

        

        /// <summary>
        /// Decodes OrderInfo.RecvTime, read as a fourteen-digit decimal laid out as yyyyMMddHHmmss,
        /// into res_dt; it returns false without touching res_dt when the order id is unknown.
        /// </summary>
        public static bool GetRecvDateTimefromOrderNotification(string aOrderID, ref DateTime res_dt)
        {
            OrderInfo info;
            lock (dic_orderinfo_lockObject)
            {
                if (dic_orderinfo.ContainsKey(aOrderID))
                {
                }
                else
                {
                    return false;
                }
                info = dic_orderinfo[aOrderID];
            }
            long i = info.RecvTime;
            // Each part is taken by subtracting the larger parts already found and dividing by the
            // next power of ten: 10^10 leaves the four year digits, 10^8 the month, 10^6 the day,
            // 10^4 the hour, 10^2 the minute, and the remainder is the seconds.
            int year = (int)(i / 10000000000);
            int month = (int)((i - year*10000000000) / 100000000);
            int day = (int)((i - year * 10000000000 - month * 100000000) / 1000000);
            int hour = (int)((i - year * 10000000000 - month * 100000000 - day * 1000000) / 10000);
            int min = (int)((i - year * 10000000000 - month * 100000000 - day * 1000000 - hour * 10000) / 100);
            int sec = (int)(i - year * 10000000000 - month * 100000000 - day * 1000000 - hour * 10000 - min * 100);
            // The DateTime constructor throws ArgumentOutOfRangeException for impossible parts,
            // for example year 0 from a RecvTime of 0, and that exception reaches the caller; the
            // result has DateTimeKind.Unspecified and whole seconds only.
            res_dt = new DateTime(year, month, day, hour, min , sec);

            return true;
        }

        // 以下RestAPIから取得した注文データを抜き出す
        public static string GetOrderStatefromRESTAPIDATA(string aOrderID)
        {
            // The REST lists are refreshed here only when both are null; if either exists, the
            // lists are searched as they stand, and after RestoreOrderInfoRESTAPI each list is
            // still checked for null on its own.
            if (OrderInfo現物RESTAPI == null && OrderInfo信用RESTAPI == null)
            {
                // 初期化
                RestoreOrderInfoRESTAPI();
            }
            if (OrderInfo現物RESTAPI != null)
            {
                lock (lock_OrderInfo現物RESTAPI)
                {
                    // The stock list is searched first and its first matching orderID returns at
                    // once; the margin list is searched only when no stock entry matched.
                    foreach (OrderListStockInfo stock in OrderInfo現物RESTAPI)
                    {
                        if (stock.orderID == aOrderID)
                        {
                            // As in the notification variant, the result joins the last
                            // tradeDetail's recType and tradeDetailState with a hyphen, and Last
                            // throws when tradeDetails is empty.
                            tradeDetail last = stock.tradeDetails.Last();
                            return last.recType.ToString() + "-" + last.tradeDetailState.ToString();
                        }
                    }
                }
            }
            // The margin lock is taken only after the stock lock has been released, so this method
            // never holds the two locks at once.
            if (OrderInfo信用RESTAPI != null)
            {
                lock (lock_OrderInfo信用RESTAPI)
                {
                    foreach (OrderListMarginInfo margin in OrderInfo信用RESTAPI)
                    {
                        if (margin.orderID == aOrderID)
                        {
                            tradeDetail last = margin.tradeDetails.Last();
                            return last.recType.ToString() + "-" + last.tradeDetailState.ToString();
                        }
                    }

                }
            }
            // The empty string means the id is in neither list, the same convention as
            // GetOrderStatefromOrderNotification.
            return "";
        }

        /// <summary>
        /// Finds the first stock entry with the id, otherwise the first margin entry, parses its
        /// recvDateTime as a long and decodes it in the same way as
        /// GetRecvDateTimefromOrderNotification.
        /// </summary>
        public static bool GetRecvDateTimefromRESTAPIDATA(string aOrderID, ref DateTime res_dt)
        {
            // nDate stays 0 as the not-found marker, so an entry whose recvDateTime parses to 0
            // counts as not found and also sends the search on to the margin list.
            long nDate = 0;
            if (OrderInfo現物RESTAPI == null && OrderInfo信用RESTAPI == null)
            {
                // 初期化
                RestoreOrderInfoRESTAPI();
            }
            if (OrderInfo現物RESTAPI != null)
            {
                lock (lock_OrderInfo現物RESTAPI)
                {
                    foreach (OrderListStockInfo stock in OrderInfo現物RESTAPI)
                    {
                        if (stock.orderID == aOrderID)
                        {
                            // long.Parse throws on text that is not an integer and on null, so a
                            // malformed recvDateTime raises an exception out of this method; the
                            // lock statement still releases the lock.
                            nDate = long.Parse(stock.recvDateTime);
                            break;
                        }
                    }
                }
            }
            // The margin list is searched only when the stock search produced nothing, the same
            // priority as in GetOrderStatefromRESTAPIDATA.
            if (nDate == 0)
            {
                if (OrderInfo信用RESTAPI != null)
                {
                    lock (lock_OrderInfo信用RESTAPI)
                    {
                        foreach (OrderListMarginInfo margin in OrderInfo信用RESTAPI)
                        {
                            if (margin.orderID == aOrderID)
                            {
                                nDate = long.Parse(margin.recvDateTime);
                                break;
                            }
                        }

                    }
                }
            }
            // Returning false leaves res_dt as the caller passed it.
            if (nDate == 0)
            {
                return false;
            }

            long i = nDate;
            // The same digit splitting as above: for a value laid out as yyyyMMddHHmmss, i / 10^10
            // keeps yyyy, and each later step removes the parts already taken before dividing.
            int year = (int)(i / 10000000000);
            int month = (int)((i - year * 10000000000) / 100000000);
            int day = (int)((i - year * 10000000000 - month * 100000000) / 1000000);
            int hour = (int)((i - year * 10000000000 - month * 100000000 - day * 1000000) / 10000);
            int min = (int)((i - year * 10000000000 - month * 100000000 - day * 1000000 - hour * 10000) / 100);
            int sec = (int)(i - year * 10000000000 - month * 100000000 - day * 1000000 - hour * 10000 - min * 100);
            res_dt = new DateTime(year, month, day, hour, min, sec);

            return true;
        }
        /// <summary>
        /// Returns OrderInfo.ToString() for a known id and the empty string otherwise; the lock
        /// covers only the lookup, and the text is produced after it has been released.
        /// </summary>
        public static string GetOrderInfoJsonfromOrderNotification(string aOrderID)
        {
            OrderInfo info;
            lock (dic_orderinfo_lockObject)
            {
                if (dic_orderinfo.ContainsKey(aOrderID))
                {
                }
                else
                {
                    return "";
                }
                info = dic_orderinfo[aOrderID];
            }
            return info.ToString();
        }

        // 以下RestAPIから取得した注文データを抜き出す
        public static string GetOrderInfoJsonfromRESTAPIDATA_Stock(string aOrderID)
        {
            OrderListStockInfo res = null;
            // The refresh condition still tests both lists, so a stock query does not trigger
            // RestoreOrderInfoRESTAPI while a margin list exists.
            if (OrderInfo現物RESTAPI == null && OrderInfo信用RESTAPI == null)
            {
                // 初期化
                RestoreOrderInfoRESTAPI();
            }
            if (OrderInfo現物RESTAPI != null)
            {
                lock (lock_OrderInfo現物RESTAPI)
                {
                    // Unlike the state and time getters, this scan has no break, so when several
                    // stock entries share an id, the last one in list order is returned.
                    foreach (OrderListStockInfo stock in OrderInfo現物RESTAPI)
                    {
                        if (stock.orderID == aOrderID)
                        {
                            res = stock;
                        }
                    }
                }
            }
            if (res == null)
            {
                return "";
            }
            // Newtonsoft serializes the entry after the lock has been released; an id that matches
            // no stock entry, including one present only in the margin list, yields the empty
            // string.
            return JsonConvert.SerializeObject(res);
        }

        /// <summary>
        /// The margin counterpart of the stock JSON getter: it uses the same refresh rule and the
        /// same last-match scan, but searches only OrderInfo信用RESTAPI.
        /// </summary>
        public static string GetOrderInfoJsonfromRESTAPIDATA_Margin(string aOrderID)
        {
            OrderListMarginInfo res = null;
            if (OrderInfo現物RESTAPI == null && OrderInfo信用RESTAPI == null)
            {
                // 初期化
                RestoreOrderInfoRESTAPI();
            }
            if (OrderInfo信用RESTAPI != null)
            {
                lock (lock_OrderInfo信用RESTAPI)
                {
                    foreach (OrderListMarginInfo margin in OrderInfo信用RESTAPI)
                    {
                        if (margin.orderID == aOrderID)
                        {
                            // There is no break here either, so the last margin entry with this id
                            // is the one that gets serialized.
                            res = margin;
                        }
                    }
                }
            }
            if (res == null)
            {
                return "";
            }
            // Serialization uses Newtonsoft's default settings, so the JSON property names follow
            // the OrderListMarginInfo member names unless attributes on that type change them.
            return JsonConvert.SerializeObject(res);
        }
    }
}
