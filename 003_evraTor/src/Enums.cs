/*
 * Defines the numeric codes the program uses for data kinds, event kinds, alarm kinds, an unknown
 * row count and data queue entries. Every value is set explicitly, starting at 1 in each enum
 * except the row-count code of -1.
 */
namespace evraTor
{
    public enum DataTypes
    {
        CardUnknown = 1, IOStatus = 2, Escort8 = 3, Escort10 = 4, Escort12 = 5
    };

    public enum EventTypes
    {
        AccessRequest = 1, Alarm = 2, SystemAlarm = 3, DataCollection = 4,
        SatelliteAlarm = 5
    };

    public enum AlarmTypes
    {
        /// <summary>
        /// Values run from 1 to 16 without gaps, so a stored code outside that range has no named
        /// member.
        /// </summary>
        DigitalEnd = 1, DigitalStart = 2, AnalogState1 = 3, AnalogState2 = 4,
        AnalogState3 = 5, AnalogState4 = 6, SattelliteKO = 7, TableError = 8,
        PowerDown = 9, PowerUp = 10, BatteryEmpty = 11, DigitalLineCut = 12,
        DigitalLineShort = 13, ReaderDisfunctionning = 14, Sabotage = 15, BatteryLow = 16
    };

    /// <summary>
    /// Row count stand-in while no statement has reported one.
    /// </summary>
    public enum eSqlServerReturnCodes
    {
        unknown = -1
    };

    /// <summary>
    /// AdminQueue codes used by clsAdminQueue.startApplication.
    /// </summary>
    public enum DataQueueActionTypes
    {
        ComputerStartApplication = 1
    };

    public enum DataQueueTypes
    {
        SoftwareRoutine = 1
    };

    public enum DataQueueStatusTypes
    {
        New = 1
    };

}
