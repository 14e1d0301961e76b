/*
 * Window covering parameter IDs stored as int and paired, so each even value is a NoPos variant
 * and the next odd value is the same parameter with position.
 */
using System;

namespace HSPI_ZWavePlus.ZWave
{
    [Serializable]
    public enum EWindowCoveringParameter
        : int
    {
        /// <summary>
        /// The low bit splits each pair: OutboundLeftNoPos 0x0 and OutboundLeft 0x1 differ only
        /// there, so id | 1 gives the positioned member and id &amp; ~1 the NoPos one, e.g. 0x9
        /// &amp; ~1 is 0x8, InboundLeftRightNoPos.
        /// </summary>
        OutboundLeftNoPos               = 0x0,
        OutboundLeft                    = 0x1,
        OutboundRightNoPos              = 0x2,
        OutboundRight                   = 0x3,
        InboundLeftNoPos                = 0x4,
        InboundLeft                     = 0x5,
        InboundRightNoPos               = 0x6,
        InboundRight                    = 0x7,
        InboundLeftRightNoPos           = 0x8,
        InboundLeftRight                = 0x9,
        VerticalSlatsAngleNoPos         = 0xA,
        VerticalSlatsAngle              = 0xB,
        OutboundBottomNoPos             = 0xC,
        OutboundBottom                  = 0xD,
        OutboundTopNoPos                = 0xE,
        OutboundTop                     = 0xF,
        InboundBottomNoPos              = 0x10,
        InboundBottom                   = 0x11,
        InboundTopNoPos                 = 0x12,
        InboundTop                      = 0x13,
        InboundTopBottomNoPos           = 0x14,
        InboundTopBottom                = 0x15,
        HorizontalSlatsAngleNoPos       = 0x16,
        /// <summary>
        /// Highest value; twelve pairs run from 0x0 to 0x17 without gaps.
        /// </summary>
        HorizontalSlatsAngle            = 0x17,
    }
}
