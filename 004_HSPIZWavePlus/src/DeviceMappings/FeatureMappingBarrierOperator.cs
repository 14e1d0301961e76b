/*
 * Links the Barrier Operator values of one endpoint to up to four HomeSeer features: barrier
 * state, position and, only when the node reports them, audible and visual signaling. The
 * constructor finds existing features through their extra data and decides from the ValueID list
 * which signal subsystems exist; those flags never change afterwards. CreateUpdateHsFeatures
 * creates missing features and, under one shared version check, rebuilds all their controls and
 * graphics. HandleValueUpdate routes incoming values to a feature by property and subsystem key.
 * GetCommandValue turns HS button presses into targetState or signalingState writes, and
 * GetValueIdForPolling maps a feature ref back to the value to read.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;
using HSPI_ZWavePlus.ZWave;
using HSPI_ZWavePlus.Util;

namespace HSPI_ZWavePlus.DeviceMappings
{
    /// <summary>
    /// Maps a Command Class of type Barrier Operator to a device in HS and back. Translates commands in both directions. Creates and updates devices.
    /// </summary>
    class FeatureMappingBarrierOperator : FeatureMappingBase
    {
        /// <summary>
        /// These numbers are used as the propertyKey of the signalingState value, both when reading
        /// from the node and when writing commands back.
        /// </summary>
        private enum ESubsystemType
        {
            Audible = 0x01,
            Visual  = 0x02
        }

        #region Constants


        /// <summary>
        /// Barrier state values shown in HomeSeer; HandleValueUpdate writes currentState unchanged,
        /// so these numbers must match what the node reports, e.g. 254 shows the "Opening" graphic.
        /// </summary>
        private const int    VALUE_CLOSED               =   0;
        private const int    VALUE_CLOSING              = 252;
        private const int    VALUE_STOPPED              = 253;
        private const int    VALUE_OPENING              = 254;
        private const int    VALUE_OPEN                 = 255;
        /// <summary>
        /// Signal subsystem values: only 0 and 255 have controls and graphics, and commands are
        /// always sent as one of these two.
        /// </summary>
        private const int    VALUE_SIGNAL_DISABLED      =   0;
        private const int    VALUE_SIGNAL_ENABLED       = 255;

        /// <summary>
        /// currentState is read and shown, targetState is only written by GetCommandValue and has
        /// no feature of its own.
        /// </summary>
        private const string PROPERTY_CURRENT_STATE     = "currentState";
        private const string PROPERTY_TARGET_STATE      = "targetState";
        private const string PROPERTY_POSITION          = "position";
        private const string PROPERTY_SIGNALING_STATE   = "signalingState";


        #endregion




        /// <summary>
        /// A ref of 0 or less means "no feature known"; every method checks for this before using
        /// the ref.
        /// </summary>
        private int  _stateFeatRef;
        private int  _positionFeatRef;
        private int  _audibleSignalFeatRef;
        private int  _visualSignalFeatRef;
        /// <summary>
        /// Set once in the constructor from the ValueID list; they decide whether a signal feature
        /// may be created at all.
        /// </summary>
        private bool _audibleSignalSupported;
        private bool _visualSignalSupported;


        #region Constructor


        public FeatureMappingBarrierOperator(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // find existing refs for hs features
            _stateFeatRef    = FindHsFeature(dev, PROPERTY_CURRENT_STATE)?.Ref ?? 0;
            _positionFeatRef = FindHsFeature(dev, PROPERTY_POSITION)?.Ref ?? 0;
            // The property test runs first, so the key is only converted for signalingState
            // entries; Find returns null when no entry matches, giving false.
            _audibleSignalSupported = (valueIds.Find(v => Convert.ToString(v.property) == PROPERTY_SIGNALING_STATE && Convert.ToInt32(v.propertyKey) == (int)ESubsystemType.Audible) != null);
            _visualSignalSupported  = (valueIds.Find(v => Convert.ToString(v.property) == PROPERTY_SIGNALING_STATE && Convert.ToInt32(v.propertyKey) == (int)ESubsystemType.Visual) != null);
            // Signal features are told apart by their property_key extra data, "1" for audible and
            // "2" for visual.
            _audibleSignalFeatRef = FindHsFeature(dev, PROPERTY_SIGNALING_STATE, ((int)ESubsystemType.Audible).ToString())?.Ref ?? 0;
            _visualSignalFeatRef  = FindHsFeature(dev, PROPERTY_SIGNALING_STATE, ((int)ESubsystemType.Visual).ToString())?.Ref ?? 0;
        }       // Constructor


        #endregion




        /// <summary>
        /// Create HS features for this node
        /// </summary>
        /// <param name="dev"></param>
        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // A single try covers everything, so an exception partway through leaves the later
            // features uncreated or not rebuilt until the next call.
            try
            {
                // handle current state feature
                if (updateLegacyDev)
                {
                    // Only the state feature is matched against a legacy device; the position and
                    // signal features are always found or created new.
                    int refInUse = UpdateLegacyHsFeature(dev, "Barrier State", PROPERTY_CURRENT_STATE, "", -1, -1, -1);
                    if (refInUse > 0)
                        _stateFeatRef = refInUse;
                }

                // Reached when the ref is unknown or was deleted in HomeSeer.
                if (_stateFeatRef <= 0 || !_hs.DoesRefExist(_stateFeatRef))
                {
                    _stateFeatRef = CreateHsFeature(dev, "Barrier State", -1, PROPERTY_CURRENT_STATE, "");
                }

                // handle position feature
                if (_positionFeatRef <= 0 || !_hs.DoesRefExist(_positionFeatRef))
                {
                    // The position feature is created whether or not the node lists a position
                    // value.
                    _positionFeatRef = CreateHsFeature(dev, "Barrier Position", -1, PROPERTY_POSITION, "");
                }

                // handle audible signal feature
                if (_audibleSignalSupported)
                {
                    if (_audibleSignalFeatRef <= 0 || !_hs.DoesRefExist(_audibleSignalFeatRef))
                    {
                        // Created only when the constructor found an audible signalingState value,
                        // so a refresh never adds signals the node does not report.
                        _audibleSignalFeatRef = CreateHsFeature(dev, "Audible Signal", -1, PROPERTY_SIGNALING_STATE, ((int)ESubsystemType.Audible).ToString());
                    }
                }

                // handle visual signal feature
                if (_visualSignalSupported)
                {
                    if (_visualSignalFeatRef <= 0 || !_hs.DoesRefExist(_visualSignalFeatRef))
                    {
                        _visualSignalFeatRef = CreateHsFeature(dev, "Visual Signal", -1, PROPERTY_SIGNALING_STATE, ((int)ESubsystemType.Visual).ToString());
                    }
                }


                // update all (new) features
                Version devVersion = Util.Utils.GetDeviceVersion(_stateFeatRef);
                // The state feature's version decides whether all features get rebuilt; a position
                // or signal feature that carries no version yet (newly created) also triggers it.
                if (devVersion == null || devVersion < Assembly.GetEntryAssembly().GetName().Version || forceUpdate
                    || (_positionFeatRef > 0 && Util.Utils.GetDeviceVersion(_positionFeatRef) == null)
                    || (_audibleSignalFeatRef > 0 && Util.Utils.GetDeviceVersion(_audibleSignalFeatRef) == null)
                    || (_visualSignalFeatRef > 0 && Util.Utils.GetDeviceVersion(_visualSignalFeatRef) == null))
                {
                    // Old controls and graphics are cleared first, so running the rebuild again
                    // does not add duplicate buttons or graphics.
                    _hs.ClearStatusControlsByRef(_stateFeatRef);
                    _hs.ClearStatusGraphicsByRef(_stateFeatRef);

                    // create status controls for the barrier state feature
                    StatusControl sc = new StatusControl(EControlType.Button);
                    // Close sends 0 and is marked as the Off control, so HomeSeer's generic off
                    // actions close the barrier.
                    sc.Label = "Close";
                    sc.TargetValue = VALUE_CLOSED;
                    sc.ControlUse  = EControlUse.Off;
                    _hs.AddStatusControlToFeature(_stateFeatRef, sc);
                    sc = new StatusControl(EControlType.Button);
                    sc.Label = "Open";
                    // GetCommandValue turns any value above 0 into open anyway.
                    sc.TargetValue = VALUE_OPEN;
                    // Marked as the On control, so HomeSeer's generic on actions open the barrier.
                    sc.ControlUse  = EControlUse.On;
                    _hs.AddStatusControlToFeature(_stateFeatRef, sc);

                    // create status graphics for different values
                    StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/Garage-Closed.png", VALUE_CLOSED, "Closed");
                    // One graphic for each of the five state values, so every reported
                    // currentState has an image and label.
                    _hs.AddStatusGraphicToFeature(_stateFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/Garage-Open.png", VALUE_OPEN, "Open");
                    _hs.AddStatusGraphicToFeature(_stateFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/Garage-Closing.png", VALUE_CLOSING, "Closing");
                    _hs.AddStatusGraphicToFeature(_stateFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/Garage-Opening.png", VALUE_OPENING, "Opening");
                    _hs.AddStatusGraphicToFeature(_stateFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/Garage-Stopped.png", VALUE_STOPPED, "Stopped");
                    _hs.AddStatusGraphicToFeature(_stateFeatRef, sg);

                    // use fancy button display
                    _hs.UpdatePropertyByRef(_stateFeatRef, EProperty.Interface, EFeatureDisplayType.Graphical);

                    // set plugin def extra data so device can be re-created after reset
                    const int devType    = 0;
                    // devType and devSubType are shared by all four features of this mapping.
                    const int devSubType = 0;
                    Util.Utils.SetDeviceType(_stateFeatRef, EApiType.Niobe_Z_Wave_Device, devType, devSubType, "", CommandClassName);

                    // The version stamped here is what the check above compares against on later
                    // runs.
                    Util.Utils.SetDeviceVersion(_stateFeatRef, (Assembly.GetEntryAssembly().GetName().Version));

                    // handle position feature
                    if (_positionFeatRef > 0)
                    {
                        _hs.ClearStatusControlsByRef(_positionFeatRef);
                        _hs.ClearStatusGraphicsByRef(_positionFeatRef);
                        // Position graphics cover 0, the range 1 to 99, and 100; for example a
                        // position of 42 shows the partial image labelled "42%".
                        sg = new StatusGraphic("images/HomeSeer/status/Garage-Closed.png", 0, "0%");
                        _hs.AddStatusGraphicToFeature(_positionFeatRef, sg);
                        // Range graphic from 1 to 99, shown as a whole number with a percent sign.
                        sg = new StatusGraphic("images/HomeSeer/status/Garage-Partial.png", 1, 99);
                        sg.TargetRange.DecimalPlaces = 0;
                        sg.TargetRange.Suffix        = "%";
                        _hs.AddStatusGraphicToFeature(_positionFeatRef, sg);
                        sg = new StatusGraphic("images/HomeSeer/status/Garage-Open.png", 100, "100%");
                        _hs.AddStatusGraphicToFeature(_positionFeatRef, sg);

                        // set plugin def extra data so device can be re-created after reset
                        Util.Utils.SetDeviceType(_positionFeatRef, EApiType.Niobe_Z_Wave_Device, devType, devSubType, "", CommandClassName);
                        // Stamping the position feature stops its missing version from forcing
                        // another rebuild next time.
                        Util.Utils.SetDeviceVersion(_positionFeatRef, (Assembly.GetEntryAssembly().GetName().Version));
                    }


                    // handle audible signal featur
                    if (_audibleSignalFeatRef > 0)
                    {
                        // Both signal features get the same Disable/Enable buttons at 0 and 255,
                        // with no ControlUse, so generic on/off actions do not pick them.
                        _hs.ClearStatusControlsByRef(_audibleSignalFeatRef);
                        _hs.ClearStatusGraphicsByRef(_audibleSignalFeatRef);
                        sc = new StatusControl(EControlType.Button);
                        sc.Label = "Disable";
                        sc.TargetValue = VALUE_SIGNAL_DISABLED;
                        _hs.AddStatusControlToFeature(_audibleSignalFeatRef, sc);
                        sc = new StatusControl(EControlType.Button);
                        sc.Label = "Enable";
                        sc.TargetValue = VALUE_SIGNAL_ENABLED;
                        _hs.AddStatusControlToFeature(_audibleSignalFeatRef, sc);
                        sg = new StatusGraphic("images/HomeSeer/status/off.gif", VALUE_SIGNAL_DISABLED, "Disabled");
                        _hs.AddStatusGraphicToFeature(_audibleSignalFeatRef, sg);
                        sg = new StatusGraphic("images/HomeSeer/status/on.gif", VALUE_SIGNAL_ENABLED, "Enabled");
                        _hs.AddStatusGraphicToFeature(_audibleSignalFeatRef, sg);

                        // set plugin def extra data so device can be re-created after reset
                        Util.Utils.SetDeviceType(_audibleSignalFeatRef, EApiType.Niobe_Z_Wave_Device, devType, devSubType, "", CommandClassName);
                        Util.Utils.SetDeviceVersion(_audibleSignalFeatRef, (Assembly.GetEntryAssembly().GetName().Version));
                    }


                    // handle visual signal feature
                    if (_visualSignalFeatRef > 0)
                    {
                        // Same layout as the audible feature; only the ref differs.
                        _hs.ClearStatusControlsByRef(_visualSignalFeatRef);
                        _hs.ClearStatusGraphicsByRef(_visualSignalFeatRef);
                        sc = new StatusControl(EControlType.Button);
                        sc.Label = "Disable";
                        sc.TargetValue = VALUE_SIGNAL_DISABLED;
                        _hs.AddStatusControlToFeature(_visualSignalFeatRef, sc);
                        sc = new StatusControl(EControlType.Button);
                        sc.Label = "Enable";
                        sc.TargetValue = VALUE_SIGNAL_ENABLED;
                        _hs.AddStatusControlToFeature(_visualSignalFeatRef, sc);
                        sg = new StatusGraphic("images/HomeSeer/status/off.gif", VALUE_SIGNAL_DISABLED, "Disabled");
                        _hs.AddStatusGraphicToFeature(_visualSignalFeatRef, sg);
                        sg = new StatusGraphic("images/HomeSeer/status/on.gif", VALUE_SIGNAL_ENABLED, "Enabled");
                        _hs.AddStatusGraphicToFeature(_visualSignalFeatRef, sg);

                        // set plugin def extra data so device can be re-created after reset
                        Util.Utils.SetDeviceType(_visualSignalFeatRef, EApiType.Niobe_Z_Wave_Device, devType, devSubType, "", CommandClassName);
                        Util.Utils.SetDeviceVersion(_visualSignalFeatRef, (Assembly.GetEntryAssembly().GetName().Version));
                    }
                }
            }
            catch (Exception ex)
            {
                // The short message goes to the error log and the full stack trace only to the
                // debug log.
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }       // CreateUpdateHsFeatures()


        /// <summary>
        /// Get all Hs feature refs that are mapped by this feature mapping
        /// </summary>
        /// <returns></returns>
        public override List<int> GetFeatureRefs()
        {
            // Order is state, position, audible, visual; features that were never created are left
            // out, so the list can be shorter than four.
            List<int> result = new List<int>();

            if (_stateFeatRef > 0)    result.Add(_stateFeatRef);
            if (_positionFeatRef > 0) result.Add(_positionFeatRef);
            if (_audibleSignalFeatRef > 0) result.Add(_audibleSignalFeatRef);
            if (_visualSignalFeatRef > 0) result.Add(_visualSignalFeatRef);

            return result;
        }


        /// <summary>
        /// Handles a Z-Wave JS value update
        /// </summary>
        /// <param name="vu"></param>
        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string property = Convert.ToString(vu.property);

            // state value
            if (_stateFeatRef > 0 && property == PROPERTY_CURRENT_STATE)
            {
                // currentState is passed on as a number without mapping, so the state graphics
                // must use the node's own values.
                double value = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_stateFeatRef, value);
            }
            // position value
            else if (_positionFeatRef > 0 && property == PROPERTY_POSITION)
            {
                // Position is passed on unchanged, so it is expected to be a percentage from 0 to
                // 100 for the graphics above to match.
                double value = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_positionFeatRef, value);
            }
            // signaling value
            else if (property == PROPERTY_SIGNALING_STATE)
            {
                // The propertyKey picks the subsystem; a key that matches neither, or a subsystem
                // without a feature, makes the update a no-op.
                int    signalsubsystem = Convert.ToInt32(vu.propertyKey);
                double value           = Convert.ToDouble(vu.NewValue);

                if (signalsubsystem == (int) ESubsystemType.Audible && _audibleSignalFeatRef > 0)
                {
                    _hs.UpdateFeatureValueByRef(_audibleSignalFeatRef, value);
                }
                else if (signalsubsystem == (int) ESubsystemType.Visual && _visualSignalFeatRef > 0)
                {
                    _hs.UpdateFeatureValueByRef(_visualSignalFeatRef, value);
                }
            }
        }       // HandleValueUpdate()


        /// <summary>
        /// Translates a HomeSeer command to a Z-Wave JS command
        /// </summary>
        /// <param name="cc"></param>
        /// <returns></returns>
        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            // The kind of feature being controlled is read from its "property" extra data, which
            // is set when the feature is created.
            string feat = HSPI_ZWavePlus.Util.Utils.GetExtraData(cc.TargetRef, "property");

            // normal value command
            if (feat == PROPERTY_CURRENT_STATE)
            {
                var vid = new ValueID();
                // Commands go to targetState with no propertyKey, while status comes back through
                // currentState.
                vid.property = PROPERTY_TARGET_STATE;
                vid.endpoint = _endpoint.index;
                vid.commandClass = _cc.id;

                // Any positive control value opens and anything else closes: 255 or 1 gives 255,
                // while 0 or a negative value gives 0.
                double value = (cc.ControlValue > 0 ? VALUE_OPEN : VALUE_CLOSED);

                return new Tuple<ValueID, object>(vid, value);
            }
            // signalinig command
            else if (feat == PROPERTY_SIGNALING_STATE)
            {
                // The subsystem key is stored on the feature as text ("1" or "2") and turned back
                // into the number that signalingState expects.
                string signalsubsystem = HSPI_ZWavePlus.Util.Utils.GetExtraData(cc.TargetRef, "property_key");

                var vid = new ValueID();
                vid.property = PROPERTY_SIGNALING_STATE;
                vid.propertyKey = Convert.ToInt32(signalsubsystem);
                vid.endpoint = _endpoint.index;
                vid.commandClass = _cc.id;

                // Same rule as for the state: a positive value enables the signal with 255,
                // anything else disables it with 0.
                double value = cc.ControlValue > 0 ? VALUE_SIGNAL_ENABLED : VALUE_SIGNAL_DISABLED;

                return new Tuple<ValueID, object>(vid, value);
            }

            
            // Features with no controls, such as position, or refs of another mapping give no
            // command.
            return null;
        }       // GetCommandValue()


        /// <summary>
        /// The state ref is checked first, then position, then the signal refs; a ref matching none
        /// of them gives null.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if (featRef == _stateFeatRef)
            {
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_CURRENT_STATE
                };
            }
            else if (featRef == _positionFeatRef)
            {
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_POSITION
                };
            }
            else if (featRef == _audibleSignalFeatRef || featRef == _visualSignalFeatRef)
            {
                // The subsystem key is taken from whichever signal ref matched, so the poll reads
                // the right signalingState entry.
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_SIGNALING_STATE,
                    propertyKey = (featRef == _audibleSignalFeatRef ? (int) ESubsystemType.Audible : (int) ESubsystemType.Visual)
                };
            }

            return null;
        }
    }
}
