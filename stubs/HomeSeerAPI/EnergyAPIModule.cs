// Stands in for HomeSeerAPI.EnergyAPIModule of the maker's legacy application API (HomeSeerAPI.dll): energy records, calculators and graphs.
using System;

namespace HomeSeerAPI
{
    /// <summary>
    /// The legacy energy records. C# callers name it EnergyAPIModule (ObbeRio aliases it as EnergyApiModule); VB callers
    /// (Energy.vb, EnergyDatabase) name its records unqualified, as members of a standard module.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class EnergyAPIModule
    {
        [Serializable]
        public enum enumEnergyDirection { Consumed = 1, Consumer = Consumed, Produced = 2, Producer = Produced }

        [Serializable]
        public enum enumEnergyDevice { Not_Set = 0, Energy_Device = 1, Parent_Device = 98 } // 1: a device registered by Energy_AddData; 98: a parent (EnergyDatabase GetEnergyRefs)

        // The codes the energy database stores in GraphData (EnergyDatabase.GraphData's default graphs) and WebUIEnergyPageBuilder reads.
        [Serializable]
        public enum eGraphInterval { Minutes = 0, Hours = 1, Days = 2, Weeks = 3, Months = 4, Years = 6 }

        [Serializable]
        public enum eGraphType { Line = 1, Bar = 2 }

        /// <summary>One metered amount of energy a device used or produced over a time span.</summary>
        [Serializable]
        public class EnergyData
        {
            public EnergyData(enumEnergyDirection direction)
            {
                Direction = direction;
            }

            public enumEnergyDirection Direction { get; set; }
            public int ID { get; set; }
            public int dvRef { get; set; }
            public double Amount { get; set; }
            public double Rate { get; set; }
            public long Duration { get; set; }
            public int UserCode { get; set; }
            public DateTime Amount_Start { get; set; }
            public DateTime Amount_End { get; set; }
            public enumEnergyDevice Device { get; set; }
        }

        /// <summary>A named running total of a device's energy over a range that starts some time back.</summary>
        [Serializable]
        public class EnergyCalcData
        {
            public string Name { get; set; } = "";
            public TimeSpan Range { get; set; }
            public TimeSpan StartBack { get; set; }
            public bool RoundDay { get; set; }
            public DateTime LateDate { get; set; }
            public double mvAmount { get; set; }
            public double mvCost { get; set; }
        }

        /// <summary>A saved energy graph: which devices, size, period and intervals.</summary>
        [Serializable]
        public class EnergyGraphData
        {
            public int ID { get; set; }
            public string Name { get; set; } = "";
            public string dvRefs { get; set; } = "";
            public int Width { get; set; }
            public int Height { get; set; }
            public int MobileWidth { get; set; }
            public int MobileHeight { get; set; }
            public int Type { get; set; }
            public int YAxis { get; set; }
            public int FirstOf { get; set; }
            public int GoBack { get; set; }
            public int Timespan { get; set; }
            public eGraphInterval Interval { get; set; } = eGraphInterval.Hours;
            public eGraphInterval gbInterval { get; set; } = eGraphInterval.Hours;
            public eGraphInterval tsInterval { get; set; } = eGraphInterval.Hours;
            public DateTime StartDate { get; set; }
            public DateTime EndDate { get; set; }
            public bool IsLocked { get; set; }
            public bool IsVisible { get; set; } = true;
            public bool DynamicCalc { get; set; }
            public bool DefaultGraph { get; set; }
            public bool MultiLayered { get; set; }
            public string AdditionalParameters { get; set; } = "";
        }

        /// <summary>The graph record kept in the energy database.</summary>
        [Serializable]
        public class EnergyGraph : EnergyGraphData
        {
        }
    }
}
