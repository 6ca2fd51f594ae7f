// Stands in for the SDK's HomeSeer.PluginSdk.Energy: EnergyData, EnergyCalcData, EnergyGraphData (the fields the callers copy).
using System;
using HomeSeer.PluginSdk.Constants;

namespace HomeSeer.PluginSdk.Energy
{
    /// <summary>Whether energy was used or produced (numbers of the legacy API).</summary>
    [Serializable]
    public enum enumEnergyDirection
    {
        Consumed = 1,
        Produced = 2
    }

    /// <summary>Time unit of a graph's span (numbers of the legacy API).</summary>
    [Serializable]
    public enum eGraphInterval
    {
    }

    /// <summary>One reading of an energy device.</summary>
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

    /// <summary>A named calculation over an energy device's readings.</summary>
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

    /// <summary>A stored energy graph.</summary>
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
        public eGraphInterval Interval { get; set; }
        public eGraphInterval gbInterval { get; set; }
        public eGraphInterval tsInterval { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public bool IsLocked { get; set; }
        public bool IsVisible { get; set; }
        public bool DynamicCalc { get; set; }
        public bool DefaultGraph { get; set; }
        public string AdditionalParameters { get; set; } = "";
    }
}
