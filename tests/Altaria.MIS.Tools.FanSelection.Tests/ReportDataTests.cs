using System.Drawing;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    public class ReportDataTests
    {
        [Fact]
        public void FanCurvePointsParsesPairsAndSkipsMalformedItems()
        {
            var points = new FanCurvePoints("1.234,5|2,6|7|x,8").Get();

            Assert.Equal(new[] { new PointF(1.23f, 5), new PointF(2, 6), new PointF(0, 8) }, points);
            Assert.Empty(new FanCurvePoints(null).Get());
        }

        [Fact]
        public void UnitListPutsEachTagOnItsOwnLine()
        {
            Assert.Equal("AHU-1\nAHU-2", new UnitHeaderData { AllUnitTag = "AHU-1,AHU-2" }.UnitList);
            Assert.Null(new UnitHeaderData().UnitList);
        }
    }
}
