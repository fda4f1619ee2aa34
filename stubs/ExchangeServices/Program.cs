// Stand-in for the outside web services the exchange plug-ins call, which can't be had here:
// the getti integrator SOAP service (016), the ValroRex e-invoice portal (021) and the Georgia
// Revenue Service's NtosService and WayBillService SOAP services (027). One HttpListener on
// 127.0.0.1 answers them all; it keeps what it is sent under its folder and answers from that.
//   mono ExchangeServices.exe <port> <folder>
// Kept: requests/<n>_<action>.xml (every request), getti/<action>_<n>.xml (the files sent),
// valrorex/<n>.xml (uploaded invoices, served back by the download), revenue/<action>_<n>.xml
// (waybills and invoice rows sent); revenue/buyer/*.xml (WAYBILL documents) are served as the
// buyer's waybills.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml;

namespace ExchangeServices
{
    /// <summary>
    /// Handles one request at a time on a single thread. Answer numbers each request from seq,
    /// saves its raw body, and takes the action name from the last segment of the SOAPAction
    /// header, or of the URL path when that header is absent. The two ValroRex actions read a form
    /// body decoded with the charset given by the encodingResult query. Every other request is
    /// parsed as a SOAP envelope with tempuri.org arguments; known actions are wrapped by R,
    /// unknown ones get a 500. The check actions answer fixed ids (user 201, un_id 101) whatever is
    /// sent, and any exception is returned as a 500 with its text.
    /// </summary>
    public static class Program
    {
        static string keep;
        static int seq;

        public static void Main(string[] args)
        {
            keep = args[1];
            foreach (var d in new[] { "requests", "getti", "valrorex", "revenue", "revenue/buyer" })
                Directory.CreateDirectory(Path.Combine(keep, d));
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("listening");
            while (true)
            {
                var ctx = listener.GetContext();
                try { Answer(ctx); }
                catch (Exception ex) { Send(ctx, 500, "text/plain", ex.ToString()); }
            }
        }

