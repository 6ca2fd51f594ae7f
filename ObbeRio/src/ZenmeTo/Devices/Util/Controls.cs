using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeerAPI;
using HomeSeerAPI.CAPI;
using HomeSeerAPI.Enums;
using HomeSeerAPI.VSVGPairs;

namespace ZenmeTo.Devices.Util;

/// <summary>
/// Extension methods that convert controls, locations, events and ranges between the legacy API and
/// the plugin SDK.
/// </summary>
public static class Controls
{
    #region Control Conversions

        public static VSPair ToLegacyVsPair(this StatusControl sc)
        {
            // A control that cannot serve as a status target becomes Control-only. Every other
            // control is both status and control.
            var pairStatus = ePairStatusControl.Both;
            if (sc.IsInvalidStatusTarget)
            {
                pairStatus = ePairStatusControl.Control;
            }

            // Range fields are copied even for single-value controls. The enum casts assume both
            // APIs share the same numeric values.
            VSPair result = new(pairStatus)
            {
                Value = sc.TargetValue,
                PairType = sc.IsRange ? VSVGPairType.Range : VSVGPairType.SingleValue,
                PairButtonImageType = CAPIControlButtonImage.Not_Specified,
                PairButtonImage = "",
                Render_Location = sc.Location.ToCapiControlLocation(),
                RangeStart = sc.TargetRange.Min,
                RangeEnd = sc.TargetRange.Max,
                RangeStatusPrefix = sc.TargetRange.Prefix,
                RangeStatusSuffix = sc.TargetRange.Suffix,
                RangeStatusDecimals = sc.TargetRange.DecimalPlaces,
                RangeStatusDivisor = sc.TargetRange.Divisor,
                IncludeValues = true,
                ValueOffset = sc.TargetRange.Offset,
                HasAdditionalData = sc.HasAdditionalData,
                HasScale = false,
                ZeroPadding = false,
                ControlUse = (ePairControlUse)sc.ControlUse,
                Render = (CAPIControlType)sc.ControlType,
                StringList = sc.ControlStates.ToArray(),
                Status = sc.Label
            };
            if (result.Render == CAPIControlType.Single_Text_from_List && !sc.IsInvalidStatusTarget)
            {
                // if we're a list and this was not an invalid control to use as a status,
                // we need a viable bool to send the event properly for updating
                result.NewControlStatusUpdateForUtilityOnly = ePairStatusControl.Both;
            }

            return result;
        }

        public static StatusControl ToStatusControl(this VSPair vsPair)
        {
            ValueRange vr = null;
            // A null pair converts to a null control.
            if (vsPair == null)
            {
                return null;
            }

            try
            {
                vr = new ValueRange(vsPair.RangeStart, vsPair.RangeEnd)
                {
                    Prefix = vsPair.RangeStatusPrefix,
                    DecimalPlaces = vsPair.RangeStatusDecimals,
                    Offset = vsPair.ValueOffset,
                    Suffix = vsPair.RangeStatusSuffix
                };
                // The divisor is copied only when it is positive. Zero or negative leaves the
                // ValueRange default in place.
                if (vsPair.RangeStatusDivisor > 0)
                {
                    vr.Divisor = vsPair.RangeStatusDivisor;
                }
            }
            catch (Exception)
            {
                // If building the range fails, TargetRange is null, but the control is still
                // produced.
                vr = null;
            }

            // Not_Specified becomes Values, so the SDK control always receives a concrete type.
            CAPIControlType? type = vsPair?.Render == CAPIControlType.Not_Specified ? CAPIControlType.Values : vsPair?.Render;
            // IsInvalidStatusTarget is true only when the pair is Control-only. Both and Status
            // pairs count as valid status targets.
            StatusControl sc = new((EControlType)type.Value)
            {
                TargetValue = vsPair.Value,
                Location = vsPair.Render_Location.ToControlLocation(),
                TargetRange = vr,
                IsRange = vsPair.PairType == VSVGPairType.Range,
                ControlUse = (EControlUse)vsPair.ControlUse,
                ControlStates = vsPair.StringList?.ToList() ?? new(),
                Label = vsPair.Status,
                HasAdditionalData = vsPair.HasAdditionalData,
                IsInvalidStatusTarget = vsPair.ControlStatus == ePairStatusControl.Control
            };
            return sc;
        }

