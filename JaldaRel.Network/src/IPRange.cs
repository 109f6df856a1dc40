/*
 * Parses a textual IPv4 range into a start and an end address and tests whether an address falls
 * between them. The constructor tries four notations in a fixed order: CIDR, dash ranges per
 * octet, two addresses separated by '/', and '*' wildcards. It keeps the first that succeeds and
 * throws ArgumentException if none does. The static TryParse methods can also be used on their
 * own. IsInRange compares addresses as byte sequences, so every range is treated as one contiguous
 * span from StartIp to EndIp.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Net;
using System.Text;

namespace JaldaRel.Network
{
    public class IPRange
    {
        public readonly IPAddress StartIp;
        public readonly IPAddress EndIp;

        public IPRange(String ipRange)
        {
            if (ipRange == null)
                throw new ArgumentNullException();

            if (TryParseCidrRange(ipRange, out StartIp, out EndIp))
            {
                return;
            }

            if (TryParseSimpleRange(ipRange, out StartIp, out EndIp))
            {
                return;
            }

            if (TryParseSlashedRange(ipRange, out StartIp, out EndIp))
            {
                return;
            }

            // Any four dot-separated parts that reach this step produce a range, unless a wildcard
            // part cannot be filled into a byte, in which case Byte.Parse throws.
            if (TryParseWildcardRange(ipRange, out StartIp, out EndIp))
            {
                return;
            }

            throw new ArgumentException();
        }

        /// <summary>
        /// A lone '*' spans 0 to 255. For a part mixing digits and '*', the start turns every '*'
        /// into 0. The end chooses, for each '*' from left to right, the highest digit that still
        /// makes a byte once the remaining '*' are read as 0. Example: "2**" gives 200 to 255, and
        /// "1*" gives 10 to 19.
        /// </summary>
        public static bool TryParseWildcardRange(String ipRange, out IPAddress startIp, out IPAddress endIp)
        {
            String[] parts = ipRange.Split('.');
            startIp = null;
            endIp = null;
            Byte[] startIpBytes = new byte[4];
            Byte[] endIpBytes = new byte[4];
            
            if (parts.Length == 4)
            {
                for (int i = 0; i < parts.Length; i++)
                {
                    if (parts[i].Contains("*"))
                    {
                        String part = parts[i];
                        Byte wildcardStart, wildcardEnd;
                        if (part.Length == 1)
                        {
                            wildcardStart = 0; 
                            wildcardEnd = 255;
                            startIpBytes[i] = wildcardStart;
                            endIpBytes[i] = wildcardEnd;
                        }
                        else
                        {
                            wildcardStart = 0;
                            // Byte.Parse throws here when the zero-filled part is not a byte, for
                            // example "3**" giving 300; nothing in this method catches it.
                            startIpBytes[i] = Byte.Parse(part.Replace("*", wildcardStart.ToString(CultureInfo.InvariantCulture)));
                            var appearences = (part.Length - part.Replace("*", "").Length);
                            for (int a = 0; a < appearences; a++)
                            {
                                // Tries 9 down to 0 in the first remaining '*' and keeps the first
                                // digit that parses. The kept digit stays in part, so the next
                                // round fills the next '*'.
                                for (int j = 9; j >= 0; j--)
                                {
                                    StringBuilder sb = new StringBuilder(part);
                                    sb[part.IndexOf("*", StringComparison.Ordinal)] = Char.Parse(j.ToString(CultureInfo.InvariantCulture));
                                    String tempPart = sb.ToString();
                                    sb.Replace("*", "0");
                                    if (Byte.TryParse(sb.ToString(), out wildcardEnd))
                                    {
                                        part = tempPart;
                                        endIpBytes[i] = wildcardEnd;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // A plain part that is not a byte leaves 0 in both ends, and the method
                        // still returns true.
                        Byte qPart;
                        if (Byte.TryParse(parts[i], out qPart))
                        {
                            startIpBytes[i] = qPart;
                            endIpBytes[i] = qPart;
                        }
                    }
                }
                
                startIp = new IPAddress(startIpBytes);
                endIp = new IPAddress(endIpBytes);

                return true;
            }
            
            return false;
        }

        /// <summary>
        /// Takes "start/end" with two full addresses of either family and does not compare them
        /// with each other.
        /// </summary>
        public static Boolean TryParseSlashedRange(String sNetwork, out IPAddress startIp, out IPAddress endIp)
        {
            String[] ips = sNetwork.Split('/');
            startIp = null;
            endIp = null;

            if (ips.Length == 2)
            {
                if (!IPAddress.TryParse(ips[0], out startIp))
                {
                    return false;
                }
                if (!IPAddress.TryParse(ips[1], out endIp))
                {
                    return false;
                }
                return true;
            }
            
            return false;
        }

        public static Boolean TryParseSimpleRange(String sNetwork, out IPAddress startIp, out IPAddress endIp)
        {
            String[] ips = sNetwork.Split('.');
            Byte[] startIpBytes = new byte[4];
            Byte[] endIpBytes = new byte[4];
            startIp = null;
            endIp = null;

            for (int i = 0; i < 4; ++i)
            {
                String[] range = ips[i].Split('-');

                if (range.Length < 1 || range.Length > 2)
                    return false;

                if (!Byte.TryParse(range[0], out startIpBytes[i]))
                    return false;

                if (range.Length == 1)
                    endIpBytes[i] = startIpBytes[i];
                else
                    if (!Byte.TryParse(range[1], out endIpBytes[i]))
                        return false;
            }

            startIp = new IPAddress(startIpBytes);
            endIp = new IPAddress(endIpBytes);

            return true;
        }

        public static Boolean TryParseCidrRange(String sNetwork, out IPAddress startIp, out IPAddress endIp)
        {
            // Without a '/', parts[1] throws IndexOutOfRangeException, and a non-numeric prefix
            // throws FormatException; the catch turns both into false.
            String[] parts = sNetwork.Split('/');

            try
            {
                UInt32 ipv4Address = Ip2Int(parts[0]);
                Int32 cidrPrefix = Convert.ToInt32(parts[1]);

                // C# masks the shift count of a UInt32 to its low 5 bits, so a prefix of 32 is
                // given a mask of all ones directly. For example, /24 gives a mask of
                // 0xFFFFFF00.
                UInt32 ipv4Mask = (cidrPrefix == 32) ? UInt32.MaxValue : ~(UInt32.MaxValue >> cidrPrefix);
                UInt32 ipv4NetAddress = ipv4Address & ipv4Mask;
                UInt32 ipv4BroadcastAddres = ipv4NetAddress + ~ipv4Mask;
                UInt32 firstIpv4Address = 0;
                UInt32 lastIpv4Address = 0;


                // When no host fits, both ends stay 0.0.0.0. Otherwise the range includes the
                // network and broadcast addresses, which for /31 and /32 are the hosts themselves.
                if (cidrPrefix != 31 && cidrPrefix != 32 &&
                    ((cidrPrefix > 30) ? 0 : ipv4BroadcastAddres - ipv4NetAddress - 1) <= 0)
                {
                    //IPv4 network is too small: no hosts possible.
                }
                else
                {
                    firstIpv4Address = ipv4NetAddress;
                    lastIpv4Address = ipv4BroadcastAddres;
                }
                startIp = ToIPAddress(firstIpv4Address);
                endIp = ToIPAddress(lastIpv4Address);
            }
            catch (Exception)
            {
                startIp = null;
                endIp = null;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds the address as an integer with the first octet highest. A string without exactly
        /// four dot-separated parts returns 0 rather than failing, and Convert.ToUInt32 throws on a
        /// non-numeric part.
        /// </summary>
        private static UInt32 Ip2Int(String ipNumber)
        {
            UInt32 ipInt = 0;
            String[] ipBytes = ipNumber.Split('.');
            if (ipBytes.Length == 4)
            {
                ipInt = Convert.ToUInt32(ipBytes[0]) << 24;
                ipInt += Convert.ToUInt32(ipBytes[1]) << 16;
                ipInt += Convert.ToUInt32(ipBytes[2]) << 8;
                ipInt += Convert.ToUInt32(ipBytes[3]);
            }
            return ipInt;
        }

        private static IPAddress ToIPAddress(UInt32 ipaddress)
        {
            // GetBytes follows the host's byte order. Reversing gives most-significant-octet-first
            // on little-endian hosts, which is the order IPAddress expects.
            Byte[] bytes = BitConverter.GetBytes(ipaddress);
            Array.Reverse(bytes);
            return new IPAddress(bytes);
        }

        public bool IsInRange(IPAddress address)
        {
            return IsInRange(address, StartIp, EndIp);
        }

        public static Boolean IsInRange(IPAddress address, IPAddress startAddress, IPAddress endAddress)
        {
            Byte[] lowerBytes = startAddress.GetAddressBytes();
            Byte[] upperBytes = endAddress.GetAddressBytes();

            // Ensure the ip addresses are of the same family.
            if (address.AddressFamily != startAddress.AddressFamily ||
                address.AddressFamily != endAddress.AddressFamily)
            {
                return false;
            }

            // Get the address as a series of bytes.
            Byte[] addressBytes = address.GetAddressBytes();

            // Figure out whether the comparison is still valid.
            Boolean lowerBoundary = true, upperBoundary = true;

            // Compare the bytes. If the byte isn't within the range stated by the range object.
            for (int i = 0; i < lowerBytes.Length && (lowerBoundary || upperBoundary); ++i)
            {
                if ((lowerBoundary && addressBytes[i] < lowerBytes[i]) ||
                    (upperBoundary && addressBytes[i] > upperBytes[i]))
                {
                    return false;
                }

                lowerBoundary &= (addressBytes[i] == lowerBytes[i]);
                upperBoundary &= (addressBytes[i] == upperBytes[i]);
            }

            return true;
        }
    }
}
