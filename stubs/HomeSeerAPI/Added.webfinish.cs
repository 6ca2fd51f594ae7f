// Stands in for HomeSeerAPI.dll (the maker's legacy application API): the legacy thermostat device types clsJSON names.
namespace HomeSeerAPI.Enums
{
    /// <summary>
    /// A thermostat feature's Device_Type. The numbers are those of the SDK feature types the same
    /// features carry (ToModernType keeps Type/SubType): ThermostatControl = 4, ThermModeStatus = 5.
    /// </summary>
    public enum eDeviceType
    {
        Thermostat = 4,
        Mode = 5
    }

    public static class eDeviceSubtype
    {
        /// <summary>Device_SubType of a thermostat control feature: EThermostatControlFeatureSubType HeatingSetpoint = 3, CoolingSetpoint = 4.</summary>
        public enum Thermostat
        {
            Heat_Set_Point = 3,
            Cool_Set_Point = 4
        }
    }
}
