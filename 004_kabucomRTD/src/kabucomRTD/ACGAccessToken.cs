/*
 * Runs the OAuth2 authorization code flow with PKCE, and also refreshes and revokes the resulting
 * tokens. Get first tries the encrypted pair stored in the current user's registry; Save writes it
 * and Load reads it. If no access token is stored, Get opens the authorization URL in a new Edge
 * window and uses UI Automation to read the redirected address from a window whose title contains
 * 127.0.0.1. It then parses the code and state from that address and exchanges the code at the
 * token endpoint. Refresh and Disable reuse the static token fields, the shared HttpClient and the
 * same Basic client credentials.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using Codeplex.Data;
using System.Diagnostics;
using Microsoft.Win32;
using System.Threading;
using FlaUI.Core.AutomationElements;
using FlaUI.Core.Definitions;
using FlaUI.UIA3;
using FlaUI.Core.Conditions;
using System.Linq;


namespace kabucomRTD {

    public static class ACGAccessToken {
        static string client_id = "YOUR_CLIENT_ID";
        static string client_secret = "YOUR_CLIENT_SECRET";
        static string 認可コードグラント_認可リクエスト_URL = "https://prod.auth.api.kabu.co.jp/authorize";
        /// <summary>
        /// The three endpoint URLs share a base read once, during type initialization, from the
        /// KABUCOM_AUTH_URL setting, with a built-in default when that setting is absent.
        /// </summary>
        static string 認可コードグラント_トークンリクエスト_URL = Option.GetSetting("KABUCOM_AUTH_URL", "https://prod.auth-api.api.kabu.co.jp") + "/oauth2/token";
        static string 認可コードグラント_トークンリフレッシュリクエスト_URL = Option.GetSetting("KABUCOM_AUTH_URL", "https://prod.auth-api.api.kabu.co.jp") + "/oauth2/refresh";
        static string 認可コードグラント_トークン無効化リクエスト_URL = Option.GetSetting("KABUCOM_AUTH_URL", "https://prod.auth-api.api.kabu.co.jp") + "/oauth2/revoke";

        /// <summary>
        /// Only Get takes this lock, so two interactive browser flows cannot run at once; Refresh
        /// and Disable run without it.
        /// </summary>
        static object lockObject = new object();

        static ClassLog log = ClassLog.GetInstance();
        /// <summary>
        /// A single HttpClient instance serves the token, refresh and revoke requests.
        /// </summary>
        static HttpClient http_client = new HttpClient();

        /// <summary>
        /// Last known tokens held in memory, where an empty string means no token. Refresh falls
        /// back to m_acg_refreshtoken when it is called without an argument.
        /// </summary>
        static string m_acg_accesstoken = "";
        static string m_acg_refreshtoken = "";
        /// <summary>
        /// Base64url without padding: Split('=')[0] drops the trailing '=' characters, then '+'
        /// becomes '-' and '/' becomes '_'. For example, a 32-byte SHA-256 hash encodes to 44
        /// characters ending in one '=', so the result is 43 characters.
        /// </summary>
        static string base64urlencode(byte[] arg) {
            return Convert.ToBase64String(arg).Split('=')[0].Replace('+', '-').Replace('/', '_');
        }
        /// <summary>
        /// Reads the binary values "magic" and "magicR" and decrypts them with AesEncrypter. If the
        /// subkey does not exist, key is null and the call throws; the catch turns this and any
        /// other failure into ("",""), which Get treats as no cached token.
        /// </summary>
        private static (string acg_accesstoken, string acg_refreshtoken) Load() {
            try {
                string acg_accesstoken, acg_refreshtoken;
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\KabucomRTDServer"))
                {
                    byte[] encrypted = (byte[])key.GetValue("magic");
                    acg_accesstoken = AesEncrypter.Decrypt(encrypted);
                    byte[] encryptedR = (byte[])key.GetValue("magicR");
                    acg_refreshtoken = AesEncrypter.Decrypt(encryptedR);
                }
                return (acg_accesstoken, acg_refreshtoken);
                }
            catch {
                return ("", "");
            }
        }
        /// <summary>
        /// CreateSubKey opens the key or creates it, and both values are overwritten. Calling
        /// Save("","") clears the stored tokens by storing encrypted empty strings rather than
        /// deleting the values. Returns false on any exception; the callers in this class ignore
        /// the result.
        /// </summary>
        private static Boolean Save(string acg_accesstoken, string acg_refreshtoken) {
            try {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\KabucomRTDServer"))
                {
                    byte[] encrypted = AesEncrypter.Encrypt(acg_accesstoken);
                    key.SetValue("magic", encrypted);
                    encrypted = AesEncrypter.Encrypt(acg_refreshtoken);
                    key.SetValue("magicR", encrypted);
                }
                }
                catch
                {
                return false;
                }
                return true;
            }
        /// <summary>
        /// Returns null after logging when no Edge executable is found; otherwise it returns the
        /// started process, which Get does not use.
        /// </summary>
        private static Process? OpenUrlWithEdgeInNewWindow(string url) {
            var edgePath = GetEdgePath();
            if (string.IsNullOrEmpty(edgePath))
            {
                log.Error($"Microsoft Edgeのインストールパスが見つかりませんでした。");
                Console.WriteLine("Microsoft Edgeのインストールパスが見つかりませんでした。");
                return null;
            }

            // 新しいウィンドウでURLを開くプロセスを開始
            return Process.Start(edgePath, $"--new-window \"{url}\"");
        }
        /// <summary>
        /// Checks the machine-wide App Paths key first, then the per-user key, then two fixed
        /// install paths, and returns null if none of them match.
        /// </summary>
        private static string? GetEdgePath()
        {
            // Edgeのインストールパスをレジストリから取得する
            using (var regKeyAppPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\msedge.exe"))
            {
                if (regKeyAppPath != null)
                {
                    // GetValue(null) reads the key's default value. If the key exists but that
                    // value is missing or not a string, the method returns null here without
                    // trying the later locations.
                    return regKeyAppPath.GetValue(null) as string;
                }
            }

            // ユーザー固有のレジストリキーをチェック
            using (var regKeyUserSpecific = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\msedge.exe"))
            {
                if (regKeyUserSpecific != null)
                {
                    return regKeyUserSpecific.GetValue(null) as string;
                }
            }

            // 既定のインストールパスをチェック
            string defaultPath1 = @"C:\Program Files\Microsoft\Edge\Application\msedge.exe";
            if (File.Exists(defaultPath1))
            {
                return defaultPath1;
            }
            string defaultPath2 = @"C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe";
            if (File.Exists(defaultPath2))
            {
                return defaultPath2;
            }
            return null;
        }
        /// <summary>
        /// Closes every Edge process's main window whose title contains sTitle. Get calls it before
        /// monitoring, so that a leftover redirect window cannot be mistaken for the new one. Only
        /// each process's main window is inspected, and any exception is printed and swallowed.
        /// </summary>
        private static void CloseEdgeWindowsWithUrl(string sTitle="127")
        {
            try
            {
                var automation = new UIA3Automation();
                Process[] sEdges = Process.GetProcessesByName("msedge");
                if(sEdges.Length == 0) {
                    return;
                }
                foreach (var edge in sEdges)
                {
                    // Edgeのメインウィンドウのハンドルを取得
                    if (edge.MainWindowHandle != IntPtr.Zero)
                    {
                        var edgeWindow = automation.FromHandle(edge.MainWindowHandle);
                        if (edgeWindow.Name.Contains(sTitle))
                        {
                            edgeWindow.AsWindow().Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Error processing window: {ex.Message}");
            }
        }
        /// <summary>
        /// Polls all Edge main windows every 100 ms until one whose title contains sTitle yields
        /// address-bar text. It returns "" immediately if no msedge process is running, and
        /// otherwise keeps polling for as long as any exists. The first Edit-type descendant is
        /// taken as the address bar.
        /// </summary>
        private static string MonitorEdgeWindowsForUrl(string sTitle = "127.0.0.1")
        {
            using (var automation = new UIA3Automation())
            {
                string URL = null;
                while (URL==null)
                {
                    try
                    {
                        Process[] sEdges = Process.GetProcessesByName("msedge");
                        if (sEdges.Length == 0)
                        {
                            return "";
                        }
                        foreach (var edge in sEdges)
                        {
                            // Edgeのメインウィンドウのハンドルを取得
                            if (edge.MainWindowHandle != IntPtr.Zero)
                            {
                                var edgeWindow = automation.FromHandle(edge.MainWindowHandle);
                                if (edgeWindow.Name.Contains(sTitle))
                                {
                                    // Edgeのアドレスバーを取得
                                    var addressBar = edgeWindow.FindFirstDescendant(cf => cf.ByControlType(ControlType.Edit));
                                if (addressBar != null)
                                {
                                    URL = addressBar.AsTextBox().Text;
                                    Console.WriteLine("URL: " + URL);
                                }
                                else
                                {
                                    Console.WriteLine("アドレスバーが見つかりませんでした。");
                                }
                                // The matched window is closed whether or not its address was
                                // read. If reading failed, URL stays null and the loop continues,
                                // but that window is no longer there to be matched.
                                edgeWindow.AsWindow().Close();
                                break;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine($"Error processing window: {ex.Message}");
                    }
                    Thread.Sleep(100);
                }
                return URL;
            }
        }

        /// <summary>
        /// Returns the stored pair unless bForce is set or no access token is stored; otherwise it
        /// runs the browser flow. Every failure path after the cache check saves an empty pair, so
        /// a failed or cancelled login also erases previously stored tokens. The result is ("","")
        /// on failure.
        /// </summary>
        public static (string, string) Get(bool bForce = false, String aScope = "account wallet order") {
            lock (lockObject) {
                log.Info("");
            if (bForce) {
                m_acg_accesstoken= "";
                m_acg_refreshtoken= "";
            } else {
                (m_acg_accesstoken, m_acg_refreshtoken) = Load();
                // Only the access token decides whether the cache is used, so a pair cleared with
                // Save("","") sends the caller into a new browser login.
                if (m_acg_accesstoken != "") {
                    return (m_acg_accesstoken, m_acg_refreshtoken);
                }
            }
            int bytesize = 128;
            int bitSize = 256;

            AesCryptoServiceProvider csp = new AesCryptoServiceProvider();
            csp.BlockSize = bytesize;
            csp.KeySize = bitSize;
            csp.Mode = CipherMode.CBC;
            csp.Padding = PaddingMode.Zeros;
            csp.GenerateIV();
            csp.GenerateKey();
            string strIV = Convert.ToBase64String(csp.IV);
            string key = Convert.ToBase64String(csp.Key);
            // The code verifier is a 128-character generated string. Each listed symbol is
            // replaced one-for-one with '_', so the length stays the same and the value can travel
            // in the form body without ambiguity.
            var password = PasswordGenerator.GeneratePassword(bytesize, 0);
            password = password.Replace("!", "_"); password = password.Replace("@", "_"); password = password.Replace("#", "_");
            password = password.Replace("$", "_"); password = password.Replace("%", "_"); password = password.Replace("^", "_");
            password = password.Replace("&", "_"); password = password.Replace("*", "_"); password = password.Replace("(", "_");
            password = password.Replace(")", "_"); password = password.Replace("+", "_"); password = password.Replace("=", "_");
            password = password.Replace("[", "_"); password = password.Replace("{", "_"); password = password.Replace("]", "_");
            password = password.Replace("}", "_"); password = password.Replace(";", "_"); password = password.Replace(":", "_");
            password = password.Replace("<", "_"); password = password.Replace(">", "_"); password = password.Replace("|", "_");
            password = password.Replace("/", "_"); password = password.Replace("?", "_");
            var data = Encoding.ASCII.GetBytes(password);
            // The challenge is base64url(SHA-256(ASCII bytes of the verifier)), matching
            // code_challenge_method=S256 in the authorization URL. The unhashed verifier is sent
            // only later, as code_verifier in the token request.
            string challenge = base64urlencode(new SHA256CryptoServiceProvider().ComputeHash(data));
            // The redirect URI is written already percent-encoded because the authorization URL is
            // built by plain string concatenation. The token request passes the same URI unencoded
            // and lets FormUrlEncodedContent encode it; the two must name the same URI.
            var redirect_uri = "http%3a%2f%2f127%2e0%2e0%2e1%3a80%2fpath";
            // The state is generated and cleaned like the verifier, then compared with the state
            // returned in the redirect to tie the response to this request.
            var state = PasswordGenerator.GeneratePassword(bytesize, 0); state = state.Replace("!", "_"); state = state.Replace("@", "_"); state = state.Replace("#", "_");
            state = state.Replace("$", "_"); state = state.Replace("%", "_"); state = state.Replace("^", "_");
            state = state.Replace("&", "_"); state = state.Replace("*", "_"); state = state.Replace("(", "_");
            state = state.Replace(")", "_"); state = state.Replace("+", "_"); state = state.Replace("=", "_");
            state = state.Replace("[", "_"); state = state.Replace("{", "_"); state = state.Replace("]", "_");
            state = state.Replace("}", "_"); state = state.Replace(";", "_"); state = state.Replace(":", "_");
            state = state.Replace("<", "_"); state = state.Replace(">", "_"); state = state.Replace("|", "_");
            state = state.Replace("/", "_"); state = state.Replace("?", "_");
            var hurl = 認可コードグラント_認可リクエスト_URL + "?response_type=code&client_id=" + client_id + "&redirect_uri=" + redirect_uri + "&scope="+aScope+"&state=" + state + "&code_challenge_method=S256&code_challenge=" + challenge;
            string code = "";
            string returnedAddress = "";
            string returnedState = "";
            string error = "";
            string error_description = "";
            try
            {
                // Order of steps: open the authorization page, wait briefly, close any Edge window
                // titled with "127", wait again, then block in MonitorEdgeWindowsForUrl until the
                // redirect window appears.
                OpenUrlWithEdgeInNewWindow(hurl);
                log.Error("アクセストークン取得_Edge...(1)");
                Thread.Sleep(100);
                log.Error("アクセストークン取得_Edge...(2)");
                CloseEdgeWindowsWithUrl("127");
                log.Error("アクセストークン取得_Edge...(3)");
                Thread.Sleep(100);
                log.Error("アクセストークン取得_Edge...(4)");
                returnedAddress = MonitorEdgeWindowsForUrl("127.0.0.1");
                log.Error("アクセストークン取得_Edge...(5)");
            }
            catch 
            {
                // Any exception from the browser steps ends the attempt with an empty pair, which
                // is also written to the registry.
                log.Error("認証処理が中断されました(1)");
                m_acg_accesstoken= "";
                m_acg_refreshtoken= "";
                Save(m_acg_accesstoken, m_acg_refreshtoken);
                return (m_acg_accesstoken, m_acg_refreshtoken);
            }
            log.Error("アクセストークン取得_Edge...(6)");

            foreach (var rec in returnedAddress.Split(new string[] { "?", "&" }, StringSplitOptions.None))
            {
                var i = 0;
                i = rec.IndexOf("code=");
                if (0 <= i)
                {
                    var sCode = "code=";
                    var len = sCode.Length;
                    code = rec.Substring(len, rec.Length - len);
                    continue;
                }
                i = rec.IndexOf("state=");
                if (0 <= i)
                {
                    var sCode = "state=";
                    var len = sCode.Length;
                    returnedState = rec.Substring(len, rec.Length - len);
                    continue;
                }
                i = rec.IndexOf("error=");
                if (0 <= i)
                {
                    var sCode = "error=";
                    var len = sCode.Length;
                    error = rec.Substring(len, rec.Length - len);
                    continue;
                }
                i = rec.IndexOf("error_description=");
                if (0 <= i)
                {
                    var sCode = "error_description=";
                    var len = sCode.Length;
                    error_description = rec.Substring(len, rec.Length - len);
                    continue;
                }
            }
            // An empty code means the server redirected with an error or without parameters, or no
            // address was read. The error and description are logged and the stored tokens are
            // cleared.
            if (code == "")
            {
                log.Error("{\"error\":\"" + error + "\",\"error_description\",\"" + error_description.Replace("\"", "\\\"") + "\"}");
                m_acg_accesstoken= "";
                m_acg_refreshtoken = "";
                Save(m_acg_accesstoken, m_acg_refreshtoken);
                return (m_acg_accesstoken, m_acg_refreshtoken);
            }
            // The state taken from the browser address may be percent-encoded, so it is unescaped
            // before being compared with the generated value.
            if (Uri.UnescapeDataString(returnedState) != state)
            {
                log.Error("stateが一致しませんでした");
                m_acg_accesstoken= "";
                m_acg_refreshtoken = "";
                Save(m_acg_accesstoken, m_acg_refreshtoken);
                return (m_acg_accesstoken, m_acg_refreshtoken);
            }

            // Exchanges the code for tokens using HTTP Basic client credentials and a form body
            // with the grant type, code, redirect URI and verifier. The call blocks on Wait()
            // while the lock is still held.
            var req = new HttpRequestMessage();
            req.Method = HttpMethod.Post;
            req.RequestUri = new Uri(認可コードグラント_トークンリクエスト_URL);
            req.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(client_id + ":" + client_secret)));
            var formdata = new Dictionary<string, String>();
            formdata.Add("grant_type", "authorization_code");
            formdata.Add("code", code);
            formdata.Add("redirect_uri", "http://127.0.0.1:80/path");
            formdata.Add("code_verifier", password);
            req.Content = new FormUrlEncodedContent(formdata);
            var response2 = http_client.SendAsync(req);
            response2.Wait();
            log.Info("");
            var res = response2.Result.Content.ReadAsStringAsync().Result;
            // The HTTP status is not examined here; success or failure is decided only by whether
            // the body parses as a JSON object and what members it holds.
            var json = DynamicJson.Parse(res);
            if (false == json.IsObject) {
                log.Error(res);
                m_acg_accesstoken= "";
                m_acg_refreshtoken= "";
                Save(m_acg_accesstoken, m_acg_refreshtoken);
                return (m_acg_accesstoken, m_acg_refreshtoken);
            }
            // Copies access_token and refresh_token as they appear. An "error" member aborts and
            // clears everything, even if tokens were read earlier in the loop. If the response
            // omits a token, its field keeps the value it had before the request and is saved that
            // way.
            foreach (var rec in json) {
                if (rec.Key == "access_token") {
                    m_acg_accesstoken = rec.Value;
                }
                if (rec.Key == "refresh_token") {
                    m_acg_refreshtoken = rec.Value;
                }
                if (rec.Key == "error") {
                    log.Error(res);
                    m_acg_accesstoken = "";
                    m_acg_refreshtoken = "";
                    Save(m_acg_accesstoken, m_acg_refreshtoken);
                    return (m_acg_accesstoken, m_acg_refreshtoken);
                }
            }
            Save(m_acg_accesstoken, m_acg_refreshtoken);
            return (m_acg_accesstoken, m_acg_refreshtoken);
            }
        }
        /// <summary>
        /// Exchanges a refresh token for a new access token and returns it, or "" on failure. A
        /// failure clears both the in-memory fields and the registry. When no token is passed, the
        /// in-memory refresh token is used; Get fills that field from the registry or from the
        /// token response.
        /// </summary>
        public static string Refresh(string aRefresh_token="", string aScope="") {
            log.Info("");
            if(aRefresh_token=="") {
                aRefresh_token= m_acg_refreshtoken;
            }
            var req = new HttpRequestMessage();
            req.Method = HttpMethod.Post;
            req.RequestUri = new Uri(認可コードグラント_トークンリフレッシュリクエスト_URL);
            req.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(client_id + ":" + client_secret)));
            var formdata = new Dictionary<string, String>();
            formdata.Add("grant_type", "refresh_token");
            formdata.Add("refresh_token", aRefresh_token);
            if (aScope!="") {
                // Scope is added only when non-empty, so the server decides the scope when it is
                // omitted.
                formdata["scope"]= aScope;
            }
            req.Content = new FormUrlEncodedContent(formdata);

            var response2 = http_client.SendAsync(req);
            response2.Wait();
            log.Info("");
            var res = response2.Result.Content.ReadAsStringAsync().Result;
            var json = DynamicJson.Parse(res);
            if (false == json.IsObject) {
                log.Error(res);
                m_acg_accesstoken= "";
                m_acg_refreshtoken= "";
                Save("", "");
                return "";
            }
            foreach (var rec in json) {
                if (rec.Key == "access_token") {
                    m_acg_accesstoken= rec.Value;
                }
                if (rec.Key == "refresh_token") {
                    m_acg_refreshtoken= rec.Value;
                }
                // As in Get, an "error" member in the response wins over any tokens already copied
                // from it.
                if (rec.Key == "error") {
                    log.Error(res);
                    m_acg_accesstoken = "";
                    m_acg_refreshtoken = "";
                    Save("", "");
                    return "";
                }
            }
            Save(m_acg_accesstoken, m_acg_refreshtoken);
            return m_acg_accesstoken;
        }
        /// <summary>
        /// Clears the stored tokens before calling the revoke endpoint, so the registry copy is
        /// gone even if revocation fails. The in-memory fields are left unchanged.
        /// </summary>
        public static bool Disable(string aAccesstoken) {
            log.Info("");
            Save("", "");
            var req = new HttpRequestMessage();
            req.Method = HttpMethod.Post;
            req.RequestUri = new Uri(認可コードグラント_トークン無効化リクエスト_URL);
            req.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(client_id + ":" + client_secret)));
            var formdata = new Dictionary<string, String>{
                {"token", aAccesstoken}
            };
            req.Content = new FormUrlEncodedContent(formdata);
            var response2 = http_client.SendAsync(req);
            response2.Wait();

            // StatusCode.ToString() gives the enum name, so only 204 ("NoContent") counts as
            // success. For example, a 200 response gives "OK" and the method returns false.
            var result = response2.Result.StatusCode.ToString();
            if (result == "NoContent") {
                log.Info(result);
                return true;
            }
            log.Error(result);
            return false;
        }
    }
}
