/*
 * Holds process-wide helpers: Global converts the current UTC time to Japan time, and Option keeps
 * named settings in static fields that keep their defaults until SetOption overwrites them one key
 * at a time. GetSetting reads an environment variable and falls back to a given default.
 */
using FlaUI.UIA3;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Security.Cryptography;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Microsoft.Win32;
using Quanolor.ApiNext.Dist.GRPCProto;

using System.Net.WebSockets;

namespace kabucomRTD
{
    public static class Global
    {
        /// <summary>
        /// Reads UTC once and converts it with whichever Tokyo zone ID the system knows; if neither
        /// exists, the second lookup's TimeZoneNotFoundException reaches the caller.
        /// </summary>
        public static DateTime GetJSTNow()
        {
            DateTime utcNow = DateTime.UtcNow;
            // "Tokyo Standard Time" is the Windows zone ID, "Asia/Tokyo" the one elsewhere.
            TimeZoneInfo jstZone;
            try
            {
                jstZone = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time");
            }
            catch (TimeZoneNotFoundException)
            {
                jstZone = TimeZoneInfo.FindSystemTimeZoneById("Asia/Tokyo");
            }
            return TimeZoneInfo.ConvertTimeFromUtc(utcNow, jstZone);
        }
        private static ClassLog log = ClassLog.GetInstance();

    }

    public static class Option
    {
        public static void SetOption(string aItem, object aData)
        {
            // Keys match exactly and case-sensitively; an unknown key only logs a warning naming
            // it. aData is read through ToString, so a null aData throws.
            switch (aItem)
            {
                case "workpath":
                    m_opt_workpath = aData.ToString();
                    // Only one trailing backslash is removed, so "C:\work\" becomes "C:\work", and
                    // a lone "\" becomes empty and takes the Documents default below.
                    if (m_opt_workpath.EndsWith("\\"))
                    {
                        m_opt_workpath = m_opt_workpath.Remove(m_opt_workpath.Length - 1);
                    }
                    if (m_opt_workpath == "")
                    {
                        m_opt_workpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) + "\\KabucomRTDServer";
                    }
                    break;
                case "dataupdcycle_ms":
                    // TryParse writes 0 on failure, so non-numeric text sets the cycle to 0 rather
                    // than keeping 1000; rtcellmaxcnt behaves the same way.
                    int.TryParse(aData.ToString(), out m_opt_dataupdcycle_ms);
                    break;
                case "recvdatatype":
                    int intGroup;
                    int.TryParse(aData.ToString(), out intGroup);
                    // The cast is not range-checked, so any parsed integer, including 0 from bad
                    // text, is stored even if no enum member has that value.
                    m_opt_recvElementGroup = (ElementGroupEnum)intGroup;
                    break;
                case "rtcellmaxcnt":
                    int.TryParse(aData.ToString(), out m_opt_rtcellmaxcnt);
                    break;
                case "log":
                    // Unparsable text parses as false, which both stores false and switches
                    // ClassLog off.
                    bool.TryParse(aData.ToString(), out m_opt_log);
                    ClassLog.SetActive(m_opt_log);
                    break;
                default:
                    log.Warn(aItem);
                    break;
            }
        }
        private static ClassLog log = ClassLog.GetInstance();

        //オプションデータ
        public static string m_opt_workpath = "";
        public static int m_opt_dataupdcycle_ms = 1000;
        public static ElementGroupEnum m_opt_recvElementGroup = ElementGroupEnum.AllElements;
        public static int m_opt_rtcellmaxcnt = 10000;
        public static bool m_opt_log = false;

        /// <summary>
        /// Where the broker's servers are: the environment variable aName points one at another
        /// machine (a stand-in server); unset, the real address aDefault stays.
        /// </summary>
        public static string GetSetting(string aName, string aDefault)
        {
            string value = System.Environment.GetEnvironmentVariable(aName);
            // An empty variable counts as unset, so aDefault is returned.
            return string.IsNullOrEmpty(value) ? aDefault : value;
        }
    }
}
