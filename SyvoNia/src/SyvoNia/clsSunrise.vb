Namespace SyvoNia
''' <summary>
''' Today's sunrise, sunset and solar noon (NOAA approximation, sun 0.833 degrees below the horizon) for
''' GetSunRiseSunSet. Longitude and TimeZone count west as positive (Boston: 71.03, 5); DaySavings adds an hour.
''' </summary>
Public Class clsSunrise
    Public Latitude As Double
    Public Longitude As Double
    Public TimeZone As Double
    Public DaySavings As Boolean
    Public Sunrise As Date
    Public Sunset As Date
    Public SolarNoon As Date

    Public Sub CalculateSun()
        Dim d As Date = Date.Today
        Dim rad As Double = Math.PI / 180
        Dim g As Double = 2 * Math.PI / If(Date.IsLeapYear(d.Year), 366, 365) * (d.DayOfYear - 1)
        Dim eqTime As Double = 229.18 * (0.000075 + 0.001868 * Math.Cos(g) - 0.032077 * Math.Sin(g) - 0.014615 * Math.Cos(2 * g) - 0.040849 * Math.Sin(2 * g))
        Dim decl As Double = 0.006918 - 0.399912 * Math.Cos(g) + 0.070257 * Math.Sin(g) - 0.006758 * Math.Cos(2 * g) + 0.000907 * Math.Sin(2 * g) - 0.002697 * Math.Cos(3 * g) + 0.00148 * Math.Sin(3 * g)
        Dim lat As Double = Latitude * rad
        Dim c As Double = Math.Cos(90.833 * rad) / (Math.Cos(lat) * Math.Cos(decl)) - Math.Tan(lat) * Math.Tan(decl)
        ' Beyond the polar circles the sun may not rise (c > 1) or not set (c < -1).
        Dim ha As Double = Math.Acos(Math.Max(-1, Math.Min(1, c))) / rad
        ' Minutes from local midnight: UTC minutes less TimeZone hours, plus the daylight hour.
        Dim shift As Double = -TimeZone * 60 + If(DaySavings, 60, 0)
        Dim noon As Double = 720 + 4 * Longitude - eqTime + shift
        SolarNoon = d.AddMinutes(noon)
        Sunrise = d.AddMinutes(noon - 4 * ha)
        Sunset = d.AddMinutes(noon + 4 * ha)
    End Sub
End Class
End Namespace