        static void Answer(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            byte[] body;
            using (var ms = new MemoryStream()) { req.InputStream.CopyTo(ms); body = ms.ToArray(); }
            int n = Interlocked.Increment(ref seq);
            string action = (req.Headers["SOAPAction"] ?? "").Trim('"');
            action = action.Length > 0 ? action.Substring(action.LastIndexOf('/') + 1) : req.Url.AbsolutePath.Split('/').Last();
            File.WriteAllBytes(Path.Combine(keep, "requests", n.ToString("0000") + "_" + action + ".xml"), body);

            if (action == "XML_uploadinvoices" || action == "XML_downloadinvoices")
            {
                var enc = Encoding.GetEncoding(req.QueryString["encodingResult"] ?? "utf-8");
                string content = HttpUtility.ParseQueryString(enc.GetString(body), enc)["content"] ?? "";
                if (action == "XML_uploadinvoices")
                {
                    int at = content.IndexOf("<invoices", StringComparison.Ordinal);
                    if (at < 0) { Send(ctx, 200, "text/xml", "<result><errcode>900</errcode></result>", enc); return; }
                    File.WriteAllText(Path.Combine(keep, "valrorex", n.ToString("0000") + ".xml"), content.Substring(at), Encoding.UTF8);
                    Send(ctx, 200, "text/xml", "<result><status>OK</status></result>", enc);
                    return;
                }
                var sb = new StringBuilder("<invoices><invocelist>");
                foreach (var f in Directory.GetFiles(Path.Combine(keep, "valrorex"), "*.xml").OrderBy(f => f))
                {
                    var doc = new XmlDocument();
                    doc.LoadXml(File.ReadAllText(f, Encoding.UTF8));
                    foreach (XmlNode inv in doc.SelectNodes("//invoice")) sb.Append(inv.OuterXml);
                }
                Send(ctx, 200, "text/xml", sb.Append("</invocelist></invoices>").ToString(), enc);
                return;
            }

            var soap = new XmlDocument();
            soap.LoadXml(Encoding.UTF8.GetString(body));
            var call = soap.DocumentElement.FirstChild.FirstChild; // Envelope/Body/<action>
            Func<string, string> arg = name => call[name, "http://tempuri.org/"] == null ? "" : call[name, "http://tempuri.org/"].InnerXml;
            string result;
            switch (action)
            {
                case "sendFile":
                case "sendControlFile":
                    File.WriteAllBytes(Path.Combine(keep, "getti", action + "_" + n.ToString("0000") + ".xml"), Convert.FromBase64String(arg("file")));
                    result = R(action, "OK " + arg("technicalCode"));
                    break;
                case "what_is_my_ip": result = R(action, "127.0.0.1"); break;
                case "update_ser_user": result = R(action, "true"); break;
                case "chek_service_user": result = R(action, "true", "un_id", "101", "s_user_id", "201"); break;
                case "chek": result = R(action, "true", "user_id", "201", "sua", "101"); break;
                case "get_un_id_from_tin": // the tin's digits stand for the taxpayer's number
                    int un; int.TryParse(System.Text.RegularExpressions.Regex.Replace(arg("tin"), "\\D", ""), out un);
                    result = R(action, un.ToString(), "name", "Partner " + arg("tin")); break;
                case "get_ser_users":
                case "get_ser_users_notes":
                    result = R(action, Table(), action == "get_ser_users" ? "user_id" : null, "201"); break;
                case "save_invoice":
                    Keep(action, n, call.OuterXml);
                    result = R(action, "true", "invois_id", n.ToString()); break;
                case "save_invoice_desc":
                    Keep(action, n, call.OuterXml);
                    result = R(action, "true", "id", n.ToString()); break;
                case "save_waybill":
                    Keep(action, n, arg("waybill"));
                    result = R(action, NoNs("<RESULT><STATUS>0</STATUS><ID>" + n + "</ID></RESULT>")); break;
                case "get_service_users": result = R(action, NoNs("<ServiceUsers><ServiceUser><USER_NAME>" + arg("user_name") + "</USER_NAME></ServiceUser></ServiceUsers>")); break;
                case "get_buyer_waybills":
                    result = R(action, NoNs("<WAYBILL_LIST>" + string.Concat(Buyer().Select(d => "<WAYBILL><ID>" + d["x"]["WAYBILL"]["ID"].InnerText + "</ID></WAYBILL>")) + "</WAYBILL_LIST>"));
                    break;
                case "get_waybill":
                    result = R(action, Buyer().Where(d => d["x"]["WAYBILL"]["ID"].InnerText == arg("waybill_id")).Select(d => NoNs(d["x"].InnerXml)).FirstOrDefault() ?? "");
                    break;
                default: Send(ctx, 500, "text/plain", "unknown action " + action); return;
            }
            Send(ctx, 200, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" + result + "</soap:Body></soap:Envelope>");
        }

        // An XmlNode result's elements are in no namespace, as the services send them.
        static string NoNs(string fragment)
        {
            var d = new XmlDocument();
            d.LoadXml("<x>" + fragment + "</x>");
            foreach (XmlNode e in d.DocumentElement.ChildNodes)
                if (e is XmlElement) ((XmlElement)e).SetAttribute("xmlns", "");
            return d.DocumentElement.InnerXml;
        }

        static void Keep(string action, int n, string xml)
        {
            File.WriteAllText(Path.Combine(keep, "revenue", action + "_" + n.ToString("0000") + ".xml"), xml, Encoding.UTF8);
        }

        static XmlDocument[] Buyer()
        {
            return Directory.GetFiles(Path.Combine(keep, "revenue", "buyer"), "*.xml").OrderBy(f => f).Select(f =>
            {
                var d = new XmlDocument(); d.Load(f);
                var wrap = new XmlDocument(); wrap.LoadXml("<x>" + d.DocumentElement.OuterXml + "</x>");
                return wrap;
            }).ToArray();
        }

        // A one-row table, written as a .NET service writes a DataTable result (schema and diffgram).
        static string Table()
        {
            var t = new System.Data.DataTable("users");
            t.Columns.Add("ID", typeof(int));
            t.Rows.Add(201);
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("r");
                ((System.Xml.Serialization.IXmlSerializable)t).WriteXml(w);
                w.WriteEndElement();
            }
            string r = sb.ToString();
            return r.Substring(3, r.Length - 7);
        }

        static string R(string action, string result, params string[] outs)
        {
            var sb = new StringBuilder("<" + action + "Response xmlns=\"http://tempuri.org/\"><" + action + "Result>" + result + "</" + action + "Result>");
            for (int i = 0; i + 1 < outs.Length; i += 2)
                if (outs[i] != null) sb.Append("<" + outs[i] + ">" + outs[i + 1] + "</" + outs[i] + ">");
            return sb.Append("</" + action + "Response>").ToString();
        }

        static void Send(HttpListenerContext ctx, int status, string type, string text, Encoding enc = null)
        {
            var bytes = (enc ?? Encoding.UTF8).GetBytes(text);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = type;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }
    }
}
