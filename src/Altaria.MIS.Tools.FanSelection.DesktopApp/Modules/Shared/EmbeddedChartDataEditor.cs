/*
 * Builds a Word document from a template whose first paragraph holds a scatter chart, and fills
 * that chart with three fan curves and a single operating point from a FanSpec. The template is
 * copied into a memory stream, and only the copy is edited. ResetChartValues rewrites each series'
 * cached values and range formula. The chart's embedded workbook then gets the same numbers in
 * matching columns, starting at row 2, so the formulas and the sheet agree. The caller gets the
 * edited stream rewound to its start and is responsible for disposing it.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing.Charts;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Altaria.MIS.Tools.FanSelection.Core;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    internal class EmbeddedChartDataEditor
    {
        /// <summary>
        /// Edit the embedded chart.
        /// </summary>
        public static MemoryStream UpdateFanCurve(string templatePath, FanSpec fanSpec)
        {
            // The template is opened read-only and copied into memory, so the file on disk is not
            // changed. The stream is not disposed here because it is returned.
            var updatedFileStream = new MemoryStream();
            using (var fs = File.OpenRead(templatePath))
            {
                fs.CopyTo(updatedFileStream);
            }
            // CopyTo leaves the position at the end, so the stream is rewound before the package
            // is opened from it.
            updatedFileStream.Seek(0, SeekOrigin.Begin);
            // The document is opened for editing. Disposing it at the end of this block writes the
            // changes back into the memory stream, which is why the final rewind comes after the
            // block.
            using (var wordDoc = WordprocessingDocument.Open(updatedFileStream, true))
            {
                var chartPart = GetFirstChartPart(wordDoc);
                var chart = chartPart?.ChartSpace.Elements<Chart>().FirstOrDefault();
                if (chart != null)
                {
                    // Every cached point in the chart is cleared first, so any series skipped by
                    // the shape checks below keeps no leftover template values.
                    DeleteSamplePoints(chart);
                    var scatterCharts = chart.PlotArea.Descendants<ScatterChart>().ToArray();
                    // The template is expected to hold three scatter groups: the operating point,
                    // curves A and C, and curve B. With any other layout, the series stay cleared
                    // and are not refilled.
                    if (scatterCharts.Length == 3)
                    {
                        var firstChartSeries = scatterCharts[0].Descendants<ScatterChartSeries>().ToArray();
                        var secondChartSeries = scatterCharts[1].Descendants<ScatterChartSeries>().ToArray();
                        var thirdChartSeries = scatterCharts[2].Descendants<ScatterChartSeries>().ToArray();

                        if (firstChartSeries.Length == 1)
                        {
                            var item = firstChartSeries[0];
                            ResetChartValues<YValues>(item, new double[] { fanSpec.OperatingStaticPressure }, "I");
                            ResetChartValues<XValues>(item, new double[] { fanSpec.CFMPerFan }, "H");
                        }

                        if (secondChartSeries.Length == 2)
                        {
                            var item = secondChartSeries[0];
                            ResetChartValues<YValues>(item, fanSpec.CurveA.PointsY, "B");
                            ResetChartValues<XValues>(item, fanSpec.CurveA.PointsX, "A");

                            item = secondChartSeries[1];
                            ResetChartValues<YValues>(item, fanSpec.CurveC.PointsY, "F");
                            ResetChartValues<XValues>(item, fanSpec.CurveC.PointsX, "E");
                        }

                        if (thirdChartSeries.Length == 1)
                        {
                            var item = thirdChartSeries[0];
                            ResetChartValues<YValues>(item, fanSpec.CurveB.PointsY, "C");
                            // The sheet has no X column for curve B, so its series takes curve A's
                            // X values and column A.
                            ResetChartValues<XValues>(item, fanSpec.CurveA.PointsX, "A");
                        }
                    }

                    // The chart's external data links it to an embedded workbook, whose rows are
                    // rebuilt here to match the cached values set above.
                    var externalData = chartPart?.ChartSpace.Descendants<ExternalData>().FirstOrDefault();
                    if (externalData != null)
                    {
                        // Disposing the spreadsheet writes the new rows back into the embedded
                        // part's stream.
                        using (var spreadsheetDocument = SpreadsheetDocument.Open(GetEmbeddedPackagePart(chartPart, externalData.Id).GetStream(), true))
                        {
                            var sheetData = GetFirstSheetData(spreadsheetDocument);
                            if (sheetData != null)
                            {
                                // Row 1 keeps the template's header; every data row is removed and
                                // rebuilt.
                                DeleteSampleRows(sheetData);
                                // Rows 2 to 1001 are always written, and a row gets no cells once
                                // every curve has run out. Points beyond the first 1000 of a curve
                                // are not written to the sheet.
                                for (var i = 0; i < 1000; i++)
                                {
                                    // i = 0 maps to row 2, which is the first row of every range
                                    // formula set by ResetChartValues.
                                    var rowIndex = (uint)(i + 2);
                                    var newRow = new Row { RowIndex = rowIndex };
                                    // Column "A" and "B"
                                    if (i < fanSpec.CurveA.Points.Count)
                                    {
                                        var point = fanSpec.CurveA.Points[i];
                                        AppendNumericCell(newRow, rowIndex, "A", point.X);
                                        AppendNumericCell(newRow, rowIndex, "B", point.Y);
                                    }
                                    // Column "C"
                                    if (i < fanSpec.CurveB.Points.Count)
                                    {
                                        var point = fanSpec.CurveB.Points[i];
                                        AppendNumericCell(newRow, rowIndex, "C", point.Y);
                                    }
                                    // Column "E" and "F"
                                    if (i < fanSpec.CurveC.Points.Count)
                                    {
                                        var point = fanSpec.CurveC.Points[i];
                                        AppendNumericCell(newRow, rowIndex, "E", point.X);
                                        AppendNumericCell(newRow, rowIndex, "F", point.Y);
                                    }
                                    // Column "H", "I"
                                    if (i == 0)
                                    {
                                        AppendNumericCell(newRow, rowIndex, "H", fanSpec.CFMPerFan);
                                        AppendNumericCell(newRow, rowIndex, "I", fanSpec.OperatingStaticPressure);
                                    }
                                    sheetData.Append(newRow);
                                }
                            }
                        }
                    }
                }
            }
            updatedFileStream.Seek(0, SeekOrigin.Begin);
            return updatedFileStream;
        }

        /// <summary>
        /// Builds a number cell addressed by column and row. For example, column "B", row 3 and
        /// value 1.5 give reference B3 holding "1.5"; the invariant culture keeps a period as the
        /// decimal separator.
        /// </summary>
        private static void AppendNumericCell(Row row, uint index, string columnLetter, double value)
        {
            var cell = new Cell
            {
                CellReference = $"{columnLetter}{index}",
                CellValue = new CellValue(value.ToString(CultureInfo.InvariantCulture)),
                DataType = CellValues.Number
            };
            row.Append(cell);
        }

        /// <summary>
        /// Removes the cached values and point counts from every series in the chart, not only from
        /// those that are refilled later.
        /// </summary>
        private static void DeleteSamplePoints(Chart chart)
        {
            var numericPoints = chart.Descendants<NumericPoint>().ToArray();
            var pointCounts = chart.Descendants<PointCount>().ToArray();
            foreach (var item in numericPoints)
            {
                item.Remove();
            }
            foreach (var item in pointCounts)
            {
                item.Remove();
            }
        }

        private static void DeleteSampleRows(SheetData sheetData)
        {
            // Rows are collected into an array before removal, because removing them while walking
            // Descendants would change the sequence being enumerated.
            var rows = sheetData
                .Descendants<Row>()
                .Where(x => x.RowIndex > 1).ToArray();
            foreach (var row in rows)
            {
                row.Remove();
            }
        }

        /// <summary>
        /// Reset the cached values and the data reference of the chart series.
        /// </summary>
        private static void ResetChartValues<T>(OpenXmlElement chartSeries, IEnumerable<double> points, string columnLetter) where T : OpenXmlElement
        {
            // Null points are treated as an empty series, which gives a point count of 0.
            var values = points?.ToArray() ?? Array.Empty<double>();
            // T selects either the XValues or the YValues element, so one method serves both axes
            // of a series.
            foreach (var numberReferencesList in chartSeries.Descendants<T>()
                         .Select(x => x.Descendants<NumberReference>()))
            {
                foreach (var numberReference in numberReferencesList)
                {
                    foreach (var numberingCache in numberReference.Descendants<NumberingCache>())
                    {
                        numberingCache.RemoveAllChildren<NumericPoint>();
                        numberingCache.RemoveAllChildren<PointCount>();
                        var pointsCount = (uint)values.Length;
                        // For example, column "B" with 3 values gives Data!$B$2:$B$4, since the
                        // first value sits on row 2 below the header.
                        var referenceLocation = $"Data!${columnLetter}${2}:${columnLetter}${1 + pointsCount}";
                        numberReference.Formula.Text = referenceLocation;
                        // The point count is appended before the points, and each point carries
                        // its zero-based index and its value in invariant-culture text.
                        var xpointCount = new PointCount { Val = pointsCount };
                        numberingCache.Append(xpointCount);
                        for (uint pointIndex = 0; pointIndex < pointsCount; pointIndex++)
                        {
                            var value = values[pointIndex];
                            var xpoint = new NumericPoint { Index = pointIndex };
                            var xvalue = new NumericValue { Text = value.ToString(CultureInfo.InvariantCulture) };
                            xpoint.Append(xvalue);
                            numberingCache.Append(xpoint);
                        }
                    }
                }
            }
        }

        private static ChartPart GetFirstChartPart(WordprocessingDocument wordDoc)
        {
            // Fetch the first paragraph
            var firstPara = wordDoc.MainDocumentPart.Document.Body.Elements<Paragraph>().FirstOrDefault();
            if (firstPara != null)
            {
                // Fetch the first drawing
                var element = firstPara.Descendants<DocumentFormat.OpenXml.Wordprocessing.Drawing>().FirstOrDefault();
                var chartRef = element?.Descendants<ChartReference>().FirstOrDefault();
                if (chartRef != null)
                {
                    // The chart reference's relationship id is resolved among the main part's
                    // child parts to find the chart part.
                    return wordDoc.MainDocumentPart.Parts.FirstOrDefault(pt => pt.RelationshipId == chartRef.Id)
                        .OpenXmlPart as ChartPart;
                }
                    
            }
            return null;
        }

        private static SheetData GetFirstSheetData(SpreadsheetDocument ssDoc)
        {
            var workbookPart = ssDoc.WorkbookPart;
            // The first sheet listed in the workbook is used, and its relationship id is followed
            // to the worksheet part. Null is returned if there is no sheet or if the part is not a
            // worksheet.
            var sheet = workbookPart.Workbook.Sheets.FirstOrDefault() as Sheet;
            if (sheet != null)
            {
                var sheetId = sheet.Id.Value;
                var worksheetPart = workbookPart.Parts.FirstOrDefault(pt => pt.RelationshipId == sheetId).OpenXmlPart as WorksheetPart;
                if (worksheetPart != null)
                {
                    return worksheetPart.Worksheet.Elements<SheetData>().FirstOrDefault();
                }
            }
            return null;
        }

        private static EmbeddedPackagePart GetEmbeddedPackagePart(ChartPart chartPart, string externalDataId)
        {
            // Resolves the chart's external data relationship id to the embedded workbook package
            // part.
            return chartPart.Parts
                .FirstOrDefault(x => x.RelationshipId == externalDataId).OpenXmlPart as EmbeddedPackagePart;
        }
    }
}
