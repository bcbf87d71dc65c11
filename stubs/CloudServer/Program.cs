// Stand-in for the cloud service that CalvoRio's ApiRequest talks to (sign-in, OTA, company
// profile, storage keys, file URLs): an HttpListener on 127.0.0.1 answering from a data file.
// Usage: mono CloudServer.exe <port> [data file, default cloud-data.json beside the exe]
using System;
using System.IO;

namespace CloudServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: CloudServer.exe <port> [data.json]");
                return 2;
            }
            string dataFile = args.Length > 1 ? args[1]
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cloud-data.json");
            var server = new Server(port, CloudData.Load(dataFile));
            server.Start();
            Console.WriteLine("CloudServer listening on " + server.BaseUrl);
            Console.Out.Flush();
            server.Serve();
            return 0;
        }
    }
}
