/*
 * Holds one interface address with its subnet mask and broadcast address, set only at
 * construction; the mask and broadcast may be null.
 */
using System.Net;

namespace SiMon_Classes
{
    public class IPAddressInfo
    {
        public IPAddressInfo(IPAddress iP, IPAddress subnetmask, IPAddress broadcast)
        {
            IP = iP;
            Subnetmask = subnetmask;
            Broadcast = broadcast;
        }

        public IPAddress IP { get; private set; }

        public IPAddress Subnetmask { get; private set; }

        public IPAddress Broadcast { get; private set; }
    }
}
