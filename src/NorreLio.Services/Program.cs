using System;
using System.Configuration;
using System.ServiceModel;
using System.ServiceModel.Description;

namespace NorreLio.Services
{
    /// <summary>
    /// Console host for the Processing service, doing the part of the web server that hosted the
    /// .svc: one basicHttpBinding endpoint at the URL of the ServiceUrl setting.
    /// </summary>
    public static class Program
    {
        public static ServiceHost Open(string url)
        {
            BasicHttpBinding binding = new BasicHttpBinding();
            binding.MaxReceivedMessageSize = int.MaxValue;
            binding.MaxBufferSize = int.MaxValue;
            binding.ReaderQuotas.MaxStringContentLength = int.MaxValue;
            binding.ReaderQuotas.MaxArrayLength = int.MaxValue;

            ServiceHost host = new ServiceHost(typeof(Processing), new Uri(url));
            host.AddServiceEndpoint(typeof(IProcessing), binding, "");
            host.Description.Behaviors.Find<ServiceDebugBehavior>().IncludeExceptionDetailInFaults = true;
            host.Open();
            return host;
        }

        public static void Main(string[] args)
        {
            string url = args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["ServiceUrl"];
            ServiceHost host = Open(url ?? "http://localhost:8080/Obberen.Services/Processing.svc");
            Console.WriteLine("listening on " + host.BaseAddresses[0]);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
