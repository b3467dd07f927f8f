/*
 * Plain data holder; startBus2Date defaults to DateTime.MinValue.
 */
using System;

namespace evraTor
{
    public class clsNetForBus2Info
    {
        public DateTime startBus2Date = DateTime.MinValue; 
        public int bus1ID;
        public int bus2ID;
        public bool returnNow;
    }
}
