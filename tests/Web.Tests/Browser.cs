using System;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace Web.Tests
{
    // A browser on the admin site as tests/run.sh serves it (nginx on 127.0.0.1:8080, database
    // stand-in on 127.0.0.1:1433): cookies, the page it shows, and postbacks of that page's form.
    public class Browser : WebClient
    {
        public const string Site = "http://127.0.0.1:8080/";
        public const string Db = "Data Source=127.0.0.1,1433;Initial Catalog=RadiusServer;User ID=radius;Password=radius;";

        readonly CookieContainer cookies = new CookieContainer();
        public Uri Url;
        public string Page;

        protected override WebRequest GetWebRequest(Uri address)
        {
            HttpWebRequest r = (HttpWebRequest)base.GetWebRequest(address);
            r.CookieContainer = cookies;
            r.UserAgent = "Mozilla/5.0";
            return r;
        }

        protected override WebResponse GetWebResponse(WebRequest request)
        {
            WebResponse r = base.GetWebResponse(request);
            Url = r.ResponseUri;
            return r;
        }

        public string Get(string path)
        {
            return Page = DownloadString(new Uri(new Uri(Site), path));
        }

        // Posts the form back with its hidden fields and the given name/value pairs.
        public string Post(params string[] fields)
        {
            NameValueCollection form = new NameValueCollection();
            foreach (Match m in Regex.Matches(Page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
                form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
            for (int i = 0; i < fields.Length; i += 2)
                form[fields[i]] = fields[i + 1];
            return Page = Encoding.UTF8.GetString(UploadValues(Url, form));
        }

        // Clicks a link that posts back through __doPostBack.
        public string Click(string text)
        {
            Match m = Regex.Match(Page, "__doPostBack\\(&#39;([^&]*)&#39;,&#39;([^&]*)&#39;\\)\">" + text + "<");
            Assert.True(m.Success, text + " is not on " + Url);
            return Post("__EVENTTARGET", m.Groups[1].Value, "__EVENTARGUMENT", m.Groups[2].Value);
        }

        // The text of the element with this id.
        public string Text(string id)
        {
            return WebUtility.HtmlDecode(Regex.Match(Page, "id=\"" + id + "\"[^>]*>([^<]*)<").Groups[1].Value);
        }

        public string Login(string user, string password)
        {
            Get("login.aspx");
            return Post("txtUserID", user, "txtPassword", password, "butLogin", "Login");
        }

        // Runs SQL, or a stored procedure named alone, on the site's database with name/value pairs.
        public static object Sql(string sql, params object[] values)
        {
            using (SqlConnection cn = new SqlConnection(Db))
            using (SqlCommand cmd = new SqlCommand(sql, cn))
            {
                cn.Open();
                if (!sql.Contains(" ")) cmd.CommandType = CommandType.StoredProcedure;
                for (int i = 0; i < values.Length; i += 2)
                    cmd.Parameters.AddWithValue((string)values[i], values[i + 1]);
                return cmd.ExecuteScalar();
            }
        }
    }
}
