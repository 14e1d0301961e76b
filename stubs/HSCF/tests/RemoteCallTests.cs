using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Client;
using HscfPeer;
using Xunit;

namespace HSCF.Tests
{
    /// <summary>The host end: the peer program under mono, serving ITestHost on a free port.</summary>
    public sealed class MonoPeer : IDisposable
    {
        private readonly Process _process;
        public int Port { get; }

        public MonoPeer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            Port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            // tests/bin/<Configuration>/net10.0/ -> tests/peer/bin/<Configuration>/net48/
            var config = new DirectoryInfo(AppContext.BaseDirectory).Parent.Name;
            var exe = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../peer/bin", config, "net48/HscfPeer.exe"));
            var psi = new ProcessStartInfo("mono", $"\"{exe}\" {Port}")
            {
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                UseShellExecute = false,
            };
            _process = Process.Start(psi);
            var line = _process.StandardOutput.ReadLine();
            if (line != "ready") throw new InvalidOperationException("The peer did not start: " + line);
        }

        public void Dispose()
        {
            _process.StandardInput.Close();
            if (!_process.WaitForExit(5000)) _process.Kill();
            _process.Dispose();
        }
    }

    public class Answerer : ITestClient
    {
        public string Answer(string question) => "pong:" + question;
    }

    public class RemoteCallTests : IClassFixture<MonoPeer>
    {
        private readonly MonoPeer _peer;

        public RemoteCallTests(MonoPeer peer)
        {
            _peer = peer;
        }

        private IScsServiceClient<ITestHost> Connect()
        {
            var client = ScsServiceClientBuilder.CreateClient<ITestHost>(new ScsTcpEndPoint("127.0.0.1", _peer.Port), new Answerer());
            client.Connect();
            return client;
        }

        [Fact]
        public void CallAndCallbackCrossBetweenDotNetAndMono()
        {
            using var client = Connect();
            Assert.Equal(5, client.ServiceProxy.Add(2, 3));
            var said = client.ServiceProxy.AskClient("ping");
            Assert.StartsWith("client said pong:ping on 4.0", said);
            Assert.NotEqual(4, Environment.Version.Major);
        }

        [Fact]
        public void ExceptionInTheCalledMemberComesBackAsError()
        {
            using var client = Connect();
            var ex = Assert.Throws<ScsRemoteException>(() => client.ServiceProxy.Fail("boom"));
            Assert.Equal("boom", ex.Message);
            Assert.Equal(typeof(InvalidOperationException).FullName, ex.RemoteExceptionType);
            Assert.Equal(7, client.ServiceProxy.Add(3, 4));
        }

        [Fact]
        public void ValuesInObjectSlotsKeepTheirTypes()
        {
            using var client = Connect();
            var parcel = new Parcel { Label = "outer" };
            parcel.Contents["colour"] = EColour.Green;
            parcel.Contents["count"] = 7;
            parcel.Contents["refs"] = new HashSet<int> { 4, 9 };
            parcel.Contents["inner"] = new Parcel { Label = "inner" };
            parcel.Contents["span"] = TimeSpan.FromMinutes(90);
            parcel.Contents["text"] = "2024-01-02T03:04:05";

            var back = client.ServiceProxy.Echo(parcel);

            Assert.Equal("outer", back.Label);
            Assert.Equal(EColour.Green, back.Contents["colour"]);
            Assert.Equal(7, back.Contents["count"]);
            Assert.Equal(new HashSet<int> { 4, 9 }, (HashSet<int>)back.Contents["refs"]);
            Assert.Equal("inner", ((Parcel)back.Contents["inner"]).Label);
            Assert.Equal(TimeSpan.FromMinutes(90), back.Contents["span"]);
            Assert.Equal("2024-01-02T03:04:05", back.Contents["text"]);
        }

        [Fact]
        public void DroppedConnectionEndsTheClientAndFailsLaterCalls()
        {
            using var client = Connect();
            using var dropped = new ManualResetEventSlim();
            client.Disconnected += (s, e) => dropped.Set();
            client.ServiceProxy.DropMe();
            Assert.True(dropped.Wait(5000));
            Assert.Equal(CommunicationStates.Disconnected, client.CommunicationState);
            Assert.Throws<CommunicationException>(() => client.ServiceProxy.Add(1, 1));
        }
    }
}
