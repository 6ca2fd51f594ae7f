namespace ZenmeTo.Devices
{
    using System;
    using System.Collections.Generic;
    using HomeSeerAPI;
    using HomeSeerAPI.VSVGPairs;
    using HomeSeer.PluginSdk.Devices;
    using HomeSeer.PluginSdk.Devices.Controls;

    /// <summary>
    /// Base class for a <see cref="CoreDevice"/> or <see cref="CoreFeature"/>, implementing the common properties.
    /// </summary>
    [Serializable]
    [System.Reflection.Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class CoreDeviceItem : AbstractHsDevice
    {
        /// <summary>
        /// Each collection starts empty, so a new item has nothing to match until controls or
        /// graphics are added.
        /// </summary>
        protected List<string> _additionalStatusData = new List<string>();
        protected StatusGraphicCollection _statusGraphics = new StatusGraphicCollection();

        protected StatusControlCollection _statusControls =
            new StatusControlCollection();

        protected double _version;
        public string LegacyAttention;
        public string LegacyButtons;
        public bool LegacyCanDim;
        public string LegacyCode;
        public string LegacyInterfaceInstance;
        public int LegacyLinkedDevice;
        public string LegacyNewDevString;
        public double LegacyNewDevValue;
        public string LegacyScaleText;
        public bool LegacyStatusSupport;
        public string LegacyScriptName;
        public string LegacyScriptFunc;
        public string LegacyClsVsPairBlob;
        public string LegacyClsVgPairBlob;
        public string LegacyPedBlob;

        /// <summary>
        /// The version of the object.
        /// </summary>
        public double Version
        {
            get => _version;
            set => _version = value;
        }

        /// <summary>
        /// The list of additional data available for this device's status control.
        /// </summary>
        public List<string> AdditionalStatusData
        {
            get => _additionalStatusData;
            set => _additionalStatusData = value;
        }

        public StatusGraphicCollection StatusGraphics
        {
            get => _statusGraphics;
            set => _statusGraphics = value;
        }

        public StatusControlCollection StatusControls
        {
            get => _statusControls;
            set => _statusControls = value;
        }

        /// <inheritdoc />
        public CoreDeviceItem() : base()
        {
            // Set in both constructors so the setting holds whichever base constructor runs.
            _cacheChanges = false;
        }

        /// <inheritdoc />
        public CoreDeviceItem(int uniqueRef) : base(uniqueRef)
        {
            _cacheChanges = false;
        }

        /// <inheritdoc />
        protected override bool IsValueValid()
        {
            // A value is valid when either a control or a graphic matches it. Any exception from
            // either lookup counts as invalid instead of propagating.
            try
            {
                return HasControlForValue(_value) || HasGraphicForValue(_value);
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                return false;
            }
        }

        /// <summary>
        /// Returns whether the device has a <see cref="StatusControl"/> for the provided <paramref name="value"/> -
        /// either by matching an existing value in the device's Status Control collection, or, if the Status Controls
        /// are being changed, in the collection of <see cref="Changes"/>.
        /// </summary>
        /// <param name="value">The value to check for a status control for.</param>
        /// <returns>True if there is a <see cref="StatusControl"/> for this <paramref name="value"/>, False otherwise.</returns>
        public bool HasControlForValue(double value)
        {
            // A pending entry in Changes takes precedence over the stored collection. If that
            // entry is null or of another type, the result is an empty collection, so the check
            // returns false and does not fall back to the stored controls.
            StatusControlCollection graphicsCollection = _statusControls ?? new StatusControlCollection();
            if (Changes.ContainsKey(EProperty.StatusControls))
            {
                graphicsCollection = Changes[EProperty.StatusControls] as StatusControlCollection ?? new StatusControlCollection();
            }
            return graphicsCollection.ContainsValue(value);
        }

        /// <summary>
        /// Returns whether the device has a <see cref="StatusControl"/> for the provided <paramref name="range"/> -
        /// either by matching an existing value in the device's Status Control collection, or, if the Status Controls
        /// are being changed, in the collection of <see cref="Changes"/>.
        /// </summary>
        /// <param name="range">The <see cref="ValueRange"/> to check for a Status Control for.</param>
        public bool HasControlForRange(ValueRange range)
        {
            StatusControlCollection graphicsCollection = _statusControls ?? new StatusControlCollection();
            if (Changes.ContainsKey(EProperty.StatusControls))
            {
                graphicsCollection = Changes[EProperty.StatusControls] as StatusControlCollection ?? new StatusControlCollection();
            }
            // Only the two endpoints are checked. For a range of 0 to 100, a control at 0 or at
            // 100 matches, but a control at 50 alone does not.
            return graphicsCollection.ContainsValue(range.Min) || graphicsCollection.ContainsValue(range.Max);
        }

        public void SetStatusControls(List<StatusControl> statusControls)
        {
            // A null or empty list is a no-op and does not clear existing controls. A non-empty
            // list is appended, not replaced.
            if (statusControls == null || statusControls.Count <= 0)
            {
                return;
            }

            if (StatusControls == null)
            {
                StatusControls = new StatusControlCollection();
            }

            StatusControls.AddRange(statusControls);
        }

        public void AddStatusControl(StatusControl statusControl)
        {
            // Unlike SetStatusControls, a null argument throws instead of being ignored.
            if (statusControl == null)
            {
                throw new ArgumentNullException(nameof(statusControl));
            }

            if (StatusControls == null)
            {
                StatusControls = new StatusControlCollection();
            }

            StatusControls.Add(statusControl);
        }

        public void RemoveStatusControl(StatusControl statusControl)
        {
            if (statusControl == null)
            {
                throw new ArgumentNullException(nameof(statusControl));
            }
            // If there is no collection, removal does nothing.
            StatusControls?.Remove(statusControl);
        }

        /// <summary>
        /// Returns whether the device has a <see cref="StatusGraphic"/> for the provided <paramref name="value"/> -
        /// either by matching an existing value in the device's Graphics collection, or, if the Status Graphics
        /// are being changed, in the collection of <see cref="Changes"/>.
        /// </summary>
        /// <param name="value">The value to check for a graphic for.</param>
        public bool HasGraphicForValue(double value)
        {
            // Same precedence as HasControlForValue: a pending graphics change replaces the stored
            // collection for this check, even when that change is null.
            StatusGraphicCollection graphicsCollection = _statusGraphics ?? new StatusGraphicCollection();
            if (Changes.ContainsKey(EProperty.StatusGraphics))
            {
                graphicsCollection = Changes[EProperty.StatusGraphics] as StatusGraphicCollection ?? new StatusGraphicCollection();
            }
            return graphicsCollection.ContainsValue(value);
        }

        /// <summary>
        /// Returns whether the device has a <see cref="StatusGraphic"/> for the provided <paramref name="range"/> -
        /// either by matching an existing value in the device's Graphics collection, or, if the Status Graphics
        /// are being changed, in the collection of <see cref="Changes"/>.
        /// </summary>
        /// <param name="range">The <see cref="ValueRange"/> to check for graphics for.</param>
        public bool HasGraphicForRange(ValueRange range)
        {
            StatusGraphicCollection graphicsCollection = _statusGraphics ?? new StatusGraphicCollection();
            if (Changes.ContainsKey(EProperty.StatusGraphics))
            {
                graphicsCollection = Changes[EProperty.StatusGraphics] as StatusGraphicCollection ?? new StatusGraphicCollection();
            }

            // Only the range endpoints are matched, not the values between them.
            return graphicsCollection.ContainsValue(range.Min) || graphicsCollection.ContainsValue(range.Max);
        }

        public void SetStatusGraphics(List<StatusGraphic> statusGraphics)
        {
            // Null or empty input leaves existing graphics untouched. Other input is appended.
            if (statusGraphics == null || statusGraphics.Count <= 0)
            {
                return;
            }

            if (StatusGraphics == null)
            {
                StatusGraphics = new StatusGraphicCollection();
            }

            StatusGraphics.AddRange(statusGraphics);
        }

        public void AddStatusGraphic(StatusGraphic statusGraphic)
        {
            // A null argument throws here but is silently ignored by SetStatusGraphics.
            if (statusGraphic == null)
            {
                throw new ArgumentNullException(nameof(statusGraphic));
            }

            if (StatusGraphics == null)
            {
                StatusGraphics = new StatusGraphicCollection();
            }

            StatusGraphics.Add(statusGraphic);
        }

        public void RemoveStatusGraphic(StatusGraphic statusGraphic)
        {
            if (statusGraphic == null)
            {
                throw new ArgumentNullException(nameof(statusGraphic));
            }
            // This is a no-op when no graphics collection exists.
            StatusGraphics?.Remove(statusGraphic);
        }
    }
}
