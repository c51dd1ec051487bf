// Stand-in for the Galaxy intruder-alarm panel, a device that can't be had here. It answers the
// library's commands on 127.0.0.1:10005 from a state of its own (zones, groups, outputs, clock) and
// sends each line typed on its standard input to the service as a SIA report. It prints every
// command it gets and what it answers.
// Usage: mono GalaxyPanel.exe [userCode 543210] [serviceAddress 127.0.0.1] [servicePort 10002]
// A report line: CODE ZONE GROUP USER TEXT, for example "BA 1001 1 5 Burglary front door"
// (zone 0 for a group report, such as "CL 0 1 5 Closing").
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace GalaxyPanel
{
    static class Program
    {
        const int Zones = 512, Groups = 8, Outputs = 32;
        const string Accepted = "8", Refused = "9", Account = "1234";
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591); // one char a byte
        static readonly object Gate = new object();
        static readonly bool[] Omitted = new bool[Zones];
        static readonly int[] Physical = new int[Zones];
        static readonly int[] Arm = new int[Groups];
        static readonly bool[] InAlarm = new bool[Groups];
        static readonly bool[] OutputOn = new bool[Outputs];
        static string UserCode = "543210";

        static void Main(string[] args)
        {
            if (args.Length > 0) UserCode = args[0];
            string serviceAddress = args.Length > 1 ? args[1] : "127.0.0.1";
            int servicePort = args.Length > 2 ? int.Parse(args[2]) : 10002;
            for (int i = 0; i < Zones; i++) Physical[i] = 2; // Closed

            TcpListener listener = new TcpListener(IPAddress.Loopback, 10005);
            listener.Start();
            new Thread(() => Serve(listener)) { IsBackground = true }.Start();
            Console.WriteLine("Panel stand-in on 127.0.0.1:10005; reports go to " + serviceAddress + ":" + servicePort);

            string line;
            while ((line = Console.ReadLine()) != null)
            {
                Report(line, serviceAddress, servicePort);
            }
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>One command a connection: a frame in, a frame out.</summary>
        static void Serve(TcpListener listener)
        {
            while (true)
            {
                try
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        NetworkStream stream = client.GetStream();
                        byte[] buffer = new byte[256];
                        int read = stream.Read(buffer, 0, buffer.Length);
                        int length = (buffer[0] & 0x3F) + 1;
                        string command = read >= length + 2 && buffer[length + 1] == Check(buffer, length + 1) ? Latin1.GetString(buffer, 1, length) : "";
                        string answer;
                        lock (Gate)
                        {
                            answer = Answer(command);
                        }
                        Console.WriteLine("> " + Show(command) + "   < " + Show(answer));
                        byte[] frame = Frame(answer);
                        stream.Write(frame, 0, frame.Length);
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("! " + ex.Message);
                }
            }
        }

        static string Answer(string command)
        {
            if (command.StartsWith("?"))
            {
                return command.Substring(1).Split('*')[0] == UserCode ? "@AL4B15" : Refused;
            }
            if (command == "XVN")
            {
                return "XVN* Panel stand-in 1.0";
            }
            if (command == "XTD")
            {
                // The time answered is the host's clock, read afresh on each request; a real panel
                // reports its own clock.
                DateTime t = DateTime.Now;
                return "XTD*" + Latin1.GetString(new[] { (byte)t.Hour, (byte)t.Minute, (byte)t.Day, (byte)t.Month, (byte)(t.Year >> 8), (byte)t.Year, (byte)t.Second });
            }
            if (command == "XZS501")
            {
                // The library skips the two characters after the first two.
                string flags = Flags(Omitted, 0, 256);
                return command + "*" + flags.Substring(0, 2) + "\0\0" + flags.Substring(2);
            }
            if (command == "XZS502")
            {
                return command + "*" + Flags(Omitted, 256, 256);
            }
            if (command == "CSA91" || command == "CSA92")
            {
                string states = "";
                for (int g = 0; g < Groups; g++)
                {
                    // Alarm: 1 while in alarm. Ready: 1 while not in alarm.
                    states += InAlarm[g] == (command == "CSA91") ? "1" : "0";
                }
                return command + "*" + states;
            }
            if (command == "COR1000")
            {
                return command + "*" + Flags(OutputOn, 0, Outputs);
            }

            string[] parts = command.Split('*');
            string target = parts[0].Length > 3 ? parts[0].Substring(3) : "";
            if (command.StartsWith("XZS") && parts.Length == 1)
            {
                int zone = ZoneIndex(target);
                return zone < 0 ? Refused : command + "*" + Physical[zone];
            }
            if (command.StartsWith("CSB"))
            {
                int zone = ZoneIndex(target);
                if (parts.Length == 1)
                {
                    return zone < 0 ? Refused : command + "*" + (Omitted[zone] ? "1" : "0");
                }
                if ((target != "" && zone < 0) || (parts[1] != "0" && parts[1] != "1"))
                {
                    return Refused;
                }
                for (int z = 0; z < Zones; z++)
                {
                    if (target == "" || z == zone) Omitted[z] = parts[1] == "1";
                }
                return Accepted;
            }
            if (command.StartsWith("CSA"))
            {
                int group = target == "" ? -1 : GroupIndex(target);
                if (target != "" && group < 0)
                {
                    return Refused;
                }
                if (parts.Length == 1)
                {
                    if (group >= 0) return command + "*" + Arm[group];
                    string arms = "";
                    foreach (int arm in Arm) arms += arm;
                    return "CSA*" + arms;
                }
                int action;
                if (!int.TryParse(parts[1], out action) || action < 0 || action > 5)
                {
                    return Refused;
                }
                for (int g = 0; g < Groups; g++)
                {
                    if (group >= 0 && g != group) continue;
                    switch (action)
                    {
                        case 0: Arm[g] = 0; break;          // unset
                        case 1: Arm[g] = 1; break;          // set
                        case 2: Arm[g] = 2; break;          // part set
                        case 3: InAlarm[g] = false; break;  // system reset
                        case 4: Arm[g] = 0; break;          // abort set
                        case 5: Arm[g] = 1; break;          // force set
                    }
                }
                return Accepted;
            }
            if (command == "COR*0" || command == "COR*1")
            {
                for (int o = 0; o < Outputs; o++) OutputOn[o] = command == "COR*1";
                return Accepted;
            }
            return Refused;
        }

        /// <summary>Sends one typed line to the service as a SIA report of three blocks.</summary>
        static void Report(string line, string serviceAddress, int servicePort)
        {
            string[] fields = line.Trim().Split(new[] { ' ' }, 5, StringSplitOptions.RemoveEmptyEntries);
            int zone, group, user;
            if (fields.Length < 4 || fields[0].Length != 2 || !int.TryParse(fields[1], out zone) || !int.TryParse(fields[2], out group) || !int.TryParse(fields[3], out user))
            {
                Console.WriteLine("! a report is: CODE ZONE GROUP USER TEXT, for example BA 1001 1 5 Burglary front door");
                return;
            }
            string code = fields[0].ToUpper();
            string text = fields.Length > 4 ? fields[4] : code;
            lock (Gate)
            {
                int z = ZoneIndex(zone.ToString());
                if (z >= 0 && code.EndsWith("A"))
                {
                    // Zone and group states here change only when a typed report code ends in A
                    // (zone open, its group put in alarm) or R (zone closed); a real panel takes
                    // them from its detectors.
                    Physical[z] = 4; // Open
                    if (group >= 1 && group <= Groups) InAlarm[group - 1] = true;
                }
                if (z >= 0 && code.EndsWith("R"))
                {
                    Physical[z] = 2; // Closed
                }
            }
            string data = "Nti" + DateTime.Now.ToString("HH:mm") + "/ri" + group.ToString("00") + "/id" + user.ToString("000") + "/" + code + (zone > 0 ? zone.ToString("0000") : "");
            try
            {
                using (TcpClient client = new TcpClient(serviceAddress, servicePort))
                {
                    NetworkStream stream = client.GetStream();
                    stream.ReadTimeout = 5000;
                    foreach (string block in new[] { "#" + Account, data, "A" + (text.Length > 63 ? text.Substring(0, 63) : text) })
                    {
                        byte[] frame = Frame(block);
                        stream.Write(frame, 0, frame.Length);
                        byte[] ack = new byte[3];
                        int read = stream.Read(ack, 0, ack.Length);
                        Console.WriteLine("SIA " + Show(block) + "   ACK " + BitConverter.ToString(ack, 0, read));
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("! " + ex.Message);
            }
        }

        /// <summary>Header (0x40 asks for an ACK, low 6 bits: length - 1), the data, the check byte.</summary>
        static byte[] Frame(string data)
        {
            byte[] frame = new byte[data.Length + 2];
            frame[0] = (byte)(0x40 | (data.Length - 1));
            Latin1.GetBytes(data, 0, data.Length, frame, 1);
            frame[frame.Length - 1] = Check(frame, frame.Length - 1);
            return frame;
        }

        /// <summary>0xFF XOR every byte before it.</summary>
        static byte Check(byte[] frame, int count)
        {
            byte check = 0xFF;
            for (int i = 0; i < count; i++) check ^= frame[i];
            return check;
        }

        /// <summary>A bit a flag, lowest bit first.</summary>
        static string Flags(bool[] flags, int first, int count)
        {
            StringBuilder bytes = new StringBuilder();
            for (int i = 0; i < count; i += 8)
            {
                int value = 0;
                for (int bit = 0; bit < 8; bit++)
                {
                    if (flags[first + i + bit]) value |= 1 << bit;
                }
                bytes.Append((char)value);
            }
            return bytes.ToString();
        }

        /// <summary>Zone number (module 1-4, loop 00-15, detector 1-8) to its place, or -1.</summary>
        static int ZoneIndex(string number)
        {
            int zone;
            if (number.Length != 4 || !int.TryParse(number, out zone)) return -1;
            int module = zone / 1000, loop = zone / 10 % 100, detector = zone % 10;
            if (module < 1 || module > 4 || loop > 15 || detector < 1 || detector > 8) return -1;
            return (module - 1) * 128 + loop * 8 + detector - 1;
        }

        static int GroupIndex(string number)
        {
            int group;
            return int.TryParse(number, out group) && group >= 1 && group <= Groups ? group - 1 : -1;
        }

        static string Show(string data)
        {
            StringBuilder shown = new StringBuilder();
            foreach (char c in data) shown.Append(c >= ' ' && c < 127 ? c.ToString() : "<" + ((int)c).ToString("X2") + ">");
            return shown.ToString();
        }
    }
}
