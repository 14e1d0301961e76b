// What the HSCF tests' two ends call on each other.
using System;
using System.Collections.Generic;

namespace HscfPeer
{
    public enum EColour { Red = 1, Green = 2 }

    public class Parcel
    {
        public string Label { get; set; }
        public Dictionary<string, object> Contents { get; set; } = new Dictionary<string, object>();
    }

    /// <summary>Served by the peer (the host).</summary>
    public interface ITestHost
    {
        int Add(int a, int b);
        /// <summary>Asks the calling client (over the same connection) and tells what it answered.</summary>
        string AskClient(string question);
        void Fail(string message);
        Parcel Echo(Parcel parcel);
        /// <summary>Ends the calling client's connection a moment after answering.</summary>
        void DropMe();
    }

    /// <summary>Served by the client, called back by the host.</summary>
    public interface ITestClient
    {
        string Answer(string question);
    }
}
