// A stand-in for the engine service: starts the in-memory engine on 127.0.0.1 and serves until
// Ctrl+C or the process is ended.
//   dotnet run --project stubs/FENREVELService -- [--port 58727] [--version 311]
using System;
using System.Threading;

namespace FENREVELService
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            int port = 58727;
            int version = 311;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port" && i + 1 < args.Length && int.TryParse(args[i + 1], out int p))
                {
                    port = p;
                    i++;
                }
                else if (args[i] == "--version" && i + 1 < args.Length && int.TryParse(args[i + 1], out int v))
                {
                    version = v;
                    i++;
                }
                else
                {
                    Console.Error.WriteLine("Usage: FENREVELService [--port 58727] [--version 311]");
                    return 2;
                }
            }

            EngineServer server = new EngineServer(port, version);
            server.Start();
            Console.WriteLine("Engine stand-in listening on 127.0.0.1:" + server.Port + ", version " + server.Version + ". Ctrl+C stops it.");

            ManualResetEvent stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            AppDomain.CurrentDomain.ProcessExit += (s, e) => stop.Set();
            stop.WaitOne();
            server.Stop();
            return 0;
        }
    }
}
