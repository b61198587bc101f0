/*
 * Fetches business-day lists and stock quotes from a REST API through one HttpClient whose base
 * address and 10-second timeout are fixed at construction. Both public request methods validate
 * their arguments and build a GET through CreateAuthorizedRequest, which adds the query string and
 * the Bearer and x-api-key headers. They then deserialize the JSON body case-insensitively into
 * the nested BusinessDay or StockPrice types. No exception escapes either method: each returns an
 * ApiResult code with a list that is empty on any failure, and records the reason through
 * SetLastErrorMessage so GetLastErrorMessage can return it later.
 */
namespace KabucomApi
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Text.Json;
    using System.Threading;
    using System.Threading.Tasks;

    /// <summary>
    /// KabuCom REST API クライアントクラス
    /// </summary>
    public class KabucomRestApi : IDisposable
    {
        /// <summary>
        /// Shared by every request of this instance, built on its own HttpClientHandler and
        /// released only in Dispose.
        /// </summary>
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Credentials added to each request by CreateAuthorizedRequest: the token as the Bearer
        /// Authorization value and the key as the x-api-key header.
        /// </summary>
        private readonly string _access_token;
        private string _apiKey;
        private const string ApiHost = "prod.rest.api.kabu.co.jp";
        private const string QuotesPath = "/v1/quotes/stock";
        private const string BusinessDaysPath = "/v1/date/businessday";
        /// <summary>
        /// Used both as the HttpClient timeout and in the timeout error text, so changing it keeps
        /// the two in step.
        /// </summary>
        private const int REQUEST_TIMEOUT_SECONDS = 10;
        /// <summary>
        /// Text of the most recent failure; null until the first failure, and a later successful
        /// call does not clear it.
        /// </summary>
        private string? _lastErrorMessage;

        /// <summary>
        /// Base URL of the REST API: the broker's host unless the start points it elsewhere.
        /// </summary>
        public static string BaseUrl { get; set; } = $"https://{ApiHost}";

        /// <summary>
        /// BaseUrl is read once here, so changing the static BaseUrl afterwards affects only
        /// instances created later.
        /// </summary>
        public KabucomRestApi(string access_token, string apiKey)
        {
            var handler = new HttpClientHandler();

            _httpClient = new HttpClient(handler)
            {
                BaseAddress = new Uri(BaseUrl),
                Timeout = TimeSpan.FromSeconds(REQUEST_TIMEOUT_SECONDS),
            };

            _access_token = access_token;
            _apiKey = apiKey;
        }

        /// <summary>
        /// 最後に発生したエラーメッセージを取得
        /// </summary>
        public string GetLastErrorMessage() => _lastErrorMessage ?? string.Empty;

        /// <summary>
        /// Every failure return in the request methods passes through here, which both stores the
        /// message for GetLastErrorMessage and writes it to the error log.
        /// </summary>
        private void SetLastErrorMessage(string message)
        {
            _lastErrorMessage = message;
            kabucomRecv.Logger.Error(message, null);
        }

        /// <summary>
        /// 認証ヘッダーが設定されたリクエストメッセージを作成
        /// </summary>
        private HttpRequestMessage CreateAuthorizedRequest(string path, Dictionary<string, string>? queryParams = null)
        {
            // Joins key=value pairs with &, so { tminus: -5, tplus: 3 } becomes
            // ?tminus=-5&tplus=3; a null dictionary adds nothing to the path.
            var queryString = queryParams != null
                ? "?" + string.Join("&", queryParams.Select(kv => $"{kv.Key}={kv.Value}"))
                : string.Empty;

            // The path starts with a slash and is relative, so HttpClient resolves it against
            // BaseAddress, e.g. BaseUrl followed by /v1/date/businessday?tminus=-5.
            var request = new HttpRequestMessage(HttpMethod.Get, $"{path}{queryString}");
            request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _access_token);
            request.Headers.Add("x-api-key", _apiKey);

            return request;
        }

        /// <summary>
        /// 営業日情報を取得
        /// </summary>
        public async Task<(ApiResult, List<BusinessDay>)> GetBusinessDaysAsync(int startDay, int? endDay = null)
        {
            try
            {
                // startDay must lie in -3650..0 and endDay, when given, in 0..3650; values outside
                // return InvalidParameter with an empty list and no network call.
                if (startDay < -3650 || startDay > 0)
                {
                    SetLastErrorMessage("開始日は-3650から0の範囲で指定してください。");
                    return (ApiResult.InvalidParameter, new List<BusinessDay>());
                }

                if (endDay.HasValue)
                {
                    if (endDay.Value < 0 || endDay.Value > 3650)
                    {
                        SetLastErrorMessage("終了日は0から3650の範囲で指定してください。");
                        return (ApiResult.InvalidParameter, new List<BusinessDay>());
                    }
                }

                var queryParams = new Dictionary<string, string>
                {
                    { "tminus", startDay.ToString() }
                };

                // tplus is sent only when endDay is given; otherwise the query carries tminus
                // alone.
                if (endDay.HasValue)
                {
                    queryParams.Add("tplus", endDay.Value.ToString());
                }

                // The using declaration disposes the request message when the method returns, on
                // every path after this line.
                using var request = CreateAuthorizedRequest(BusinessDaysPath, queryParams);
                var response = await _httpClient.SendAsync(request);

                // Any non-2xx status, authentication refusals included, is reported as ServerError
                // with the numeric status and the response body in the message.
                if (!response.IsSuccessStatusCode)
                {
                    var errorContent = await response.Content.ReadAsStringAsync();
                    SetLastErrorMessage($"HTTPエラー: {(int)response.StatusCode} - {errorContent}");
                    return (ApiResult.ServerError, new List<BusinessDay>());
                }

                var content = await response.Content.ReadAsStringAsync();
                var options = new JsonSerializerOptions { PropertyNameCaseInsensitive = true };
                // A JSON literal null gives null here and the Unknown result below, while
                // malformed JSON throws JsonException and ends in the general catch.
                var result = JsonSerializer.Deserialize<List<BusinessDay>>(content, options);

                if (result == null)
                {
                    SetLastErrorMessage("営業日データのデシリアライズに失敗しました。");
                    return (ApiResult.Unknown, new List<BusinessDay>());
                }

                kabucomRecv.Logger.Info($"{result.Count}件の営業日データを取得しました");
                return (ApiResult.Success, result);
            }
            catch (HttpRequestException ex)
            {
                SetLastErrorMessage("ネットワークエラー: " + ex.Message);
                return ((ApiResult.NetworkError, new List<BusinessDay>()));
            }
            catch (TaskCanceledException)
            {
                // HttpClient reports its Timeout through TaskCanceledException, so this branch is
                // treated as the 10-second timeout and returned as NetworkError.
                SetLastErrorMessage($"リクエストがタイムアウトしました（{REQUEST_TIMEOUT_SECONDS}秒）");
                return (ApiResult.NetworkError, new List<BusinessDay>());
            }
            catch (Exception ex)
            {
                // Catches everything else, such as JsonException or ObjectDisposedException after
                // Dispose, so callers only ever see a result code.
                SetLastErrorMessage("予期せぬエラーが発生しました: " + ex.Message);
                return (ApiResult.Unknown, new List<BusinessDay>());
            }
        }

        /// <summary>
        /// 株価情報を取得
        /// </summary>
        public async Task<(ApiResult, List<StockPrice>)> GetStockPricesAsync(IEnumerable<string> symbols)
        {
            try
            {
                // Materialises the sequence once so it is counted and joined from the same items;
                // a null argument throws here and ends as Unknown.
                var symbolList = symbols.ToList();
                // Accepts 1 to 25 symbols per call; an empty sequence or 26 symbols returns
                // InvalidParameter before any request.
                if (!symbolList.Any() || symbolList.Count > 25)
                {
                    SetLastErrorMessage("銘柄数は1-25の範囲で指定してください。");
                    return (ApiResult.InvalidParameter, new List<StockPrice>());
                }

                // Symbols are sent comma-separated in one parameter, so A and B become ticket=A,B,
                // together with addElementGroup=fourprice.
                var ticket = string.Join(",", symbolList);
                var queryParams = new Dictionary<string, string>
                {
                    { "ticket", ticket },
                    {"addElementGroup", "fourprice" },
                };

                using var request = CreateAuthorizedRequest(QuotesPath, queryParams);
                var response = await _httpClient.SendAsync(request);

                if (!response.IsSuccessStatusCode)
                {
                    var errorContent = await response.Content.ReadAsStringAsync();
                    SetLastErrorMessage($"HTTPエラー: {(int)response.StatusCode} - {errorContent}");
                    return (ApiResult.ServerError, new List<StockPrice>());
                }

                var content = await response.Content.ReadAsStringAsync();
                var options = new JsonSerializerOptions { PropertyNameCaseInsensitive = true };
                var result = JsonSerializer.Deserialize<List<StockPrice>>(content, options);

                if (result == null)
                {
                    SetLastErrorMessage("株価データのデシリアライズに失敗しました。");
                    return (ApiResult.Unknown, new List<StockPrice>());
                }

                // 取得した株価データに対して、異常値チェックと補正を行う
                foreach (var price in result)
                {
                    // Normalises the exchange code to lower case before the list is returned to
                    // the caller.
                    price.MarketCode = price.MarketCode.ToLowerInvariant();
                    // Each of open, high and low is checked on its own; a zero is replaced by the
                    // current price, so price 1500 with open 0 returns open 1500.
                    if (price.OpenPrice == 0)
                    {
                        price.OpenPrice = price.CurrentPrice;
                    }
                    if (price.HighPrice == 0)
                    {
                        price.HighPrice = price.CurrentPrice;
                    }
                    if (price.LowPrice == 0)
                    {
                        price.LowPrice = price.CurrentPrice;
                    }
                }
                kabucomRecv.Logger.Info($"{result.Count}銘柄の株価データを取得しました");
                return (ApiResult.Success, result);
            }
            catch (HttpRequestException ex)
            {
                SetLastErrorMessage("ネットワークエラー: " + ex.Message);
                return (ApiResult.NetworkError, new List<StockPrice>());
            }
            catch (TaskCanceledException)
            {
                SetLastErrorMessage($"リクエストがタイムアウトしました（{REQUEST_TIMEOUT_SECONDS}秒）");
                return (ApiResult.NetworkError, new List<StockPrice>());
            }
            catch (Exception ex)
            {
                SetLastErrorMessage("予期せぬエラーが発生しました: " + ex.Message);
                return (ApiResult.Unknown, new List<StockPrice>());
            }
        }

        /// <summary>
        /// Errors while disposing are logged, not thrown; requests made afterwards fail inside the
        /// request methods and come back as Unknown.
        /// </summary>
        public void Dispose()
        {
            try
            {
                _httpClient.Dispose();
            }
            catch (Exception ex)
            {
                kabucomRecv.Logger.Error("HttpClientの破棄中にエラーが発生しました", ex);
            }
        }


        /// <summary>
        /// Target of quote deserialization; the attributes map JSON names to properties, e.g.
        /// exchange to MarketCode and dayVolume to Volume, and GetStockPricesAsync adjusts
        /// instances after parsing.
        /// </summary>
        public class StockPrice
        {
            [System.Text.Json.Serialization.JsonPropertyName("symbol")]
            public string Symbol { get; set; } = string.Empty;

            [System.Text.Json.Serialization.JsonPropertyName("exchange")]
            public string MarketCode { get; set; } = string.Empty;

            [System.Text.Json.Serialization.JsonPropertyName("price")]
            public double CurrentPrice { get; set; }

            [System.Text.Json.Serialization.JsonPropertyName("open")]
            public double OpenPrice { get; set; }

            [System.Text.Json.Serialization.JsonPropertyName("high")]
            public double HighPrice { get; set; }

            [System.Text.Json.Serialization.JsonPropertyName("low")]
            public double LowPrice { get; set; }

            [System.Text.Json.Serialization.JsonPropertyName("dayVolume")]
            public long Volume { get; set; }
        }

        /// <summary>
        /// One business-day entry: JSON t maps to RelativeDay and day to Date, which is kept as the
        /// raw string without date parsing.
        /// </summary>
        public class BusinessDay
        {
            [System.Text.Json.Serialization.JsonPropertyName("t")]
            public int RelativeDay { get; set; }

            [System.Text.Json.Serialization.JsonPropertyName("day")]
            public string Date { get; set; } = string.Empty;
        }

        /// <summary>
        /// The request methods return Success, InvalidParameter for rejected arguments,
        /// NetworkError for transport failures and timeouts, ServerError for non-2xx statuses and
        /// Unknown for the rest.
        /// </summary>
        public enum ApiResult
        {
            /// <summary>
            /// Success
            /// </summary>
            Success = 0,

            /// <summary>
            /// Network error
            /// </summary>
            NetworkError = 1,

            /// <summary>
            /// Invalid parameter
            /// </summary>
            InvalidParameter = 2,

            /// <summary>
            /// Authentication error
            /// </summary>
            AuthenticationError = 3,

            /// <summary>
            /// Server error
            /// </summary>
            ServerError = 4,

            /// <summary>
            /// Unknown
            /// </summary>
            Unknown = 5
        }
    }
}
