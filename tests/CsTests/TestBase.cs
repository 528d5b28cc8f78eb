using System.Globalization;
using System.Threading;

namespace CsTests
{
    /// <summary>
    /// Every test class starts as the calling program does: Turkish culture with "." as decimal and
    /// "," as group separator, on this thread and on every thread started later.
    /// </summary>
    public abstract class TestBase
    {
        protected TestBase()
        {
            var tr = (CultureInfo)new CultureInfo("tr-TR").Clone();
            tr.NumberFormat.NumberDecimalSeparator = ".";
            tr.NumberFormat.NumberGroupSeparator = ",";
            tr.NumberFormat.CurrencyDecimalSeparator = ".";
            tr.NumberFormat.CurrencyGroupSeparator = ",";
            CultureInfo.DefaultThreadCurrentCulture = tr;
            Thread.CurrentThread.CurrentCulture = tr;
        }
    }
}
