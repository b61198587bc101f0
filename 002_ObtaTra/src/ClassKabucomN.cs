/*
 * Wraps chart-leg queries and order submission for a REST trading API, and maps an order result
 * code to its Japanese label. The three chart-leg methods share one procedure: log, call init(),
 * build a relative path with a query string, prefix it with RESTAPI_URL, attach Bearer and
 * x-api-key headers, send through the shared http_client and block until the reply arrives. Each
 * returns the raw body on HTTP 200. Any other status comes back as a small hand-built JSON object
 * holding the status name and the escaped body, so callers must inspect the string to tell success
 * from failure. The two order methods do no HTTP work here and hand every argument to
 * RestApiClient. GetOrderErrorDetails works on the code string alone and shares no state with the
 * rest.
 */
using System;

namespace ObtaTra
{
    public partial class ClassKabucomN
    {
        /// <summary>
        /// Queries chart-leg/option. ticket and legType are always sent, from only when it is not
        /// the empty string, and count only when it is nonzero. Values are concatenated without any
        /// escaping, so the caller must pass text that is already valid inside a query string.
        /// </summary>
        public string RestAPI_ChartLegOption(string accessTocken, string apikey, string ticket, string legType, string from = "", long count = 0)// ObtaTra
        {
            log.Info("");
            // init() runs before the request is built, so it precedes every use of http_client and
            // RESTAPI_URL below.
            init();

            System.Net.Http.HttpRequestMessage my_req = new System.Net.Http.HttpRequestMessage();
            my_req.Method = System.Net.Http.HttpMethod.Get;
            string apiuri = "chart-leg/option";
            // first_para records whether the '?' separator has been written. It starts false, so
            // the ticket branch always writes '?' and every later parameter writes '&'. Example:
            // ticket "A", legType "0", from "", count 5 gives
            // chart-leg/option?ticket=A&legType=0&count=5.
            bool first_para = false;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "ticket=" + ticket;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "legType=" + legType;
            // The empty string marks an omitted from. A null from is not equal to the empty
            // string, so it still enters this block; because concatenating null adds no text, the
            // result is a bare "from=".
            if (from != "")
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "from=" + from;
            }
            // A count of 0 leaves the parameter out. Any other value, negative ones included, is
            // written with ToString.
            if (count != 0)
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "count=" + count.ToString();
            }
            // The relative path is appended directly to RESTAPI_URL. The combined text must form
            // an absolute URI, or the Uri constructor throws before anything is sent.
            my_req.RequestUri = new Uri(RESTAPI_URL + apiuri);
            // Both headers are set on this request rather than on the shared http_client. The
            // client therefore carries no token of its own, and each call may use a different
            // token and key.
            my_req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);
            my_req.Headers.Add("x-api-key", apikey);
            // A new HttpRequestMessage is built on every call because HttpClient refuses to send
            // the same request instance twice.
            var respChartLeg = http_client.SendAsync(my_req);
            // Wait blocks the calling thread until the send completes. A transport failure or
            // cancellation surfaces here as an AggregateException, not as the error JSON below.
            respChartLeg.Wait();
            log.Info(respChartLeg.Result.StatusCode.ToString());
            // The body is read once here for the log and again below for the return value, so the
            // full body also ends up in the log.
            log.Info(respChartLeg.Result.Content.ReadAsStringAsync().Result);

            // Only status 200 counts as success. Every other code, including other 2xx codes, goes
            // to the error wrapper.
            if (respChartLeg.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return respChartLeg.Result.Content.ReadAsStringAsync().Result;
            }

            // Builds {"error":"original_error","StatusCode":"<name>","result":"<body>"} by hand.
            // Double quotes inside the body are backslash-escaped so the body sits inside the
            // result string: a body {"Code":4001} becomes "result":"{\"Code\":4001}". StatusCode
            // holds the enum name, such as NotFound for 404, not the number.
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + respChartLeg.Result.StatusCode.ToString()
                + "\",\"result\":\"" + respChartLeg.Result.Content.ReadAsStringAsync().Result.Replace("\"","\\\"")+ "\"}";
        }

        /// <summary>
        /// Same procedure as RestAPI_ChartLegOption, differing only in the chart-leg/index path.
        /// Any change to query building, headers or error wrapping has to be repeated in all three
        /// chart-leg methods to keep them consistent.
        /// </summary>
        public string RestAPI_ChartLegIndex(string accessTocken, string apikey, string ticket, string legType, string from = "", long count = 0)// ObtaTra
        {
            log.Info("");
            init();
            System.Net.Http.HttpRequestMessage my_req = new System.Net.Http.HttpRequestMessage();
            my_req.Method = System.Net.Http.HttpMethod.Get;
            string apiuri = "chart-leg/index";
            bool first_para = false;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "ticket=" + ticket;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "legType=" + legType;
            if (from != "")
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "from=" + from;
            }
            if (count != 0)
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "count=" + count.ToString();
            }
            my_req.RequestUri = new Uri(RESTAPI_URL + apiuri);
            my_req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);
            my_req.Headers.Add("x-api-key", apikey);
            var respChartLeg = http_client.SendAsync(my_req);
            respChartLeg.Wait();
            log.Info(respChartLeg.Result.StatusCode.ToString());
            log.Info(respChartLeg.Result.Content.ReadAsStringAsync().Result);

            if (respChartLeg.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return respChartLeg.Result.Content.ReadAsStringAsync().Result;
            }
            return "{\"error\":\"original_error\",\"StatusCode\":\"" + respChartLeg.Result.StatusCode.ToString()
                 + "\",\"result\":\"" + respChartLeg.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        /// <summary>
        /// Same procedure again for the chart-leg/fx path, with the same parameter rules for from
        /// and count and the same 200-or-wrapper return.
        /// </summary>
        public string RestAPI_ChartLegFx(string accessTocken, string apikey, string ticket, string legType, string from = "", long count = 0)// ObtaTra
        {
            log.Info("");
            init();

            System.Net.Http.HttpRequestMessage my_req = new System.Net.Http.HttpRequestMessage();
            my_req.Method = System.Net.Http.HttpMethod.Get;
            string apiuri = "chart-leg/fx";
            bool first_para = false;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "ticket=" + ticket;
            if (first_para == false)
            {
                apiuri += "?";
            }
            else
            {
                apiuri += "&";
            }
            first_para = true;
            apiuri = apiuri + "legType=" + legType;
            if (from != "")
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "from=" + from;
            }
            if (count != 0)
            {
                if (first_para == false)
                {
                    apiuri += "?";
                }
                else
                {
                    apiuri += "&";
                }
                first_para = true;
                apiuri = apiuri + "count=" + count.ToString();
            }
            my_req.RequestUri = new Uri(RESTAPI_URL + apiuri);
            my_req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", accessTocken);
            my_req.Headers.Add("x-api-key", apikey);
            var respChartLeg = http_client.SendAsync(my_req);
            respChartLeg.Wait();
            log.Info(respChartLeg.Result.StatusCode.ToString());
            log.Info(respChartLeg.Result.Content.ReadAsStringAsync().Result);

            if (respChartLeg.Result.StatusCode == System.Net.HttpStatusCode.OK)
            {
                return respChartLeg.Result.Content.ReadAsStringAsync().Result;
            }

            return "{\"error\":\"original_error\",\"StatusCode\":\"" + respChartLeg.Result.StatusCode.ToString()
                + "\",\"result\":\"" + respChartLeg.Result.Content.ReadAsStringAsync().Result.Replace("\"", "\\\"") + "\"}";
        }

        /// <summary>
        /// Tests the code for equality in a fixed order and returns on the first match. If two
        /// compared values were equal, the earlier line would decide. Most labels repeat the name
        /// of the value they are compared with. Unlike the chart-leg methods, it does not call
        /// init() and touches no HTTP state.
        /// </summary>
        public String GetOrderErrorDetails(String aCode)
        {
            log.Info("");
            // "0" is the success code and is checked first, followed by 異常終了コード. An empty or null
            // code passes through every test without a match.
            if ("0" == aCode) return "正常終了コード";
            if (異常終了コード == aCode) return "異常終了コード";

            // Codes 2, 5 and 8 are compared against inline literal strings; all later checks
            // compare against named values.
            if (aCode == "2") return "口座番号未存在エラー";
            if (aCode == "5") return "注文有効期限不正エラー";
            if (aCode == "8") return "返済建玉情報不正エラー";

            if (aCode == 銘柄情報不正エラー) return "銘柄情報不正エラー";

            if (aCode == 先物夕場取引日付エラー) return "先物夕場取引日付エラー";
            if (aCode == 取引数量単位エラー) return "取引数量単位エラー";
            if (aCode == 取引数量不正エラー) return "取引数量不正エラー";
            if (aCode == 呼値不正エラー) return "呼値不正エラー";
            if (aCode == 制限値幅エラー) return "制限値幅エラー";
            if (aCode == 取引値段不正エラー) return "取引値段不正エラー";
            if (aCode == 可能額不正エラー) return "可能額不正エラー";
            if (aCode == 信用取引情報不正エラー) return "信用取引情報不正エラー";
            if (aCode == 口座種別不正エラー) return "口座種別不正エラー";
            if (aCode == 取引所重複電文エラー) return "取引所重複電文エラー";
            if (aCode == 指定注文未存在エラー) return "指定注文未存在エラー";
            if (aCode == 指定注文有効期限切れエラー) return "指定注文有効期限切れエラー";
            if (aCode == 指定注文約定済エラー) return "指定注文約定済エラー";
            if (aCode == 指定注文明細未存在エラー) return "指定注文明細未存在エラー";
            if (aCode == 建玉返済期日超過エラー) return "建玉返済期日超過エラー";
            if (aCode == 指定注文終了済エラー) return "指定注文終了済エラー";
            if (aCode == 訂正内容不正エラー) return "訂正内容不正エラー";
            if (aCode == トリガ訂正エラー) return "トリガ訂正エラー";
            if (aCode == 取消依頼済エラー) return "取消依頼済エラー";
            if (aCode == 子注文受付エラー) return "子注文受付エラー";
            if (aCode == 空売りエラー) return "空売りエラー";
            if (aCode == 売買区分エラー) return "売買区分エラー";
            if (aCode == 自己委託区分エラー) return "自己委託区分エラー";
            if (aCode == 注文属性区分エラー) return "注文属性区分エラー";
            if (aCode == 執行条件エラー) return "執行条件エラー";
            if (aCode == 前場指定エラー) return "前場指定エラー";
            if (aCode == 値幅自動調整エラー) return "値幅自動調整エラー";
            if (aCode == カブコールID不正エラー) return "カブコールID不正エラー";
            if (aCode == 有効期間種別不正) return "有効期間種別不正";
            if (aCode == 値段不正エラー) return "値段不正エラー";
            if (aCode == 有効セッション不正) return "有効セッション不正";
            if (aCode == 値段種別不正) return "値段種別不正";
            if (aCode == 動的値段設定不正) return "動的値段設定不正";
            if (aCode == 成行発注不正) return "成行発注不正";
            if (aCode == 訂正数量チェックエラー) return "訂正数量チェックエラー";
            if (aCode == 自動注文不可エラー) return "自動注文不可エラー";
            if (aCode == 可能額戻り値エラー) return "可能額戻り値エラー";
            if (aCode == ザラバ以外での発注エラー) return "ザラバ以外での発注エラー";
            if (aCode == 受渡方法不正エラー) return "受渡方法不正エラー";
            if (aCode == 自動引落選択エラー) return "自動引落選択エラー";
            if (aCode == 自動引落選択エラー2) return "自動引落選択エラー2";
            if (aCode == 自動引落選択エラー3) return "自動引落選択エラー3";
            if (aCode == 手数料コード不正エラー) return "手数料コード不正エラー";
            if (aCode == 預り区分エラー) return "預り区分エラー";
            if (aCode == コンプライアンスエラー) return "コンプライアンスエラー";
            if (aCode == ハードリミットエラー) return "ハードリミットエラー";
            if (aCode == 派生建玉枚数制限エラー) return "派生建玉枚数制限エラー";
            if (aCode == 信用建玉枚数制限エラー) return "信用建玉枚数制限エラー";
            if (aCode == 約諾書未読エラー) return "約諾書未読エラー";
            if (aCode == 特定口座指定エラー) return "特定口座指定エラー";
            if (aCode == 信用取引指定エラー) return "信用取引指定エラー";
            if (aCode == 派生取引指定エラー) return "派生取引指定エラー";
            if (aCode == インサイダエラー) return "インサイダエラー";
            if (aCode == 立替金発生エラー) return "立替金発生エラー";
            if (aCode == 追証発生エラー) return "追証発生エラー";
            if (aCode == 保証金不足発生エラー) return "保証金不足発生エラー";
            if (aCode == 即金銘柄取引区分エラー) return "即金銘柄取引区分エラー";
            if (aCode == PTS貸株取引エラー) return "PTS貸株取引エラー";
            if (aCode == 最大決済件数エラー) return "最大決済件数エラー";
            if (aCode == 即金銘柄訂正エラー) return "即金銘柄訂正エラー";
            if (aCode == ワンショット制限エラー) return "ワンショット制限エラー";
            if (aCode == 即ビンゴエラー) return "即ビンゴエラー";
            if (aCode == W指値条件指定エラー) return "W指値条件指定エラー";
            if (aCode == リレー条件不正エラー) return "リレー条件不正エラー";
            // Here the returned label differs from the compared name, using the ± sign in place of
            // プラスマイナス.
            if (aCode == プラスマイナス指値訂正エラー) return "±指値訂正エラー";
            if (aCode == Uターン子注文複数エラー) return "Uターン子注文複数エラー";
            if (aCode == 新株予約権証券同意書エラー) return "新株予約権証券同意書エラー";
            if (aCode == PTS同意書エラー) return "PTS同意書エラー";
            if (aCode == 信用取引規制エラー) return "信用取引規制エラー";
            if (aCode == 外国証券取引規制エラー) return "外国証券取引規制エラー";
            if (aCode == トレーリングストップ規制エラー) return "トレーリングストップ規制エラー";
            if (aCode == トレーリングストップ規制エラー2) return "トレーリングストップ規制エラー2";
            if (aCode == トレーリングストップ条件エラー3) return "トレーリングストップ条件エラー3";
            if (aCode == 必要証拠金未算出エラー) return "必要証拠金未算出エラー";
            if (aCode == 訂正時最大決済件数エラー) return "訂正時最大決済件数エラー";
            if (aCode == 時間指定注文取引時間外エラー) return "時間指定注文取引時間外エラー";
            if (aCode == 場引けエラー) return "場引けエラー";
            if (aCode == ザラバ以外での発注エラー2) return "ザラバ以外での発注エラー2";
            if (aCode == OMX移行時取引規制エラー) return "OMX移行時取引規制エラー";
            if (aCode == 時間指定注文取引時間外エラー2) return "時間指定注文取引時間外エラー2";
            if (aCode == 時間指定注文取引時間外エラー3) return "時間指定注文取引時間外エラー3";
            if (aCode == 時間指定注文指定時刻エラー) return "時間指定注文指定時刻エラー";
            if (aCode == 時間指定注文指定時刻エラー2) return "時間指定注文指定時刻エラー2";
            if (aCode == 時間指定注文指定時刻エラー3) return "時間指定注文指定時刻エラー3";
            if (aCode == 時間指定注文指定時刻エラー4) return "時間指定注文指定時刻エラー4";
            if (aCode == 時間指定注文指定時刻エラー5) return "時間指定注文指定時刻エラー5";
            if (aCode == 時間指定注文指定時刻エラー6) return "時間指定注文指定時刻エラー6";
            if (aCode == 時間指定注文指定時刻エラー7) return "時間指定注文指定時刻エラー7";
            if (aCode == 時間指定注文指定時刻エラー8) return "時間指定注文指定時刻エラー8";
            if (aCode == 時間指定注文指定時刻エラー9) return "時間指定注文指定時刻エラー9";
            if (aCode == 時間指定注文指定時刻エラー10) return "時間指定注文指定時刻エラー10";
            if (aCode == 時間指定注文指定時刻エラー11) return "時間指定注文指定時刻エラー11";
            if (aCode == 一般信用キャップ付き残数超過エラー) return "一般信用キャップ付き残数超過エラー";
            if (aCode == 一般信用注文時間外) return "一般信用注文時間外";
            if (aCode == 一般信用キャップ付き有効期限エラー) return "一般信用キャップ付き有効期限エラー";
            if (aCode == 空売り規制銘柄信用新規売注文単元超過エラー) return "空売り規制銘柄信用新規売注文単元超過エラー";
            if (aCode == 代用不適格銘柄発注エラー) return "代用不適格銘柄発注エラー";
            if (aCode == 即金銘柄有効期限エラー) return "即金銘柄有効期限エラー";
            if (aCode == 即金銘柄値段種別エラー) return "即金銘柄値段種別エラー";
            if (aCode == 日経VI先物発注場エラー) return "日経VI先物発注場エラー";
            if (aCode == 一般信用期日指定エラー) return "一般信用期日指定エラー";
            if (aCode == 整理銘柄新規発注エラー) return "整理銘柄新規発注エラー";
            if (aCode == 権利修正前日以降発注エラー) return "権利修正前日以降発注エラー";
            // The label differs from the compared name here as well, wrapping 抽選銘柄 in parentheses.
            if (aCode == 受付時間外抽選銘柄) return "受付時間外(抽選銘柄)";
            if (aCode == FrontChannelID不正) return "FrontChannelID不正";
            if (aCode == 注文上限エラー) return "注文上限エラー";
            if (aCode == 内部者登録銘柄エラー) return "内部者登録銘柄エラー";
            if (aCode == デイトレ新規建注文条件エラー) return "デイトレ新規建注文条件エラー";
            if (aCode == 売建抑止エラー) return "売建抑止エラー";
            if (aCode == プレミアム料項目指定エラー) return "プレミアム料項目指定エラー";
            if (aCode == プレミアム料指定エラー) return "プレミアム料指定エラー";
            if (aCode == プレミアム料範囲エラー) return "プレミアム料範囲エラー";
            if (aCode == プレミアム料刻値エラー) return "プレミアム料刻値エラー";
            if (aCode == 信用新規買注文訂正エラー_保証金増加) return "信用新規買注文訂正エラー_保証金増加";
            if (aCode == 信用新規買時間指定注文_W指値注文エラー) return "信用新規買時間指定注文_W指値注文エラー";
            if (aCode == 信用新規買時間指定注文_W指値注文訂正エラー) return "信用新規買時間指定注文_W指値注文訂正エラー";
            if (aCode == 信用新規買不成後場指定エラー) return "信用新規買不成後場指定エラー";
            if (aCode == 手数料コース変更申込エラー) return "手数料コース変更申込エラー";
            if (aCode == 手数料コース変更申込エラー2) return "手数料コース変更申込エラー2";

            if (aCode == クロス取引発注エラー) return "クロス取引発注エラー";

            if (aCode == クロス取引訂正エラー) return "クロス取引訂正エラー";
            if (aCode == 適格投資家で発注できない成行エラー) return "適格投資家で発注できない成行エラー";
            if (aCode == 適格投資家で訂正できない成行エラー) return "適格投資家で訂正できない成行エラー";
            if (aCode == 累計で51単元以上前場の成行エラー) return "累計で51単元以上前場の成行エラー";
            if (aCode == 累計で51単元以上後場の成行エラー) return "累計で51単元以上後場の成行エラー";
            if (aCode == 累計で51単元以上前場の成行訂正エラー) return "累計で51単元以上前場の成行訂正エラー";
            if (aCode == 累計で51単元以上後場の成行訂正エラー) return "累計で51単元以上後場の成行訂正エラー";
            if (aCode == ワンショット51単元以上の成行エラー) return "ワンショット51単元以上の成行エラー";
            if (aCode == 訂正できない成行エラー) return "訂正できない成行エラー";
            if (aCode == 入札プレミアム料範囲エラー) return "入札プレミアム料範囲エラー";
            if (aCode == 入札プレミアム料刻値エラー) return "入札プレミアム料刻値エラー";
            if (aCode == 入札プレミアム料訂正エラー) return "入札プレミアム料訂正エラー";

            if (aCode == デイトレ建玉返済期日超過エラー) return "デイトレ建玉返済期日超過エラー";

            if (aCode == auマネーコネクト受付時間外エラー) return "auマネーコネクト受付時間外エラー";

            if (aCode == auマネーコネクトパラメータ不正エラー) return "auマネーコネクトパラメータ不正エラー";

            if (aCode == auマネーコネクト入金処理エラー) return "auマネーコネクト入金処理エラー";

            if (aCode == auマネーコネクトタイムアウトエラー) return "auマネーコネクトタイムアウトエラー";

            if (aCode == auマネーコネクトじぶん銀行問合せエラー) return "auマネーコネクトじぶん銀行問合せエラー";

            if (aCode == auマネーコネクトチャネルエラー) return "auマネーコネクトチャネルエラー";

            if (aCode == auマネーコネクト自動引落エラー) return "auマネーコネクト自動引落エラー";

            if (aCode == 受渡区分チェックエラー) return "受渡区分チェックエラー";
            if (aCode == 返済建玉チェックエラー) return "返済建玉チェックエラー";
            if (aCode == SOR執行条件エラー) return "SOR執行条件エラー";

            if (aCode == 発注システムの障害エラー) return "発注システムの障害エラー";

            if (aCode == 発注システムの障害エラー2) return "発注システムの障害エラー2";

            if (aCode == 可能額チェックエラー) return "可能額チェックエラー";

            if (aCode == 返済可能数量チェックエラー) return "返済可能数量チェックエラー";

            if (aCode == 代用不適格チェックエラー) return "代用不適格チェックエラー";

            if (aCode == 信用建玉返済可能数量チェックエラー) return "信用建玉返済可能数量チェックエラー";

            if (aCode == 信用建玉ID存在チェックエラー) return "信用建玉ID存在チェックエラー";

            if (aCode == 現物残高数量チェックエラー) return "現物残高数量チェックエラー";

            if (aCode == コンプラチェックエラー) return "コンプラチェックエラー";

            if (aCode == 取引番号存在チェックエラー) return "取引番号存在チェックエラー";

            if (aCode == デイトレ品受品渡返済期日チェックエラー) return "デイトレ品受品渡返済期日チェックエラー";

            if (aCode == 顧客レベルエラー) return "顧客レベルエラー";

            if (aCode == Pontaポイント処理エラー) return "Pontaポイント処理エラー";

            if (aCode == かんたん投資FrontChannelID不正) return "かんたん投資FrontChannelID不正";

            if (aCode == 返済するポジション指定なし) return "返済するポジション指定なし";

            if (aCode == 仕掛け大引け不成禁止中) return "仕掛け大引け不成禁止中";

            // A code that matches nothing comes back as this prefix followed by the code itself,
            // so callers still see the raw value. A null code yields the prefix alone, because
            // concatenating null adds no text.
            return "未知のコード-" + aCode;
        }

        /// <summary>
        /// Forwards every argument unchanged and in the same order to RestApiClient.Orderプチ株 and
        /// returns its string. Nothing is logged beyond the empty line, and no init() call or
        /// request building happens here. The defaults for comment, pointUseAmount and
        /// orderExecType are set in this signature, so callers that omit them send those values
        /// downstream.
        /// </summary>
        public String RestAPI_OrderPetitStock(String accessTockenACG, String apikey, String symbol, int buySell, int deliveryType, int accountType, double quantity, String comment = "", int pointUseAmount = 9999999, int orderExecType = 1)
        {   // ObtaTra
            log.Info("");
            return RestApiClient.Orderプチ株(accessTockenACG, apikey, symbol, buySell, deliveryType, accountType, quantity, comment, pointUseAmount, orderExecType);
        }

        /// <summary>
        /// Forwards to RestApiClient.Order現物. The _r and _w parameter groups default to 0 and are
        /// passed positionally in declaration order. Reordering either list would silently swap
        /// values of the same type, such as the two trigger prices.
        /// </summary>
        public String RestAPI_OrderStock(String accessTockenACG, String apikey, String symbol, String exchange, int buySell, int expireDate, int deliveryType, int accountType, double quantity, int frontOrderType, double price, string comment = "", Int32 triggerSec_r = 0, Double triggerPrice_r = 0, Int32 underOver_r = 0, Int32 afterHitOrderType_r = 0, Double afterHitPrice_r = 0, Double beforeHitPrice_w = 0, Int32 triggerSec_w = 0, Double triggerPrice_w = 0, Int32 underOver_w = 0, Int32 afterHitOrderType_w = 0, Double afterHitPrice_w = 0)	
        {   // ObtaTra
            log.Info("");
            // The last argument is a fixed 0 that callers of this wrapper cannot set. Every other
            // value comes straight from the parameters above.
            return RestApiClient.Order現物(accessTockenACG, apikey, symbol, exchange, buySell, expireDate, deliveryType, accountType, quantity, frontOrderType, price, comment,					triggerSec_r ,  triggerPrice_r ,  underOver_r ,  afterHitOrderType_r ,  afterHitPrice_r ,  beforeHitPrice_w ,  triggerSec_w ,  triggerPrice_w ,  underOver_w ,  afterHitOrderType_w ,  afterHitPrice_w, 0);
        }
    }
}
