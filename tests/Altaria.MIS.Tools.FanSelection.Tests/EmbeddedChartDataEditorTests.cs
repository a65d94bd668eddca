/*
 * Checks that EmbeddedChartDataEditor.UpdateFanCurve writes a selected fan's curves and duty point
 * into the detail template's chart, both in the values cached in the chart XML and in the workbook
 * embedded behind the chart. The curves come from a real selection through
 * EntryViewModelTests.RunAsync, so the test needs the fan data and the template under the test's
 * base directory.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing.Charts;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    public class EmbeddedChartDataEditorTests
    {
        /// <summary>
        /// Reads the NumericPoint values cached in a series, parsing them with the invariant
        /// culture because the XML stores them with a dot as the decimal sign.
        /// </summary>
        private static double[] Cached(OpenXmlElement values) =>
            values.Descendants<NumericPoint>().Select(x => double.Parse(x.NumericValue.Text, CultureInfo.InvariantCulture)).ToArray();

        [Fact]
        public async Task TheDetailTemplateChartGetsTheSelectedFanCurves()
        {
            var row = (await EntryViewModelTests.RunAsync()).Results[0];
            var spec = new FanSpec { CurveA = row.CurveA, CurveB = row.CurveB, CurveC = row.CurveC, CFMPerFan = 10000, OperatingStaticPressure = 2 };
            var path = Path.Combine(AppContext.BaseDirectory, "Templates", "submittal_selection_fan_detail.docx");
            var template = File.ReadAllBytes(path);

            // The editor returns a new stream; the check below shows the template file on disk
            // stays byte for byte the same.
            using var stream = EmbeddedChartDataEditor.UpdateFanCurve(path, spec);

            Assert.Equal(template, File.ReadAllBytes(path));
            using var document = WordprocessingDocument.Open(stream, false);
            var chartPart = document.MainDocumentPart.ChartParts.Single();
            var series = chartPart.ChartSpace.Descendants<ScatterChartSeries>().ToArray();
            // Series order: 0 the duty point, 1 curve A, 2 curve C, and 3 curve B's Y values
            // plotted against curve A's X values.
            Assert.Equal(new[] { 10000d }, Cached(series[0].GetFirstChild<XValues>()));
            Assert.Equal(new[] { 2d }, Cached(series[0].GetFirstChild<YValues>()));
            Assert.Equal(row.CurveA.PointsX, Cached(series[1].GetFirstChild<XValues>()));
            Assert.Equal(row.CurveA.PointsY, Cached(series[1].GetFirstChild<YValues>()));
            Assert.Equal(row.CurveC.PointsX, Cached(series[2].GetFirstChild<XValues>()));
            Assert.Equal(row.CurveC.PointsY, Cached(series[2].GetFirstChild<YValues>()));
            Assert.Equal(row.CurveA.PointsX, Cached(series[3].GetFirstChild<XValues>()));
            Assert.Equal(row.CurveB.PointsY, Cached(series[3].GetFirstChild<YValues>()));
            // The range starts at row 2, below a header row, so with curve C's 23 points it reads
            // Data!$F$2:$F$24.
            Assert.Equal($"Data!$F$2:$F${1 + row.CurveC.Points.Count}", series[2].GetFirstChild<YValues>().Descendants<DocumentFormat.OpenXml.Drawing.Charts.Formula>().Single().Text);

            using var workbook = SpreadsheetDocument.Open(chartPart.EmbeddedPackagePart.GetStream(), false);
            var rows = workbook.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>().ToArray();
            // The embedded sheet is expected to hold 1001 rows.
            Assert.Equal(1001, rows.Length);
            // Cell finds a cell by its A1 reference within its 1-based sheet row; row 2 holds
            // point 0, so point 22 of curve C sits in F24.
            double Cell(int rowIndex, string column) => double.Parse(
                rows[rowIndex - 1].Elements<Cell>().Single(x => x.CellReference == $"{column}{rowIndex}").CellValue.Text, CultureInfo.InvariantCulture);
            Assert.Equal(row.CurveA.Points[0].X, Cell(2, "A"));
            Assert.Equal(row.CurveB.Points[0].Y, Cell(2, "C"));
            Assert.Equal(row.CurveC.Points[22].Y, Cell(24, "F"));
            Assert.Equal(10000, Cell(2, "H"));
            Assert.Equal(2, Cell(2, "I"));
        }
    }
}
