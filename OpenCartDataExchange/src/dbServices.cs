using System.Collections.Specialized;
using System.Net;
using System.Text;

namespace OpenCartDataExchange
{
    /// <summary>
    /// Client of the OpenCart shop's database web service (its generated proxy is not part of the
    /// program). Each call is a form POST of its arguments to &lt;url&gt;/&lt;method&gt;; the reply is
    /// the service's JSON text {secretStatus, result, resultError}, returned as it is. SQL goes
    /// base64-encoded, several statements joined with '|'.
    /// </summary>
    public class dbServices
    {
        private readonly string url;

        public dbServices(string url)
        {
            this.url = url.TrimEnd('/');
        }

        public string getOCVersion(string password)
        {
            return Call("getOCVersion", "password", password);
        }

        public string getTablePrefix(string password)
        {
            return Call("getTablePrefix", "password", password);
        }

        public string select(string sql64, string password)
        {
            return Call("select", "sql", sql64, "password", password);
        }

        public string query(string sql64, string password)
        {
            return Call("query", "sql", sql64, "password", password);
        }

        public string addProductImage(string password, string product_id, string image_name64, string image_data64)
        {
            return Call("addProductImage", "password", password, "product_id", product_id, "image_name", image_name64, "image_data", image_data64);
        }

        private string Call(string method, params string[] namesAndValues)
        {
            NameValueCollection values = new NameValueCollection();
            for (int i = 0; i < namesAndValues.Length; i += 2)
                values[namesAndValues[i]] = namesAndValues[i + 1] ?? "";
            using (WebClient client = new WebClient())
            {
                return Encoding.UTF8.GetString(client.UploadValues(url + "/" + method, "POST", values));
            }
        }
    }
}
