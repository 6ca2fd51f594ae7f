/*
 * Converts device status graphics between the SDK's StatusGraphic and the legacy VGPair in both
 * directions, and turns a whole StatusGraphicCollection into a list of legacy pairs. Value ranges
 * pass through the ValueRange and clsValueRange converters in Controls, and ControlUse travels as
 * the legacy integer protection field.
 */
using System;
using System.Collections.Generic;
using ZenmeTo.Devices;

namespace ZenmeTo.Devices.Util;

using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeerAPI;
using HomeSeerAPI.VSVGPairs;
using VGPair = HomeSeerAPI.VSVGPairs.VGPair;

public static class Graphics
{
    /// <summary>
    /// Converts a <see cref="HomeSeer.PluginSdk.Devices.StatusGraphic"/> to a legacy <see cref="VGPair"/> object.
    /// </summary>
    /// <param name="statusGraphic">The <see cref="HomeSeer.PluginSdk.Devices.StatusGraphic"/> to convert.</param>
    /// <returns>The <see cref="VGPair"/> to use for legacy devices.</returns>
    public static VGPair ToLegacyVgPair(this HomeSeer.PluginSdk.Devices.StatusGraphic statusGraphic)
    {
        // ControlUse is stored in ProtectionSet as its integer, and ToStatusGraphic casts
        // Protection back to EControlUse. Both enums must therefore keep the same numbering. A
        // null TargetRange gives a null legacy Range.
        VGPair vg = new()
        {
            PairType = statusGraphic.IsRange ? VSVGPairType.Range : VSVGPairType.SingleValue,
            Graphic = statusGraphic.Graphic,
            Set_Value = statusGraphic.Value,
            RangeStart = statusGraphic.RangeMin,
            RangeEnd = statusGraphic.RangeMax,
            Label = statusGraphic.Label,
            Range = statusGraphic.TargetRange?.ToLegacyType(),
            HasAdditionalData = statusGraphic.HasAdditionalData,
            ProtectionSet = (int)statusGraphic.ControlUse,
        };

        return vg;
    }

    /// <summary>
    /// Converts a <see cref="VGPair"/> legacy HomeSeer graphic collection entry to its modern counterpart.
    /// </summary>
    /// <param name="vgPair">The <see cref="VGPair"/> object to convert.</param>
    /// <returns>The <see cref="StatusGraphic"/> for the new API.</returns>
    public static StatusGraphic ToStatusGraphic(this VGPair vgPair)
    {
        bool isRange = vgPair.PairType == VSVGPairType.Range;

        // The graphic path comes from calling the pair's GetGraphic with the pair's own Value.
        // Value is also passed as the graphic's value, even for range pairs.
        StatusGraphic sg = new(vgPair.GetGraphic(vgPair.Value), vgPair.Value, "")
        {
            IsRange = isRange,
            RangeMax = vgPair.RangeEnd,
            RangeMin = vgPair.RangeStart,
            Label = vgPair.Label,
            TargetRange = vgPair.Range?.ToModernType() ?? (isRange
                ? new ValueRange(vgPair.RangeStart, vgPair.RangeEnd)
                : null),
            HasAdditionalData = vgPair.HasAdditionalData,
            ControlUse = (EControlUse)vgPair.Protection
        };
        return sg;
    }

    public static List<VGPair> ToLegacyVgPairs(this StatusGraphicCollection graphicCollection)
    {
        List<VGPair> result = new();
        // A null or empty collection yields an empty list, never null, so callers can iterate the
        // result without checking.
        if (graphicCollection == null || graphicCollection.Count <= 0)
        {
            return result;
        }

        try
        {
            foreach (StatusGraphic sg in graphicCollection.Values)
            {
                if (!string.IsNullOrEmpty(sg.Label))
                {
                    continue;
                }
                result.Add(sg.ToLegacyVgPair());
            }
        }
        catch (Exception e)
        {
            // Any failure during conversion is rethrown as a general Exception. The original
            // message is prefixed into the new one and the original exception is kept as the inner
            // exception.
            throw new Exception("Error while getting status only VGPairs from StatusGraphicCollection - " + e.Message, e);
        }

        return result;
    }
}
