using System.Collections.ObjectModel;

namespace evraTor;

/// <summary>
/// Items are keyed by Id; adding a duplicate Id throws ArgumentException.
/// </summary>
public class KeyedCol : KeyedCollection<int, clsWaitingCommands>
{
    /// <summary>
    /// Changing an item's Id after adding it leaves a stale lookup key.
    /// </summary>
    protected override int GetKeyForItem(clsWaitingCommands item)
    {
        return item.Id;
    }
}
