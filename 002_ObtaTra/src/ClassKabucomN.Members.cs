using System.Collections.Generic;
using System.Net.Http;
using System.Text.RegularExpressions;
using ClosePosition = kabucomRTD.RestApiClient.ClosePosition;

namespace ObtaTra
{
    public partial class ClassKabucomN
    {
        private static kabucomRTD.ClassLog log = kabucomRTD.ClassLog.GetInstance();

        private static HttpClient http_client;
        private static string RESTAPI_URL;

        // Positions queued for the next margin close and futures close order.
        private List<ClosePosition> m_closepositions = new List<ClosePosition>();
        private List<ClosePosition> m_closepositions_future = new List<ClosePosition>();

        private const int frontOrderType_指値 = (int)frontOrderType.指値;
        private const int frontOrderType_IOC指値 = (int)frontOrderType.IOC指値;

        /// <summary>
        /// Prepares the shared client and the base URL once, before the first request.
        /// </summary>
        private static void init()
        {
            if (http_client != null)
            {
                return;
            }
            RESTAPI_URL = RestApiClient.RESTAPI_URL;
            http_client = RestApiClient.http_client;
        }

        /// <summary>
        /// Hides the values of the symbol fields (symbol, symbolName ...) of a JSON text for the log.
        /// </summary>
        private static string MaskSymbol(string json)
        {
            return Regex.Replace(json, "(\"symbol[A-Za-z]*\"\\s*:\\s*)\"[^\"]*\"", "$1\"xxxx\"", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Hides the values of the account fields (accountNumber ...) of a JSON text for the log.
        /// </summary>
        private static string MaskAccount(string json)
        {
            return Regex.Replace(json, "(\"[A-Za-z]*account[A-Za-z]*\"\\s*:\\s*)\"[^\"]*\"", "$1\"xxxx\"", RegexOptions.IgnoreCase);
        }
    }
}