        /// <summary>
        /// Converts a VG pair to a VS pair only for Status. Any action using this VS pair is disabled and
        /// reflects just the state displayed on devices (e.g. icons, text labels) but any interaction with it
        /// performs no action.
        /// </summary>
        /// <param name="graphicPair">The <see cref="VGPair"/> to use as the basis for the conversion.</param>
        /// <returns>The <see cref="VSPair"/> only for Status indicating.</returns>
        public static VSPair ToStatusOnlyVsPair(this VGPair graphicPair)
        {
            // The pair is status-only with no render type. All range formatting is zeroed, so only
            // the label, value and range bounds carry over.
            VSPair result = new(ePairStatusControl.Status)
            {
                Render = CAPIControlType.Not_Specified,
                Status = graphicPair.Label,
                Value = graphicPair.Value,
                PairType = graphicPair.PairType,
                RangeStart = graphicPair.RangeStart,
                RangeEnd = graphicPair.RangeEnd,
                PairButtonImageType = CAPIControlButtonImage.Not_Specified,
                PairButtonImage = "",
                RangeStatusPrefix = "",
                RangeStatusSuffix = "",
                RangeStatusDecimals = 0,
                RangeStatusDivisor = 0,
                IncludeValues = true,
                ValueOffset = 0,
                HasAdditionalData = false,
                HasScale = false,
                ZeroPadding = false
            };

            return result;
        }

        /// <summary>
        /// Converts a <see cref="StatusGraphicCollection"/> to a <see cref="List{T}"/> of <see cref="VSPair"/> that
        /// are status only (see <see cref="ToStatusOnlyVsPair"/>).
        /// </summary>
        /// <param name="graphics">The graphics collection to convert.</param>
        /// <returns>The collection of VS pairs only for Status.</returns>
        public static List<VSPair> ToStatusOnlyVsPairs(this StatusGraphicCollection graphics)
        {
            List<VSPair> result = new();
            if (graphics == null || graphics.Count <= 0)
            {
                return result;
            }

            try
            {
                foreach (StatusGraphic sg in graphics.Values)
                {
                    // Graphics without a label are skipped, so the result can be shorter than the
                    // collection.
                    if (string.IsNullOrEmpty(sg.Label))
                    {
                        continue;
                    }

                    result.Add(sg?.ToLegacyVgPair()?.ToStatusOnlyVsPair());
                }
            }
            catch (Exception e)
            {
                // The original exception is kept as the inner exception, and its message is
                // included.
                throw new Exception("Error while getting status only VSPairs from StatusGraphicCollection - " + e.Message, e);
            }

            return result;
        }

        /// <summary>
        /// Gets the target value from a <see cref="VSPair"/>, performing the logic on which value to use
        /// if this is a range or not (e.g. return <see cref="VSPair.Value"/> if type is a value, and return
        /// <see cref="VSPair.RangeStart"/> if it's a range, as the range has no <see cref="VSPair.Value"/>).
        /// </summary>
        /// <param name="vsPair">The VSPair to get the target value for.</param>
        public static double GetTargetValue(this VSPair vsPair)
        {
            // A range pair reports its start as the target value. For example, a range of 10 to 20
            // gives 10.
            if (vsPair.PairType == VSVGPairType.Range)
            {
                return vsPair.RangeStart;
            }

            return vsPair.Value;
        }
#endregion

#region Graphic/Control Conversions

    /// <summary>
    /// Converts a <see cref="VSPair"/> to a <see cref="StatusGraphic"/>. Requires that the pair being converted
    /// is a status-only VSPair (e.g. <see cref="VSPair.ControlStatus"/> = <see cref="ePairStatusControl.Status"/>).
    /// </summary>
    /// <param name="vsPair">The <see cref="VSPair"/> to convert into a <see cref="StatusGraphic"/>.</param>
    /// <returns>The resulting graphic.</returns>
    /// <exception cref="ArgumentException">If the pair being converted is not a status only VS pair.</exception>
    public static StatusGraphic ToStatusGraphic(this VSPair vsPair)
    {
        // Both and Control-only pairs throw. Only Status pairs convert.
        if (vsPair.ControlStatus != ePairStatusControl.Status)
        {
            throw new ArgumentException($"Cannot convert {vsPair.ControlStatus} to StatusGraphic. You can only convert a status only VSPair to a StatusGraphic.", nameof(vsPair));
        }

        if (vsPair.PairType == VSVGPairType.Range)
        {
            // A range graphic keeps only the min and max. The image path is empty, and prefix,
            // suffix and divisor are dropped.
            return new StatusGraphic("", new ValueRange(vsPair.RangeStart, vsPair.RangeEnd))
            {
                Label = vsPair.Status,
                HasAdditionalData = vsPair.HasAdditionalData,
                ControlUse = vsPair.ControlUse.ToModernType()
            };
        }

        // A single-value graphic also gets an empty image path.
        return new StatusGraphic("", vsPair.Value, "")
        {
            Label = vsPair.Status,
            HasAdditionalData = vsPair.HasAdditionalData,
            ControlUse = vsPair.ControlUse.ToModernType()
        };
    }

