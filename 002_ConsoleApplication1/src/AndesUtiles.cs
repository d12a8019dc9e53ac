using System;

namespace AndesElectronica
{
    /// <summary>
    /// Helpers shared by the decoders of the printer's binary blocks.
    /// </summary>
    static class AndesUtiles
    {
        /// <summary>
        /// Unpacks a date-time: bits 31-25 year since 1980, 24-21 month, 20-16 day, 15-11 hour,
        /// 10-5 minute, 4-0 seconds halved. 0 means no date and gives DateTime.MinValue.
        /// </summary>
        public static DateTime TacoFechaConvert(UInt32 fecha)
        {
            if (fecha == 0)
                return DateTime.MinValue;

            return new DateTime((int)(fecha >> 25) + 1980,
                                (int)(fecha >> 21) & 0x0F,
                                (int)(fecha >> 16) & 0x1F,
                                (int)(fecha >> 11) & 0x1F,
                                (int)(fecha >> 5) & 0x3F,
                                (int)(fecha & 0x1F) * 2);
        }
    }
}
