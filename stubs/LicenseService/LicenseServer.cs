// Stand-in for the licence web service (the SOAP service behind WelreZoLicenseService.Service1).
// A small HTTP listener on loopback that answers the operations the program calls
// (GetLicense, GetLicenseWithCode, GetMaintenanceDate) with a refusal, always: it grants no licence
// and no maintenance date. Start: mono LicenseService.exe [--port 58790]
using System;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace LicenseService
{
    public class LicenseServer
    {
        const string ServiceNamespace = "http://tempuri.org/WelreZoLicense/Service1";
        readonly HttpListener listener = new HttpListener();

        public int Port { get; private set; }
        public string Url { get { return "http://127.0.0.1:" + Port + "/License/Service1.asmx"; } }

        public LicenseServer(int port)
        {
            Port = port;
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Close();
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(context); }
                catch (Exception) { context.Response.Abort(); }
            }
        }

        void Answer(HttpListenerContext context)
        {
            XElement body;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                body = XDocument.Parse(reader.ReadToEnd()).Root.Element(XName.Get("Body", "http://schemas.xmlsoap.org/soap/envelope/"));
            XElement call = body == null ? null : body.FirstNode as XElement;
            string operation = call == null ? "" : call.Name.LocalName;
            string reply;
            if (operation == "GetLicense" || operation == "GetLicenseWithCode")
                reply = Refusal(operation, "0", "Serial number " + Argument(call, "SerialNumber") + " has no licenses purchased", "0", "0", "");
            else if (operation == "GetMaintenanceDate")
                reply = Refusal(operation, "0", "No maintenance found for license code " + Argument(call, "LicenseCode"));
            else
            {
                context.Response.StatusCode = 500;
                reply = "";
            }
            byte[] bytes = Encoding.UTF8.GetBytes(reply);
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        static string Argument(XElement call, string name)
        {
            XElement e = call.Element(XName.Get(name, ServiceNamespace));
            return e == null ? "" : e.Value;
        }

        // The operations return Object(): an ArrayOfAnyType whose items carry their xsd type.
        static string Refusal(string operation, params string[] items)
        {
            var sb = new StringBuilder();
            sb.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>");
            sb.Append("<" + operation + "Response xmlns=\"" + ServiceNamespace + "\"><" + operation + "Result>");
            for (int i = 0; i < items.Length; i++)
            {
                string type = (i == 1 || i == 4) ? "xsd:string" : "xsd:int";
                sb.Append("<anyType xsi:type=\"" + type + "\">" + SecurityElement.Escape(items[i]) + "</anyType>");
            }
            sb.Append("</" + operation + "Result></" + operation + "Response></soap:Body></soap:Envelope>");
            return sb.ToString();
        }

        public static void Main(string[] args)
        {
            int port = 58790;
            for (int i = 0; i + 1 < args.Length; i++)
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
            var server = new LicenseServer(port);
            server.Start();
            Console.WriteLine("Licence service stand-in refusing every request at " + server.Url);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
