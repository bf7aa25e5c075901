// Stand-in for the hand-geometry reader, a device that is not rebuilt here. It plays one reader
// over TCP on 127.0.0.1 so that the programs run against it as against the real one:
//   HandReaderStandIn [port] [address]      (3001 and 0 by default)
// Each request is a line "<address> <command> [fields]" and gets one line back, "OK [fields]" or
// "ERR <reason>"; requests for another address get no answer. Users, clock, idle mode, setup and
// the queue of datalogs live in memory. Typing "hand <id>" on its console presents that user's
// hand: verified, refused when the user's time zone is 61 (never), denied for an unknown id; in
// idle mode no hand is read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

class HandReaderStandIn
{
    // Datalog formats, numbered as the reader library reads them.
    const int Refused = 1, Verified = 2, Denied = 3;
    const int UsersPerBank = 256;

    static readonly object sLock = new object();
    // id (ten digits) -> the nine template bytes, authority, threshold and time zone
    static readonly SortedDictionary<string, string> sUsers = new SortedDictionary<string, string>();
    static readonly Queue<string> sDatalogs = new Queue<string>();
    static string sLastDatalog;
    static TimeSpan sClockOffset;
    static string sSetup = "0";
    static bool sIdle;
    static string sAddress;

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 3001;
        sAddress = args.Length > 1 ? byte.Parse(args[1]).ToString() : "0";
        TcpListener listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("Hand reader stand-in, address {0}, listening on 127.0.0.1:{1}", sAddress, port);
        new Thread(() =>
        {
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();

        string line;
        while ((line = Console.ReadLine()) != null)
        {
            string[] words = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 2 && words[0] == "hand")
            {
                Console.WriteLine(Hand(words[1]));
            }
        }
        Thread.Sleep(Timeout.Infinite);
    }

    static void Serve(TcpClient client)
    {
        using (client)
        {
            try
            {
                StreamReader reader = new StreamReader(client.GetStream(), Encoding.ASCII);
                StreamWriter writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { NewLine = "\n", AutoFlush = true };
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    string[] fields = line.Split(' ');
                    if (fields.Length > 1 && fields[0] == sAddress)
                    {
                        lock (sLock)
                        {
                            writer.WriteLine(Answer(fields[1], fields.Skip(2).ToArray()));
                        }
                    }
                }
            }
            catch (IOException)
            {
            }
        }
    }

    static string Answer(string command, string[] f)
    {
        string user;
        switch (command)
        {
            case "STATUS":
                return "OK " + (sDatalogs.Count > 0 ? 1 : 0);
            case "GETUSER":
                return sUsers.TryGetValue(f[0], out user) ? "OK " + f[0] + " " + user : "ERR unknown user";
            case "PUTUSER":
                sUsers[f[0]] = string.Join(" ", f.Skip(1));
                return "OK";
            case "REMOVEUSER":
                return sUsers.Remove(f[0]) ? "OK" : "ERR unknown user";
            case "CLEARUSERS":
                sUsers.Clear();
                return "OK";
            case "IDLE":
                sIdle = f[0] == "1";
                Console.WriteLine(sIdle ? "idle mode" : "in service");
                return "OK";
            case "DISPLAY":
                Console.WriteLine("display: " + string.Join(" ", f));
                return "OK";
            case "DATALOG":
                if (sDatalogs.Count == 0)
                {
                    return "ERR no datalog";
                }
                sLastDatalog = sDatalogs.Dequeue();
                return "OK " + sLastDatalog;
            case "PREVDATALOG":
                return sLastDatalog == null ? "ERR no datalog" : "OK " + sLastDatalog;
            case "INFO":
                return "OK 0 " + sUsers.Count;
            case "DATABANK":
                var bank = sUsers.Skip(int.Parse(f[0]) * UsersPerBank).Take(UsersPerBank).ToList();
                return "OK " + bank.Count + string.Concat(bank.Select(u => " " + u.Key + " " + u.Value));
            case "GETTIME":
                return "OK " + Clock();
            case "PUTTIME":
                int[] t = f.Select(int.Parse).ToArray();
                sClockOffset = new DateTime(2000 + t[0], t[1], t[2], t[3], t[4], t[5]) - DateTime.Now;
                return "OK";
            case "GETSETUP":
                return "OK " + sSetup;
            case "PUTSETUP":
                sSetup = f[0];
                return "OK";
        }
        return "ERR unknown command";
    }

    static string Clock()
    {
        return (DateTime.Now + sClockOffset).ToString("yy MM dd HH mm ss");
    }

    static string Hand(string id)
    {
        lock (sLock)
        {
            if (sIdle)
            {
                return "idle mode: no hand is read";
            }
            id = id.PadLeft(10, '0');
            string user;
            int format = !sUsers.TryGetValue(id, out user) ? Denied : user.Split(' ')[11] == "61" ? Refused : Verified;
            sDatalogs.Enqueue(string.Format("{0} {1} 0000000000 {2} 0", format, id, Clock()));
            return string.Format("hand {0}: {1}", id, format == Verified ? "verified" : format == Refused ? "refused" : "denied");
        }
    }
}
