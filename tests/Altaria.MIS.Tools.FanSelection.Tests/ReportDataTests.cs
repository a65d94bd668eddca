/*
 * Covers the report data types: how FanCurvePoints parses a pipe-separated list of x,y pairs, a
 * DataContractSerializer round trip of FanSelectionData and UnitHeaderData, and how UnitHeaderData
 * builds UnitList. RoundTrip is shared with FanEnergyIndexTests.
 */
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Runtime.Serialization;
using Altaria.MIS.Tools.FanSelection.Core;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    public class ReportDataTests
    {
        [Fact]
        public void FanCurvePointsParsesPairsAndSkipsMalformedItems()
        {
            // Items split on '|' and x from y on ','; "7" has no comma and is dropped, "x,8" keeps
            // y 8 with x read as 0, and x 1.234 is expected back as 1.23.
            var points = new FanCurvePoints("1.234,5|2,6|7|x,8").Get();

            Assert.Equal(new[] { new PointF(1.23f, 5), new PointF(2, 6), new PointF(0, 8) }, points);
            // A null string gives an empty list rather than an exception.
            Assert.Empty(new FanCurvePoints(null).Get());

            var culture = CultureInfo.CurrentCulture;
            // Under de-DE, where a comma is the decimal sign, the same string must give the same
            // points, so parsing cannot follow the current culture; the old culture is restored in
            // finally.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.Equal(points, new FanCurvePoints("1.234,5|2,6|7|x,8").Get());
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void TheReportDataGoesThroughTheDataContractSerializerAndBack()
        {
            var data = new FanSelectionData { HasAMCAMark = true };
            data.DesignSpec.FanSize = "300";
            data.DesignSpec.CurveA.Points.Add(new FanCurvePoint(10000, 2));
            var header = new UnitHeaderData { AllUnitTag = "AHU-1,AHU-2", JobNumber = "P-100" };

            var readData = RoundTrip(data);
            var readHeader = RoundTrip(header);

            Assert.True(readData.HasAMCAMark);
            // IncludeFEINote was never set and must come back false.
            Assert.False(readData.IncludeFEINote);
            Assert.Equal("300", readData.DesignSpec.FanSize);
            Assert.Equal(2, Assert.Single(readData.DesignSpec.CurveA.Points).Y);
            // The comma list in AllUnitTag reads back as UnitList with one tag a line.
            Assert.Equal("AHU-1\nAHU-2", readHeader.UnitList);
            Assert.Equal("P-100", readHeader.JobNumber);
        }

        internal static T RoundTrip<T>(T value)
        {
            var serializer = new DataContractSerializer(typeof(T));
            using var stream = new MemoryStream();
            serializer.WriteObject(stream, value);
            // Rewind so ReadObject starts at the beginning of what WriteObject wrote.
            stream.Position = 0;
            return (T)serializer.ReadObject(stream);
        }

        [Fact]
        public void UnitListPutsEachTagOnItsOwnLine()
        {
            Assert.Equal("AHU-1\nAHU-2", new UnitHeaderData { AllUnitTag = "AHU-1,AHU-2" }.UnitList);
            // With no AllUnitTag, UnitList is null rather than an empty string.
            Assert.Null(new UnitHeaderData().UnitList);
        }
    }
}
