using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using NorreLio.Integration.Tests;
using ObberenTest.ObberenService;
using Xunit;

namespace NorreLio.Services.Tests
{
    /// <summary>
    /// The service host started as Program starts it, called through the client that the tester
    /// uses. Every operation reaches the library, which answers with the licence gate's refusal.
    /// </summary>
    public sealed class ServiceTests : IDisposable
    {
        private readonly TestCompany company = new TestCompany();
        private readonly Process host;
        private readonly ProcessingClient client;
        private readonly string url;

        public ServiceTests()
        {
            url = string.Format("http://localhost:{0}/Obberen.Services/Processing.svc", FreePort());
            host = StartHost(url);
            client = new ProcessingClient(new BasicHttpBinding(), new EndpointAddress(url));
        }

        /// <summary>
        /// Starts the service host program, as the README does, and waits for its listening line.
        /// </summary>
        internal static Process StartHost(string url)
        {
            string exe = Path.Combine(Path.GetDirectoryName(typeof(ServiceTests).Assembly.Location), "NorreLio.Services.exe");
            Process process = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" {1}", exe, url)) { UseShellExecute = false, RedirectStandardOutput = true });
            process.StandardOutput.ReadLine();
            return process;
        }

        internal static int FreePort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void ServiceContractHoldsEveryOperationOfTheClient()
        {
            Func<Type, string[]> operations = contract => contract.GetMethods()
                .Select(m => m.Name + "(" + string.Join(", ", m.GetParameters().Select(p => p.ParameterType.Name + " " + p.Name)) + ")").ToArray();

            Assert.Empty(operations(typeof(ObberenTest.ObberenService.IProcessing)).Except(operations(typeof(NorreLio.Services.IProcessing))));
        }

        [Fact]
        public void GetAllOperationReturnsTheLibrarysAnswer()
        {
            Assert.Contains("<unlicensed>", client.GetVendorsAll(company.SettingName));
        }

        [Fact]
        public void GetWithXmlOperationReturnsTheLibrarysAnswer()
        {
            Assert.Contains("<unlicensed>", client.GetPurchaseOrdersBy(company.SettingName, "<vendors />"));
        }

        [Fact]
        public void DateRangeOperationsReturnTheLibrarysAnswer()
        {
            Assert.Contains("<unlicensed>", client.GetPurchaseOrders(company.SettingName, DateTime.Today.AddDays(-1), DateTime.Today));
            Assert.Contains("<unlicensed>", client.GetSalesInvoices(company.SettingName, DateTime.Today.AddDays(-1), DateTime.Today, "Customer"));
        }

        [Fact]
        public void ProcessOperationReturnsTheLibrarysAnswer()
        {
            Assert.Contains("<unlicensed>", client.ProcessSalesInvoices(company.SettingName, "<documents />"));
        }

        [Fact]
        public void UnknownOperationComesBackAsAFault()
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "text/xml; charset=utf-8";
            request.Headers.Add("SOAPAction", "\"http://tempuri.org/IProcessing/NoSuchOperation\"");
            byte[] body = Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><NoSuchOperation xmlns=\"http://tempuri.org/\" /></s:Body></s:Envelope>");
            request.GetRequestStream().Write(body, 0, body.Length);

            WebException ex = Assert.Throws<WebException>(() => request.GetResponse());
            string reply = new StreamReader(ex.Response.GetResponseStream()).ReadToEnd();
            Assert.Contains("faultstring", reply);
            Assert.Contains("NoSuchOperation", reply);
        }

        public void Dispose()
        {
            client.Abort();
            host.Kill();
            company.Dispose();
        }
    }
}
