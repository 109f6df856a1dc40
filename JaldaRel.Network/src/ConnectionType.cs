/*
 * Classifies a connection as Ethernet, Wireless or Other. LAN and WAN are aliases with the same
 * values, so comparisons cannot tell them apart.
 */
namespace JaldaRel.Network
{
    public enum ConnectionType
    {
        Ethernet = 0,
        Wireless = 1,
        Other = 2,
        LAN = Ethernet,
        WAN = Wireless
    }
}
