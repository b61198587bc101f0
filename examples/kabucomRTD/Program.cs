// Plays Excel for the RTD server kabucom.RtdServer: creates it, starts it with a callback that counts
// UpdateNotify, connects one topic per command-line argument (its strings separated by commas, as a
// cell's =RTD("kabucom.RtdServer",,"price","7203","T") would pass them), pulls the values with
// RefreshData after each notification, prints them and terminates the server.
using System;
using System.Threading;
using kabucomRTD;
using Microsoft.Office.Interop.Excel;

class UpdateEvent : IRTDUpdateEvent
{
    public int Count;
    public readonly AutoResetEvent Notified = new AutoResetEvent(false);

    public void UpdateNotify()
    {
        Interlocked.Increment(ref Count);
        Notified.Set();
    }
}

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("usage: kabucomRTD.Example.exe [--seconds N] topic[,arg...] ...   e.g. price,7203,T symbolname,7203,T idx,price,101");
            return 2;
        }
        int seconds = 10;
        int first = 0;
        if (args[0] == "--seconds")
        {
            seconds = int.Parse(args[1]);
            first = 2;
        }

        var server = new kabucomRTDServer();
        var callback = new UpdateEvent();
        Console.WriteLine("ServerStart: " + server.ServerStart(callback));

        string[] topics = new string[args.Length - first];
        for (int i = 0; i < topics.Length; i++)
        {
            topics[i] = args[first + i];
            Array strings = topics[i].Split(',');
            bool newValues = false;
            object value = server.ConnectData(i, ref strings, ref newValues);
            Console.WriteLine($"ConnectData {i} {topics[i]} = {value}");
        }

        DateTime end = DateTime.Now.AddSeconds(seconds);
        while (DateTime.Now < end)
        {
            if (!callback.Notified.WaitOne(end - DateTime.Now))
            {
                break;
            }
            int count = 0;
            Array values = server.RefreshData(ref count);
            for (int i = 0; i < count; i++)
            {
                int topic = (int)values.GetValue(0, i);
                Console.WriteLine($"RefreshData {topic} {topics[topic]} = {values.GetValue(1, i)}");
            }
        }

        Console.WriteLine("Heartbeat: " + server.Heartbeat());
        server.ServerTerminate();
        Console.WriteLine("UpdateNotify count: " + callback.Count);
        return 0;
    }
}
