/*
 * Runs ifconfig through the shell and turns each IPv4 "inet" entry in its output, with the
 * optional hexadecimal netmask and broadcast address, into an IPAddressInfo. ExecuteIfConfig
 * passes the captured standard output to ParseIfConfig, which scans it with the shared regex and
 * uses TryParseHexToSubnetMask for the netmask. Failures are logged to Trace and yield empty or
 * partial results instead of exceptions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;

namespace SiMon_Classes
{
    public static class Cli
    {
        /// <summary>
        /// Group 1 is the address, group 3 the eight hex digits after "netmask 0x", and group 5 the
        /// broadcast address; groups 2 and 4 wrap the optional parts, so an entry without them
        /// still matches with empty values.
        /// </summary>
        internal static readonly Regex _IPRegex = new Regex(@"inet\s+(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3})\s*(netmask\s*0x([0|0-9a-f]{8}))?\s*(broadcast\s+(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}))?");

        public static List<IPAddressInfo> ExecuteIfConfig()
        {
            var ifconfigOutput = ExecuteTerminalCommand("ifconfig");
            // A null result means the shell could not be run, which is reported as no addresses.
            if(ifconfigOutput == null)
            {
                return new List<IPAddressInfo>();
            }
            return ParseIfConfig(ifconfigOutput);
        }

        internal static List<IPAddressInfo> ParseIfConfig(string output)
        {
            
            var matches = _IPRegex.Matches(output);
            if(matches.Count == 0)
            {
                return new List<IPAddressInfo>();
            }

            var list = new List<IPAddressInfo>();

            foreach (var match in matches.OfType<Match>())
            {
                if (!match.Success)
                {
                    continue;
                }
                var groups = match.Groups;


                if(groups.Count != 6)
                {
                    continue;
                }

                string ipstring = groups[1].Value;
                string netmask = groups[3].Value;
                string broadcast = groups[5].Value;

                // Netmask and broadcast stay null unless their text parses; an unmatched optional
                // group gives an empty string, which both parsers reject.
                IPAddress broadcastAddress = null;
                IPAddress subnetmask = null;

                IPAddress parsedIP;
                if (!IPAddress.TryParse(ipstring, out parsedIP) || parsedIP == null)
                {
                    Trace.WriteLine("Could not parse ip " + ipstring);
                    continue;
                }

                if (TryParseHexToSubnetMask(netmask, out IPAddress parsedNetmask))
                {
                    subnetmask = parsedNetmask;
                }

                if (IPAddress.TryParse(broadcast, out IPAddress parsedBroadcast))
                {
                    broadcastAddress = parsedBroadcast;
                }
                //Just accept what can be parsed - don't disregard all due to failures
                list.Add(new IPAddressInfo(parsedIP, subnetmask, broadcastAddress));
            }

            return list;
        }

        public static string ExecuteTerminalCommand(string cmd)
        {
            try
            {
                using (Process process = new Process())
                {
                    process.StartInfo.FileName = "/bin/sh";
                    // The command is placed verbatim inside double quotes as the argument of sh
                    // -c, so the shell interprets it.
                    process.StartInfo.Arguments = "-c \"" + cmd + "\"";
                    process.StartInfo.RedirectStandardOutput = true;
                    process.Start();
                    // Output is read to the end before waiting, so a full output pipe cannot block
                    // the child while this thread waits for it to exit.
                    string output = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return output;
                }
            }
            catch(Exception ex)
            {
                Trace.WriteLine(ex);
            }

            return null;
        }

        /// <summary>
        /// Converts eight hex digits, two per octet, into a dotted mask; for "ffffff00" the pairs
        /// ff, ff, ff, 00 give 255.255.255.0. Any other length or a non-hex pair returns false.
        /// </summary>
        internal static bool TryParseHexToSubnetMask(string hexstring, out IPAddress ip)
        {
            ip = null;
            if (string.IsNullOrWhiteSpace(hexstring))
            {
                return false;
            }
            if (hexstring.Length != 8)
            {
                return false;
            }

            List<int> octets = new List<int>();
            for (int i = 0; i < 4; i++)
            {
                string substr = hexstring.Substring(i * 2, 2);
                string prefixedHex = "0x" + substr;
                int octet;
                try
                {
                    // Convert.ToInt32 in base 16 accepts the "0x" prefix, and two hex digits
                    // always give 0 to 255.
                    octet = Convert.ToInt32(prefixedHex, 16);
                }
                catch(Exception ex)
                {
                    Trace.WriteLine(ex);
                    return false;
                }
                octets.Add(octet);
            }

            string formattedIPString = string.Join(".", octets);
            if (!IPAddress.TryParse(formattedIPString, out ip))
            {
                Trace.WriteLine("Failed to parse address " + formattedIPString);
                return false;
            }
            return true;
        }
    }
}
