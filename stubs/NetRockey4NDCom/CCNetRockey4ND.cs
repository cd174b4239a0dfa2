// Stand-in for NetRockey4NDCom.CCNetRockey4ND (the COM client of the Rockey4ND network dongle, a device).
// No dongle is attached here: every find answers that there is no key, and every call on a unit answers
// as for a unit that was never opened. Handles, IDs and buffers are left as the caller passed them.
namespace NetRockey4NDCom
{
    public class CCNetRockey4ND
    {
        // The device's own answer codes that this stand-in gives.
        const uint ErrNoRockey = 3;
        const uint ErrInvalidPasswordOrId = 5;

        const ushort CmdFind = 1;
        const ushort CmdFindNext = 2;

        /// <summary>One command to the key: find and find-next answer no key; open, read, close and the others
        /// answer that the unit is not open.</summary>
        public uint NetRockey(ushort function, ref ushort handle, ref uint lp1, uint lp2,
            ushort p1, ushort p2, ushort p3, ushort p4, ref object buffer)
        {
            if (function == CmdFind || function == CmdFindNext) return ErrNoRockey;
            return ErrInvalidPasswordOrId;
        }
    }
}
