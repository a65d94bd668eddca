using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Report
{
    /// <summary>
    /// Singleton that builds the combined fan submittal and saves it to the given file.
    /// </summary>
    internal class PdfExportService : ReportGenerator<FanSelectionData>
    {
        private PdfExportService( ){}

        static PdfExportService( )
        {
            Instance = new PdfExportService( );
        }

        public static PdfExportService Instance { get; }

        public void Export(string fileName, UnitHeaderData header, FanSelectionData data)
        {
            // The header document is the base; every later part is appended to it as continuous
            // sections.
            var doc = ImportDocument(SharedTemplateNames.FanTemplate, header, sectionContinuous:true);

            // The chart's embedded data in the detail template is updated from DesignSpec first,
            // and the returned stream is then filled as the detail template.
            // The detail stream is disposed only after all template work in this block ends.
            using( var detailTemplateStream = EmbeddedChartDataEditor.UpdateFanCurve(
                GetWordTemplatePath(SharedTemplateNames.SelectionFanDetail),
                data.DesignSpec ) )
            {
                var detailTemplateDoc =
                    ImportDocument(
                        templateStream: detailTemplateStream
                        , data: data.DesignSpec
                        , sectionContinuous: true );

                var reportTemplateDoc =
                    ImportDocument(
                        templateName: SharedTemplateNames.SelectionFanReport
                        , data: data.DesignSpec
                        , sectionContinuous: true );

                var tablesTemplateDoc =
                    ImportDocument(
                        templateName: SharedTemplateNames.SelectionFanTables
                        , data: data.DesignSpec
                        , sectionContinuous: true );

                var notesTemplateDoc =
                    ImportDocument(
                        templateName: SharedTemplateNames.SelectionFanNotes
                        , data: data// passing the entire class instead of DesignSpec so we can conditionally display the AMCA note
                        , sectionContinuous: true );
                // The notes' first table is kept only when the fan carries the mark; the notes must
                // be built from the full data first so the template can read IncludeFEINote.
                KeepOrRemoveTable(notesTemplateDoc, data.HasAMCAMark, tableNumber: 1);

                // Append order sets page order: report, detail with chart, tables, then notes.
                ImportDocumentNodes(doc, reportTemplateDoc);
                ImportDocumentNodes(doc, detailTemplateDoc);
                ImportDocumentNodes(doc, tablesTemplateDoc);
                ImportDocumentNodes(doc, notesTemplateDoc);
            }

            // Aspose picks the saved format from the file name's extension.
            doc.Save( fileName );
        }
    }
}
