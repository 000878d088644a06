using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Web.Tests
{
    /// <summary>
    /// Uses the running site (MMS_SITE_URL, default http://127.0.0.1:8080; start it with web/start-site.sh) as a
    /// browser does: GET a page, then post its form back with the fields it holds, some of them changed.
    /// </summary>
    public class Browser
    {
        public static readonly string Root = (Environment.GetEnvironmentVariable("MMS_SITE_URL") ?? "http://127.0.0.1:8080").TrimEnd('/');
        readonly CookieContainer cookies = new CookieContainer();
        public string Url, Html;

        public string Get(string path) { return Send(Root + path, null); }

        /// <summary>
        /// Posts the form back. changes: name, value pairs; a name matches a field by its whole name or its last
        /// part (after '$'). Naming a button clicks it; other names not in the form are sent as given.
        /// </summary>
        public string Post(params string[] changes)
        {
            var fields = new List<KeyValuePair<string, string>>();
            var buttons = new Dictionary<string, string>();
            var names = new List<string>();
            foreach (Match m in Regex.Matches(Html, @"<(input|select|textarea)\b([^>]*)>(?:(.*?)</\1>)?", RegexOptions.Singleline))
            {
                string a = m.Groups[2].Value, name = Attr(a, "name"), type = Attr(a, "type") ?? "text", value = Attr(a, "value");
                if (name == null || a.Contains("disabled=")) continue;
                names.Add(name);
                if (type == "submit" || type == "image") { buttons[name] = type == "image" ? null : value; continue; }
                if (m.Groups[1].Value == "select")
                {
                    var opts = Regex.Matches(m.Groups[3].Value, "<option([^>]*)>").Cast<Match>().Select(o => o.Groups[1].Value).ToList();
                    if (opts.Count == 0) continue;
                    value = Attr(opts.FirstOrDefault(o => o.Contains("selected=")) ?? opts[0], "value");
                }
                else if (m.Groups[1].Value == "textarea") value = WebUtility.HtmlDecode(Regex.Replace(m.Groups[3].Value, "^\r?\n", ""));
                else if ((type == "checkbox" || type == "radio") && !a.Contains("checked=")) continue;
                fields.Add(new KeyValuePair<string, string>(name, value ?? (type == "checkbox" ? "on" : "")));
            }
            for (int i = 0; i < changes.Length; i += 2)
            {
                string k = changes[i], v = changes[i + 1];
                string name = names.OrderBy(n => n != k).FirstOrDefault(n => n == k || n.EndsWith("$" + k)) ?? k;
                fields.RemoveAll(f => f.Key == name);
                if (!buttons.ContainsKey(name)) fields.Add(new KeyValuePair<string, string>(name, v));
                else if (buttons[name] != null) fields.Add(new KeyValuePair<string, string>(name, buttons[name]));
                else { fields.Add(new KeyValuePair<string, string>(name + ".x", "1")); fields.Add(new KeyValuePair<string, string>(name + ".y", "1")); }
            }
            return Send(Url, string.Join("&", fields.Select(f => WebUtility.UrlEncode(f.Key) + "=" + WebUtility.UrlEncode(f.Value))));
        }

        /// <summary>Signs in through Login.aspx (the sign-in service stand-in) and returns the page it leads to.</summary>
        public string Login(string user = "admin", string password = "admin")
        {
            Get("/Login.aspx");
            return Post("tbUserID", user, "tbPassword", password, "btnLoginIn", "");
        }

        /// <summary>The text of the element with this id (a label, a text area), or the value of the input with it.</summary>
        public string Text(string id)
        {
            var m = Regex.Match(Html, "<(\\w+)([^>]*\\bid=\"" + id + "\"[^>]*)>([^<]*)");
            if (!m.Success) return null;
            return m.Groups[1].Value == "input" ? Attr(m.Groups[2].Value, "value") ?? "" : WebUtility.HtmlDecode(m.Groups[3].Value).Trim();
        }

        public bool HasCookie(string name) { return cookies.GetCookies(new Uri(Root))[name] != null; }

        static string Attr(string tag, string name)
        {
            var m = Regex.Match(tag, @"\b" + name + "=\"([^\"]*)\"");
            return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value) : null;
        }

        string Send(string url, string form)
        {
            var req = (HttpWebRequest)WebRequest.Create(url);
            req.CookieContainer = cookies;
            if (form != null)
            {
                req.Method = "POST";
                req.ContentType = "application/x-www-form-urlencoded";
                byte[] body = Encoding.UTF8.GetBytes(form);
                using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
            }
            HttpWebResponse res;
            try { res = (HttpWebResponse)req.GetResponse(); }
            catch (WebException e) when (e.Response != null) { res = (HttpWebResponse)e.Response; }
            using (res)
            using (var r = new StreamReader(res.GetResponseStream(), Encoding.UTF8))
            {
                Url = res.ResponseUri.ToString();
                Html = r.ReadToEnd();
                if (res.StatusCode != HttpStatusCode.OK) throw new Exception(url + ": " + (int)res.StatusCode + "\n" + Regex.Replace(Html, "<[^>]*>", ""));
                return Html;
            }
        }
    }
}
