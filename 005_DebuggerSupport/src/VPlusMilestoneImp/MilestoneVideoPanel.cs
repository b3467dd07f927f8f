using System;
using VideoPlusInterface;

namespace VPlusMilestoneImp
{
    /// <summary>
    /// The video panel of a MilestoneProvider; it keeps the provider it shows.
    /// </summary>
    public class MilestoneVideoPanel : IVideoPanel
    {
        MilestoneProvider provider;

        public MilestoneVideoPanel(MilestoneProvider provider)
        {
            this.provider = provider;
        }
    }
}
