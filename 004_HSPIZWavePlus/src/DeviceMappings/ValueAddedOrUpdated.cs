/*
 * Turns either a value-added or a value-updated event into one ValueID that also carries the new
 * value, so feature mappings handle both kinds the same way. Only the updated form fills
 * PrevValue; an added event leaves it null.
 */
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class ValueAddedOrUpdated : ValueID
    {
        public ValueAddedOrUpdated() { }

        public ValueAddedOrUpdated(ValueAddedArgs va)
        {
            this.commandClass = va.commandClass;
            this.endpoint = va.endpoint;
            this.property = va.property;
            this.propertyKey = va.propertyKey;
            this.commandClassName = va.commandClassName;
            this.propertyName = va.propertyName;
            this.propertyKeyName = va.propertyKeyName;
            this.NewValue = va.newValue;
        }

        public ValueAddedOrUpdated(ValueUpdatedArgs vu)
        {
            this.commandClass = vu.commandClass;
            this.endpoint = vu.endpoint;
            this.property = vu.property;
            this.propertyKey = vu.propertyKey;
            this.commandClassName = vu.commandClassName;
            this.propertyName = vu.propertyName;
            this.propertyKeyName = vu.propertyKeyName;
            this.NewValue = vu.newValue;
            this.PrevValue = vu.prevValue;
        }

        /// <summary>
        /// Null for added events and for instances made with the parameterless constructor.
        /// </summary>
        public object PrevValue { get; internal set; }
        public object NewValue { get; internal set; }
    }
}
