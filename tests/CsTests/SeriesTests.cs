/*
 * Checks Series.List membership: three given strings must be present, one must be absent, and the
 * list must hold exactly 15 entries.
 */
using SeriNo;
using Xunit;

namespace CsTests
{
    public class SeriesTests : TestBase
    {
        [Fact]
        public void PlaceholderSerialsAreListedAndRealOnesAreNot()
        {
            Assert.Contains("BFEBFBFF000306A9", Series.List);
            Assert.Contains("_ffff_", Series.List);
            Assert.Contains("_FFFF_", Series.List);
            Assert.DoesNotContain("BFEBFBFF000906EA", Series.List);
            Assert.Equal(15, Series.List.Count);
        }
    }
}
