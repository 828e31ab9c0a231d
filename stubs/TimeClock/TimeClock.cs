// Stand-in for a time clock (a hardware device that cannot be had here). It plays one clock on
// the protocol the engine (IxnoNorEnet / IxnoNorSerial) speaks, framing every message itself:
//   enet   - connects to the engine's listen port (the clock dials in), sends its identifying
//            record, answers TWA/SR11/SR1K/SR00/SR1A/DISPCFG/TZR00/TR00, acknowledges time sets
//            and download lines, and sends punches (start app addr GS data RS; the
//            start byte is 0x5C, the value the engine's ClockUCSDataRecord.nSLASH holds).
//   serial - answers the poll/select line protocol on stdin/stdout (run it under socat with a pty
//            linked to a /dev/ttyS* name): SOH ctrl addr STX 0x5C app addr GS data RS ETX lrc lrc EOT.
// Usage: TimeClock.exe enet|serial key=value ... [@file with key=value lines]
//   host port name serial os product aux mac tz app addr ctrl time(yyMMddHHmmss)
//   punch=TEXT (repeatable, '|' stands for RS): sent on TWA (enet) or on polls (serial)
//   live=TEXT (repeatable, enet): sent delay=MS (default 500) after it is identified, one at a
//            time, each awaiting its ACK
//   punches=FILE (one punch a line), keepalive=SECONDS (enet), stay=SECONDS (enet; 0 = until closed)
// Everything received and done is logged to stderr, one line each.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace TimeClock
{
    class Program
    {
        const byte SLASH = 0x5C, SOH = 1, STX = 2, ETX = 3, EOT = 4, ENQ = 5, ACK = 6, NAK = 0x15, GS = 0x1D, RS = 0x1E;
        static readonly Dictionary<string, string> Opt = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        static readonly List<string> Punches = new List<string>(), Live = new List<string>();
        static TimeSpan clockOffset = TimeSpan.Zero;   // clock time = host time + offset
        static readonly object sendLock = new object();
        static Stream net;
        static int acks;

        static string O(string k, string d) { string v; return Opt.TryGetValue(k, out v) ? v : d; }
        static void Log(string s) { Console.Error.WriteLine("[clock] " + s); Console.Error.Flush(); }
        static string Show(byte[] b, int n) { var sb = new StringBuilder(); for (int i = 0; i < n; i++) sb.Append(b[i] < 32 ? "<" + b[i].ToString("X2") + ">" : ((char)b[i]).ToString()); return sb.ToString(); }
        static string ClockTime() { return (DateTime.Now + clockOffset).ToString("yyMMddHHmmss"); }

        static void AddOption(string a)
        {
            int eq = a.IndexOf('=');
            if (a.StartsWith("@")) { foreach (string l in File.ReadAllLines(a.Substring(1))) if (l.Trim().Length > 0 && !l.StartsWith("#")) AddOption(l.Trim()); return; }
            if (eq <= 0) throw new ArgumentException("bad argument " + a);
            string k = a.Substring(0, eq), v = a.Substring(eq + 1);
            if (k == "punch") Punches.Add(v.Replace('|', (char)RS));
            else if (k == "live") Live.Add(v.Replace('|', (char)RS));
            else if (k == "punches") foreach (string l in File.ReadAllLines(v)) { if (l.Length > 0) Punches.Add(l.Replace('|', (char)RS)); }
            else Opt[k] = v;
        }

        static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: TimeClock.exe enet|serial key=value ..."); return 2; }
            for (int i = 1; i < args.Length; i++) AddOption(args[i]);
            if (Opt.ContainsKey("time"))
                clockOffset = DateTime.ParseExact(O("time", ""), "yyMMddHHmmss", null) - DateTime.Now;
            try
            {
                if (args[0] == "enet") return RunEnet();
                if (args[0] == "serial") return RunSerial();
            }
            catch (Exception e) { Log("error: " + e.Message); return 1; }
            Console.Error.WriteLine("unknown mode " + args[0]);
            return 2;
        }

        // The answer to an engine command, or null when the command takes a plain ACK.
        static string Answer(string cmd)
        {
            if (cmd.StartsWith("SR11")) return "SR11|Serial#|" + O("serial", "");
            if (cmd.StartsWith("SR1K")) return "SR1K|OS|" + O("os", "");
            if (cmd.StartsWith("SR00")) return "SR00|Product|" + O("product", "");
            if (cmd.StartsWith("SR1A")) return "SR1A|" + O("aux", "");
            if (cmd.StartsWith("DISPCFG")) return "ENETCFG|mac:" + O("mac", "");
            if (cmd.StartsWith("TZR00")) return "TZR00|" + O("tz", "");
            if (cmd.StartsWith("TR00")) return "TR00|" + ClockTime();
            // time set: T00yyMMddHHmmss (offset mode) or TS00yyMMddHHmmss (sync to host)
            string ts = cmd.StartsWith("TS00") ? cmd.Substring(4) : cmd.StartsWith("T00") ? cmd.Substring(3) : null;
            DateTime t;
            if (ts != null && ts.Length >= 12 && DateTime.TryParseExact(ts.Substring(0, 12), "yyMMddHHmmss", null, System.Globalization.DateTimeStyles.None, out t))
            {
                clockOffset = t - DateTime.Now;
                Log("time set " + t.ToString("yyyy-MM-dd HH:mm:ss"));
            }
            return null;
        }

        static byte[] A(string s) { return Encoding.ASCII.GetBytes(s.Replace('|', (char)RS)); }

        #region Ethernet
        static byte App { get { return (byte)O("app", "A")[0]; } }
        static byte Addr { get { return (byte)int.Parse(O("addr", "33")); } }

        // 0x5C app addr GS data RS
        static void SendEnet(string data)
        {
            var b = new List<byte> { SLASH, App, Addr, GS };
            b.AddRange(A(data));
            if (b[b.Count - 1] != RS) b.Add(RS);
            byte[] f = b.ToArray();
            lock (sendLock) net.Write(f, 0, f.Length);
            Log("sent " + Show(f, f.Length));
        }

        static void SendIdent()
        {
            // field 1 the clock's name (server id), field 3 its MAC, field 4 its local time
            SendEnet(" " + O("name", "CLOCK") + "|" + O("product", "") + "|" + O("mac", "") + "|" + ClockTime());
        }

        static int RunEnet()
        {
            TcpClient tcp;
            for (int tries = 1; ; tries++)
            {
                // a clock dials again while its server is not listening yet
                tcp = new TcpClient();
                try { tcp.Connect(O("host", "127.0.0.1"), int.Parse(O("port", "2500"))); break; }
                catch (SocketException) when (tries < 20) { tcp.Close(); Thread.Sleep(500); }
            }
            net = tcp.GetStream();
            Log("connected to " + tcp.Client.RemoteEndPoint);
            SendIdent();
            var identified = new ManualResetEvent(false);
            int stay = int.Parse(O("stay", "0")), keep = int.Parse(O("keepalive", "0"));
            var reader = new Thread(() => ReadEnet(identified)) { IsBackground = true };
            reader.Start();
            while (Live.Count > 0 && reader.IsAlive && !identified.WaitOne(200)) { }
            if (Live.Count > 0 && identified.WaitOne(0))
            {
                Thread.Sleep(int.Parse(O("delay", "500")));
                foreach (string p in Live) SendPunch(p, 30000);
            }
            DateTime end = DateTime.Now.AddSeconds(stay);
            while (reader.IsAlive && (stay == 0 || DateTime.Now < end))
            {
                reader.Join(keep > 0 ? keep * 1000 : 1000);
                if (keep > 0 && reader.IsAlive) SendIdent();
            }
            tcp.Close();
            Log("disconnected");
            return 0;
        }

        static void ReadEnet(ManualResetEvent identified)
        {
            var buf = new List<byte>();
            byte[] rd = new byte[4096];
            int n;
            try
            {
                while ((n = net.Read(rd, 0, rd.Length)) > 0)
                {
                    for (int i = 0; i < n; i++) buf.Add(rd[i]);
                    // frames run from the start byte to RS (EOT may follow); a new frame starts at a start byte after RS/EOT
                    while (true)
                    {
                        int end = -1;
                        for (int i = 1; i < buf.Count; i++)
                            if (buf[i] == SLASH && (buf[i - 1] == RS || buf[i - 1] == EOT)) { end = i; break; }
                        if (end < 0 && buf.Count > 0 && (buf[buf.Count - 1] == RS || buf[buf.Count - 1] == EOT)) end = buf.Count;
                        if (end < 0) break;
                        byte[] f = buf.GetRange(0, end).ToArray();
                        buf.RemoveRange(0, end);
                        OnEnetFrame(f, identified);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            Log("connection closed by engine");
        }

        // Sends a punch and waits for the engine's ACK.
        static bool SendPunch(string p, int timeout)
        {
            int before = acks;
            SendEnet(p);
            for (int i = 0; i < timeout / 50 && acks == before; i++) Thread.Sleep(50);
            Log((acks > before ? "punch acknowledged: " : "punch not acknowledged: ") + p.Replace((char)RS, '|'));
            return acks > before;
        }

        // TWA: hand over the stored punches, each acknowledged, then NAK ends the answer
        static void SendStored()
        {
            foreach (string p in Punches.ToArray())
                if (SendPunch(p, 5000)) Punches.Remove(p);
            SendEnet(" GALVEFEN NAK");
        }

        static void OnEnetFrame(byte[] f, ManualResetEvent identified)
        {
            Log("received " + Show(f, f.Length));
            if (f.Length < 5 || f[0] != SLASH || f[3] != GS) return;
            int len = Array.IndexOf(f, RS, 4);
            string data = Encoding.ASCII.GetString(f, 4, (len < 0 ? f.Length : len) - 4);
            if (data.StartsWith(" "))
            {
                if (data.Contains("TWY")) new Thread(SendStored) { IsBackground = true }.Start();
                else if (data.Contains("ACK")) Interlocked.Increment(ref acks);
                return;
            }
            string full = Encoding.ASCII.GetString(f, 4, f.Length - 4).TrimEnd((char)EOT).TrimEnd((char)RS);
            string ans = Answer(full);
            // an answer is data the engine logs and acknowledges; the clock's own ACK then ends the command
            if (ans != null) { SendEnet(ans); SendEnet(" GALVEFEN ACK"); }
            else { Log("command " + full.Replace((char)RS, '|')); SendEnet(" GALVEFEN ACK"); }
            if (full.StartsWith("TZR00")) identified.Set();
        }
        #endregion

        #region Serial
        static Stream sin, sout;
        static byte Ctrl { get { return (byte)int.Parse(O("ctrl", "33")); } }

        static int ReadByte() { int b = sin.ReadByte(); if (b < 0) throw new EndOfStreamException(); return b; }

        static void Write(byte[] f)
        {
            sout.Write(f, 0, f.Length);
            sout.Flush();
            Log("sent " + Show(f, f.Length));
        }

        // SOH ctrl addr STX 0x5C app addr GS data RS ETX lrc1 lrc2 EOT; LRC = XOR of SOH..ETX, nibbles | 0x30
        static byte[] SerialFrame(string data)
        {
            var b = new List<byte> { SOH, Ctrl, Addr, STX, SLASH, App, Addr, GS };
            b.AddRange(A(data));
            if (b[b.Count - 1] != RS) b.Add(RS);
            b.Add(ETX);
            byte x = 0;
            foreach (byte c in b) x ^= c;
            b.Add((byte)((x >> 4) | 0x30));
            b.Add((byte)((x & 0x0F) | 0x30));
            b.Add(EOT);
            return b.ToArray();
        }

        static int RunSerial()
        {
            sin = Console.OpenStandardInput();
            sout = Console.OpenStandardOutput();
            var outbox = new Queue<string>();      // answers go before punches
            string pending = null;                 // sent on a poll, awaiting its ACK
            Log("serial clock ctrl=" + Ctrl + " addr=" + Addr + " with " + Punches.Count + " punches");
            while (true)
            {
                int b;
                try { b = ReadByte(); } catch (EndOfStreamException) { Log("line closed"); return 0; }
                if (b == ENQ)
                {
                    byte[] f = { ENQ, (byte)ReadByte(), (byte)ReadByte(), (byte)ReadByte(), (byte)ReadByte() };
                    Log("received " + Show(f, f.Length));
                    if (f[1] != Ctrl || f[2] != Addr) continue;
                    if (f[3] == 'S') Write(new byte[] { SOH, Ctrl, Addr, ACK, EOT });
                    else if (f[3] == 'P')
                    {
                        if (pending == null && outbox.Count > 0) pending = outbox.Dequeue();
                        if (pending == null && Punches.Count > 0) { pending = Punches[0]; Punches.RemoveAt(0); }
                        Write(pending != null ? SerialFrame(pending) : new byte[] { EOT });
                    }
                }
                else if (b == SOH)
                {
                    var f = new List<byte> { SOH };
                    while (f[f.Count - 1] != EOT) f.Add((byte)ReadByte());
                    byte[] fr = f.ToArray();
                    Log("received " + Show(fr, fr.Length));
                    if (fr.Length < 5 || fr[1] != Ctrl || fr[2] != Addr) continue;
                    if (fr[3] == ACK) { if (pending != null) Log("acknowledged " + pending.Replace((char)RS, '|')); pending = null; }
                    else if (fr[3] == NAK) { }
                    else if (fr[3] == STX)
                    {
                        int gs = Array.IndexOf(fr, GS), etx = Array.IndexOf(fr, ETX);
                        byte x = 0;
                        for (int i = 0; i <= etx; i++) x ^= fr[i];
                        if (gs < 0 || etx < 0 || fr[etx + 1] != ((x >> 4) | 0x30) || fr[etx + 2] != ((x & 0x0F) | 0x30))
                        {
                            Write(new byte[] { SOH, Ctrl, Addr, NAK, EOT });
                            continue;
                        }
                        string cmd = Encoding.ASCII.GetString(fr, gs + 1, etx - gs - 1).TrimEnd((char)RS);
                        Write(new byte[] { SOH, Ctrl, Addr, ACK, EOT });
                        string ans = Answer(cmd);
                        if (ans != null) outbox.Enqueue(ans);
                        else Log("command " + cmd.Replace((char)RS, '|'));
                    }
                }
                // a lone EOT resets the line: nothing to answer
            }
        }
        #endregion
    }
}