    public static CAPIControlLocation ToCapiControlLocation(this ControlLocation inLocation)
    {
        // SDK Width maps to legacy ColumnSpan, and the reverse conversion maps them back.
        CAPIControlLocation cloc = new()
        {
            Row = inLocation.Row,
            Column = inLocation.Column,
            ColumnSpan = inLocation.Width
        };
        return cloc;
    }

    public static ControlLocation ToControlLocation(this CAPIControlLocation inLocation)
    {
        ControlLocation cloc = new()
        {
            Row = inLocation.Row,
            Column = inLocation.Column,
            Width = inLocation.ColumnSpan
        };
        return cloc;
    }
#endregion

#region Conversion Helpers

    public static CAPIControl ToCapiControl(this ControlEvent dce)
    {
        CAPIControl capiControl = new(dce.TargetRef)
        {
            CCIndex = dce.CCIndex,
            ControlString = dce.ControlString,
            ControlType = dce.ControlType.ToLegacyType(),
            ControlUse = dce.ControlUse.ToLegacyType(),
            ControlValue = dce.ControlValue,
            Label = dce.Label
        };
        return capiControl;
    }

    public static ControlEvent ToControlEvent(this CAPIControl lcapi)
    {
        ControlEvent controlEvent = new(lcapi.Ref)
        {
            CCIndex = lcapi.CCIndex,
            ControlString = lcapi.ControlString,
            ControlType = lcapi.ControlType.ToModernType(),
            ControlUse = lcapi.ControlUse.ToModernType(),
            ControlValue = lcapi.ControlValue,
            Label = lcapi.Label,
        };
        return controlEvent;
    }

    /// <summary>
    /// These casts rely on matching numeric values. An unknown value passes through unchanged
    /// rather than failing.
    /// </summary>
    public static CAPIControlType ToLegacyType(this EControlType modernType)
    {
        return (CAPIControlType)modernType;
    }

    public static EControlType ToModernType(this CAPIControlType legacyType)
    {
        return (EControlType)legacyType;
    }

    public static ePairControlUse ToLegacyType(this EControlUse modernType)
    {
        return (ePairControlUse)modernType;
    }

    public static EControlUse ToModernType(this ePairControlUse legacyType)
    {
        return (EControlUse)legacyType;
    }

    public static CAPIControl.clsValueRange ToLegacyType(this ValueRange mr)
    {
        // Scale is always turned off and ScaleReplace is left empty. The divisor is copied as-is,
        // even when it is zero.
        CAPIControl.clsValueRange lr = new()
        {
            HasScale = false,
            RangeEnd = mr.Max,
            RangeStart = mr.Min,
            RangeStatusDecimals = mr.DecimalPlaces,
            RangeStatusDivisor = mr.Divisor,
            RangeStatusPrefix = mr.Prefix,
            RangeStatusSuffix = mr.Suffix,
            RangeStatusValueOffset = mr.Offset,
            ScaleReplace = ""
        };
        return lr;
    }

    public static ValueRange ToModernType(this CAPIControl.clsValueRange lr)
    {
        ValueRange mr = new(lr.RangeStart, lr.RangeEnd)
        {
            DecimalPlaces = lr.RangeStatusDecimals,
            Prefix = lr.RangeStatusPrefix,
            Suffix = lr.RangeStatusSuffix,
            Offset = lr.RangeStatusValueOffset
        };
        // As in ToStatusControl, a divisor of zero or less leaves the SDK default.
        if (lr.RangeStatusDivisor > 0)
        {
            mr.Divisor = lr.RangeStatusDivisor;
        }

        return mr;
    }

#endregion
}
