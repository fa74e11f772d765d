// Stand-in for the licence web service that ObberenWeb.CalneroWebWPF calls (SOAP 1.1, namespace
// http://web.obberen.co.za/). It refuses every call, always: ReturnProductActiveFlag answers false,
// and every other operation gets a SOAP fault. No key is made or accepted here.
//   dotnet stubs/LicenceServer/bin/Release/net10.0/LicenceServer.dll [--port 8090]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

static class Program
{
    const string Namespace = "http://web.obberen.co.za/";

    static void Main(string[] args)
    {
        int port = 8090;
        for (int i = 0; i < args.Length - 1; i++)
        {
            if (args[i] == "--port") port = int.Parse(args[i + 1]);
        }

        TcpListener listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("listening on http://127.0.0.1:{0}/CalneroWebWPF.asmx", port);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            Task.Run(() => Serve(client));
        }
    }

    static void Serve(TcpClient client)
    {
        using (client)
        using (NetworkStream stream = client.GetStream())
        {
            try
            {
                string head = ReadHead(stream);
                Match length = Regex.Match(head, @"^Content-Length:\s*(\d+)", RegexOptions.Multiline | RegexOptions.IgnoreCase);
                if (Regex.IsMatch(head, @"^Expect:\s*100-continue", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                {
                    Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                }

                // With no Content-Length header, as with a chunked request, the body is read as
                // empty and the operation can come only from the SOAPAction header; an ASMX
                // service under IIS reads chunked bodies.
                byte[] body = new byte[length.Success ? int.Parse(length.Groups[1].Value) : 0];
                for (int read = 0; read < body.Length;)
                {
                    int n = stream.Read(body, read, body.Length - read);
                    if (n == 0) break;
                    read += n;
                }

                string operation = Operation(head, Encoding.UTF8.GetString(body));
                Console.WriteLine("refused {0}", operation);
                string status = "500 Internal Server Error";
                string content;
                if (operation == "ReturnProductActiveFlag")
                {
                    status = "200 OK";
                    content = string.Format("<ReturnProductActiveFlagResponse xmlns=\"{0}\"><ReturnProductActiveFlagResult>false</ReturnProductActiveFlagResult></ReturnProductActiveFlagResponse>", Namespace);
                }
                else
                {
                    content = string.Format("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>{0}</faultstring></soap:Fault>",
                        SecurityElement.Escape(string.Format("The licence service refuses {0}: no licence is granted.", operation)));
                }

                byte[] reply = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" + content + "</soap:Body></soap:Envelope>");
                // Every reply closes the connection, so a client that uses keep-alive opens a new
                // connection for each call, where IIS would keep it open.
                Write(stream, string.Format("HTTP/1.1 {0}\r\nContent-Type: text/xml; charset=utf-8\r\nContent-Length: {1}\r\nConnection: close\r\n\r\n", status, reply.Length));
                stream.Write(reply, 0, reply.Length);
            }
            catch (IOException)
            {
            }
        }
    }

    /// <summary>
    /// The operation named by the SOAPAction header, else by the first element in the body.
    /// </summary>
    static string Operation(string head, string body)
    {
        Match action = Regex.Match(head, "^SOAPAction:\\s*\"?[^\"\\r\\n]*/([^/\"\\r\\n]+)\"?", RegexOptions.Multiline | RegexOptions.IgnoreCase);
        if (action.Success) return action.Groups[1].Value;
        Match element = Regex.Match(body, @"<(?:\w+:)?Body[^>]*>\s*<(?:\w+:)?(\w+)");
        return element.Success ? element.Groups[1].Value : "(no operation)";
    }

    static string ReadHead(Stream stream)
    {
        StringBuilder head = new StringBuilder();
        while (!head.ToString().EndsWith("\r\n\r\n"))
        {
            int b = stream.ReadByte();
            if (b < 0) throw new IOException("connection closed");
            head.Append((char)b);
        }

        return head.ToString();
    }

    static void Write(Stream stream, string text)
    {
        byte[] bytes = Encoding.ASCII.GetBytes(text);
        stream.Write(bytes, 0, bytes.Length);
    }
}
