/*
 * Holds a fixed set of string values in one static list that any code can read or change through
 * Series.List.
 */
using System.Collections.Generic;

namespace SeriNo
{
    public class Series
    {
        /// <summary>
        /// Static and writable, so runtime changes reach every reader; "_ffff_" and "_FFFF_" count
        /// as distinct under default string equality.
        /// </summary>
        public static List<string> List = new List<string>() {
            "raid",
            "_ffff_",
            "_0000_",
            "0000000000",
            "532108014",
            "078BFBFF00000F61",
            "BFEBFBFF000306A9",
            "BFEBFBFF0002065500000000",
            "BFEBFBFF000806C1Optane_0000",
            "BFEBFBFF000A067140006d008086",
            "BFEBFBFF000706A808102221Q0228",
            "BFEBFBFF000306D4S2XVNY1K692108",
            "_FFFF_",
            "0F8BFBFF000406F1",
            "178BFBFF00A00F11"
        };
    }
}
