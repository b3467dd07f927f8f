using System;
using VideoPlusInterface;

namespace VPlusMilestoneImp
{
    /// <summary>
    /// The video panel of a MilestoneProvider; it keeps the provider it shows.
    /// </summary>
    public class MileStonePL : IVideoPanel
    {
        MilestoneProvider provider;

        public MileStonePL(MilestoneProvider provider)
        {
            this.provider = provider;
        }
    }
}
