// The far end of the HSCF tests: serves ITestHost on the port given, until its standard input closes.
using System;
using System.Threading;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Service;

namespace HscfPeer
{
    public class TestHost : ScsService, ITestHost
    {
        public int Add(int a, int b) => a + b;

        public string AskClient(string question)
        {
            var client = CurrentClient.GetClientProxy<ITestClient>();
            return "client said " + client.Answer(question) + " on " + Environment.Version;
        }

        public void Fail(string message) => throw new InvalidOperationException(message);

        public Parcel Echo(Parcel parcel) => parcel;

        public void DropMe()
        {
            var client = CurrentClient;
            new Thread(() => { Thread.Sleep(300); client.Disconnect(); }).Start();
        }
    }

    public static class Program
    {
        public static void Main(string[] args)
        {
            var app = ScsServiceBuilder.CreateService(new ScsTcpEndPoint("127.0.0.1", int.Parse(args[0])));
            app.AddService<ITestHost, TestHost>(new TestHost());
            app.Start();
            Console.WriteLine("ready");
            Console.In.ReadToEnd();
            app.Stop();
        }
    }
}
