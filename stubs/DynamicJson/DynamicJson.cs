// Replacement for Codeplex.Data.DynamicJson (not served by NuGet), written from 004_kabucomRTD's
// calls and handing the parsing on to Newtonsoft.Json: Parse, IsObject, IsArray, member reads,
// foreach over an object (Key/Value pairs) or an array. As in DynamicJson, numbers come back as
// double, strings as string, and objects and arrays as DynamicJson.
using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Codeplex.Data
{
    public class DynamicJson : DynamicObject, IEnumerable
    {
        private readonly JContainer container;

        private DynamicJson(JContainer container)
        {
            this.container = container;
        }

        public static dynamic Parse(string json)
        {
            return ToValue(JToken.Parse(json));
        }

        public bool IsObject => container is JObject;

        public bool IsArray => container is JArray;

        private static object ToValue(JToken token)
        {
            switch (token.Type)
            {
                case JTokenType.Object:
                case JTokenType.Array:
                    return new DynamicJson((JContainer)token);
                case JTokenType.Integer:
                case JTokenType.Float:
                    return token.Value<double>();
                case JTokenType.Boolean:
                    return token.Value<bool>();
                case JTokenType.Null:
                case JTokenType.Undefined:
                    return null;
                default:
                    return token.ToString();
            }
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            result = null;
            if (container is JObject obj && obj.TryGetValue(binder.Name, out var token))
            {
                result = ToValue(token);
                return true;
            }
            return false;
        }

        public IEnumerator GetEnumerator()
        {
            if (container is JObject obj)
            {
                return obj.Properties().Select(p => new KeyValuePair<string, object>(p.Name, ToValue(p.Value))).GetEnumerator();
            }
            return container.Select(ToValue).GetEnumerator();
        }
    }
}
