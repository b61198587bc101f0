using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Codeplex.Data;

namespace kabucomRTD {

    /// <summary>
    /// Client-credentials grant: a token for the quote streams and the public REST calls (symbols,
    /// quotes, charts, business days). It is kept in memory until a caller finds it refused and
    /// calls Disable, and the next Get asks the auth host for a new one.
    /// </summary>
    public static class CCGAccessToken {
        static string client_id = "YOUR_CLIENT_ID";
        static string client_secret = "YOUR_CLIENT_SECRET";
        static string クライアントクレデンシャルグラント_トークンリクエスト_URL = Option.GetSetting("KABUCOM_AUTH_URL", "https://prod.auth-api.api.kabu.co.jp") + "/oauth2/token";

        static object lockObject = new object();

        static ClassLog log = ClassLog.GetInstance();
        static HttpClient http_client = new HttpClient();

        static string m_ccg_accesstoken = "";

        /// <summary>
        /// Returns the kept token, or fetches one; "" when the auth host gives none.
        /// </summary>
        public static string Get() {
            lock (lockObject) {
                if (m_ccg_accesstoken != "") {
                    return m_ccg_accesstoken;
                }
                log.Info("");
                try {
                    var req = new HttpRequestMessage();
                    req.Method = HttpMethod.Post;
                    req.RequestUri = new Uri(クライアントクレデンシャルグラント_トークンリクエスト_URL);
                    req.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(client_id + ":" + client_secret)));
                    var formdata = new Dictionary<string, String>();
                    formdata.Add("grant_type", "client_credentials");
                    req.Content = new FormUrlEncodedContent(formdata);
                    var response = http_client.SendAsync(req);
                    response.Wait();
                    var res = response.Result.Content.ReadAsStringAsync().Result;
                    var json = DynamicJson.Parse(res);
                    if (json.IsObject) {
                        foreach (var rec in json) {
                            if (rec.Key == "access_token") {
                                m_ccg_accesstoken = rec.Value;
                            }
                            if (rec.Key == "error") {
                                log.Error(res);
                                m_ccg_accesstoken = "";
                                break;
                            }
                        }
                    } else {
                        log.Error(res);
                    }
                } catch (Exception ex) {
                    log.Error(ex.ToString());
                }
                return m_ccg_accesstoken;
            }
        }

        /// <summary>
        /// Forgets the kept token, so the next Get fetches a new one.
        /// </summary>
        public static void Disable() {
            lock (lockObject) {
                log.Info("");
                m_ccg_accesstoken = "";
            }
        }
    }
}
