namespace ObbeRio.Model.Control
{
    public partial class ControlPair
    {
        /// <summary>
        /// The uses ControlUse is compared with. ControlUse holds the server's control use number,
        /// so these are the numbers of the legacy ePairControlUse.
        /// </summary>
        public static class EUseType
        {
            public const int On = (int)HomeSeerAPI.ePairControlUse._On;
            public const int Off = (int)HomeSeerAPI.ePairControlUse._Off;
            public const int Heating_Set_Point = (int)HomeSeerAPI.ePairControlUse._HeatSetPoint;
            public const int Cooling_Set_Point = (int)HomeSeerAPI.ePairControlUse._CoolSetPoint;
        }
    }
}
