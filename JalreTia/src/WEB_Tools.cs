/*
 * Sends one HTTP request through WebRequest and returns the response body as a string. Callers set
 * the address, method, encoding and form fields through the setters, then call send_request. The
 * constructor starts with POST, the platform default encoding and empty form data. Fields build up
 * in post_data as a key=value&key=value string. For POST that string is turned into bytes with the
 * chosen encoding, and the response is decoded with the same encoding. The url field has no
 * default, so set_url must run before send_request.
 */
using System;
using System.Text;
using System.Net;
using System.IO;
using System.Web.UI;


using System.Management;
using System.Net.NetworkInformation;


namespace JalreTia
{
    public class WEB_Tools
    {
        private System.Text.Encoding encode;
        private string method;
        private string post_data;
        private String_Tools strtools;
        private Uri url;


        //Constructors --------------------------------------
        public WEB_Tools()
        {
            this.set_default_encode();
            strtools = new String_Tools();
            this.set_default_method();
            this.clear_post_data();
        }
        //---------------------------------------------------



        //Accessor Methods ----------------------------------
        public void set_method(string method_string)
        {
            // The method name is upper-cased before the comparison, so "get" selects GET, while
            // any other value, such as "put", falls back to POST.
            method_string = method_string.ToUpper();
            if (method_string == "POST")
            {
                method = method_string;
            }
            else if (method_string == "GET")
            {
                method = method_string;
            }
            else
            {
                this.set_default_method();
            }
        }
        public void set_default_method()
        {
            method = "POST";
        }

        public void set_url(string url_string)
        {
            // The address is parsed here, so a malformed string throws at this call rather than in
            // send_request.
            url = new Uri(url_string);
        }

        public void set_encode(string enc)
        {
            // The encoding is passed to strtools as well, so field values are encoded to match the
            // request body and the response reader.
            encode = Encoding.GetEncoding(enc);
            strtools.set_encode(enc);
        }
        public void set_default_encode()
        {
            encode = Encoding.Default;
        }
        //---------------------------------------------------



        public void add_post_data(string key_field, string data)
        {
            // The "&" goes in only after the first field. For example, ("a","1") then ("b","c")
            // gives "a=1&b=c". Only the value goes through UrlEncodeString; the key is appended
            // unchanged.
            if (post_data != "")
                post_data += "&";

            post_data += key_field;
            post_data += "=";
            post_data += strtools.UrlEncodeString(data);
        }
        public void clear_post_data()
        {
            post_data = "";
        }



        public string send_request()
        {
            string result = "";


            // The method is compared exactly, because set_method only ever stores "POST" or "GET".
            if (method == "POST")
            {
                WebRequest req = WebRequest.Create(url);
                // ContentLength must be the byte count in the chosen encoding, not the character
                // count, so the bytes are built before the headers are set.
                byte[] convertedPostData = encode.GetBytes(post_data);

                req.Method = method;
                req.ContentType = "application/x-www-form-urlencoded";
                req.ContentLength = convertedPostData.Length;
                
                // The body is written before GetResponse, because the request is only sent when
                // the response is asked for.
                System.IO.Stream req_stream = req.GetRequestStream();
                req_stream.Write(convertedPostData, 0, convertedPostData.Length);
               
                WebResponse response = req.GetResponse();

                Stream resStream = response.GetResponseStream();

                // The response is decoded with the configured encoding, whatever charset the
                // server declares.
                StreamReader sr = new StreamReader(resStream, encode);
              
                result = sr.ReadToEnd();
                
                req_stream.Close();
                response.Close();
                resStream.Close();
                sr.Close();

                return result;
            }
            else if (method == "GET")
            {
                // GET sends no body, so any data in post_data is left out of this request.
                WebResponse response;
          
                

                WebRequest req = WebRequest.Create(url);
                req.Method = method;
               
                response = req.GetResponse();

                Stream resStream = response.GetResponseStream();

                StreamReader sr = new StreamReader(resStream, encode);
              
                result = sr.ReadToEnd();
                
                response.Close();
                resStream.Close();
                sr.Close();
            }
          

            return result;
        }

    }
}
