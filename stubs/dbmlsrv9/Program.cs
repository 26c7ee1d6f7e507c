// Stand-in for the sync server (dbmlsrv9), which can't be had here. It listens on the loopback
// address only, prints its options and each sync that the sync component's stand-in sends,
// acknowledges it, and runs until the dbmlstop stand-in (win32/dbmlstop) sends STOP.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

class Program
{
    static void Main(string[] args)
    {
        Console.WriteLine("Sync server stand-in, options: " + string.Join(" ", args));
        TcpListener listener = new TcpListener(IPAddress.Loopback, 2439);
        listener.Start();
        while (true)
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                StreamReader reader = new StreamReader(client.GetStream());
                string line = reader.ReadLine();
                if (line == "STOP")
                {
                    Console.WriteLine("Sync server stand-in stopped");
                    return;
                }
                if (line != "SYNC")
                {
                    continue;
                }
                int rows = 0;
                while ((line = reader.ReadLine()) != null && line != "END")
                {
                    Console.WriteLine("Upload " + line);
                    rows++;
                }
                if (line == "END")
                {
                    new StreamWriter(client.GetStream()) { AutoFlush = true }.WriteLine("ACK");
                    Console.WriteLine("Synchronization acknowledged: " + rows + " rows uploaded");
                }
            }
        }
    }
}
