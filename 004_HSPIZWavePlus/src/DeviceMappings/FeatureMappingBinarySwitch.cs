/*
 * Maps the current value of a Z-Wave binary switch onto one HomeSeer feature with Off and On
 * buttons and graphics. Every other method reads the feature ref found or created in
 * CreateUpdateHsFeatures. A ref of 0 means no feature is known, and then value updates are
 * ignored, no refs are returned and polling requests get null. Reports on currentValue set the
 * feature to 0 or 255, while button presses become a boolean write to targetValue.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using NLog;
using System;
using System.Collections.Generic;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingBinarySwitch : FeatureMappingBase
    {
        private const int VALUE_OFF = 0;
        private const int VALUE_ON = 255;
        private const string PROPERTY_CURRENT_VALUE = "currentValue";
        private const string PROPERTY_TARGET_VALUE = "targetValue";
        /// <summary>
        /// Ref of the switch feature; 0 when none exists yet.
        /// </summary>
        private int _featRef;

        public FeatureMappingBinarySwitch(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // Looks up an existing feature tagged with currentValue; with none found the ref stays
            // 0 until CreateUpdateHsFeatures runs.
            _featRef = FindHsFeature(dev, PROPERTY_CURRENT_VALUE)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                if (updateLegacyDev)
                {
                    int featRef = UpdateLegacyHsFeature(dev, "Switch", PROPERTY_CURRENT_VALUE);
                    if (featRef > 0)
                    {
                        _featRef = featRef;
                    }
                }
                // Recreates the feature when it is missing or its ref was removed from HomeSeer.
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    _featRef = CreateHsFeature(dev, "Switch", 0, PROPERTY_CURRENT_VALUE);
                }
                Version ver = Utils.GetDeviceVersion(_featRef);
                // Rebuilds controls and graphics only when the stored version is absent or older
                // than the running assembly, or when forced.
                if (ver == null || ver < System.Reflection.Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                {
                    // Clearing first keeps a rebuild from adding a second set of buttons and
                    // graphics.
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);
                    string onLabel = "On";
                    string offLabel = "Off";
                    var sc = new StatusControl(EControlType.Button);
                    sc.Label = offLabel;
                    // Button target values equal the status graphic values, so pressing a button
                    // and the device's report land on the same state.
                    sc.TargetValue = VALUE_OFF;
                    sc.ControlUse = EControlUse.Off;
                    _hs.AddStatusControlToFeature(_featRef, sc);
                    sc = new StatusControl(EControlType.Button);
                    sc.Label = onLabel;
                    sc.TargetValue = VALUE_ON;
                    sc.ControlUse = EControlUse.On;
                    _hs.AddStatusControlToFeature(_featRef, sc);
                    StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/off.gif", VALUE_OFF, offLabel);
                    _hs.AddStatusGraphicToFeature(_featRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/on.gif", VALUE_ON, onLabel);
                    _hs.AddStatusGraphicToFeature(_featRef, sg);
                    _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType, EFeatureDisplayType.Important);
                    int offReportType = 0;
                    int onReportType = 2;
                    Utils.SetDeviceType(_featRef, EApiType.Feature, offReportType, onReportType, "", CommandClassName);
                    Utils.SetDeviceVersion(_featRef, System.Reflection.Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        public override List<int> GetFeatureRefs()
        {
            List<int> refs = new List<int>();
            if (_featRef > 0)
            {
                refs.Add(_featRef);
            }
            return refs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            if (_featRef > 0)
            {
                string property = Convert.ToString(vu.property);
                // Only currentValue reports move the feature; other switch properties, such as
                // targetValue, are ignored.
                if (property == PROPERTY_CURRENT_VALUE)
                {
                    double value = Convert.ToBoolean(vu.NewValue) ? VALUE_ON : VALUE_OFF;
                    _hs.UpdateFeatureValueByRef(_featRef, value);
                }
            }
        }

        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            ValueID vid = new ValueID();
            // Commands are written to targetValue, while status is read back from currentValue.
            vid.property = PROPERTY_TARGET_VALUE;
            vid.endpoint = _endpoint.index;
            vid.commandClass = _cc.id;
            // Only the exact On value 255 sends true; any other control value, for example 0 or
            // 99, sends false.
            bool value = cc.ControlValue == VALUE_ON;
            return Tuple.Create(vid, (object)value);
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // Only this mapping's single feature can be polled; any other ref returns null.
            if(featRef == _featRef)
            {
                // binary switch (SWITCH_CC)
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_CURRENT_VALUE,
                };
            }
            return null;
        }
    }
}
