/*
 * Builds Word documents from templates for report generators. Each template is loaded from the
 * Templates folder under the application base directory and filled from a data object by the
 * Aspose reporting engine. It can also be set so its first section starts without a page break. A
 * caller fills several templates, appends their sections in call order to one host document, and
 * saves that document itself. The static constructor applies the license once per closed generic
 * type, before any helper runs.
 */
using Aspose.Words;
using Aspose.Words.Reporting;
using Aspose.Words.Tables;

using System;
using System.IO;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    public abstract class ReportGenerator<TData>
    {
        protected const string TemplatesDirectoryName = @"Templates";

        protected const string WordExtension = @"docx";
        protected const string PDFExtension = @"pdf";

        public static class SharedTemplateNames
        {
            public const string FanTemplate = @"fan_template";
            public const string SelectionFanReport = @"submittal_selection_fan_report";
            public const string SelectionFanDetail = @"submittal_selection_fan_detail";
            public const string SelectionFanTables = @"submittal_selection_fan_tables";
            public const string SelectionFanNotes = @"submittal_selection_fan_notes";
        }

        static ReportGenerator( )
        {
            var license = new License( );
            license.SetLicense( @"Aspose.Words.lic" );
        }

        // Get the full path to the specified template, given extension
        protected static string GetTemplatePath(string templateName, string templateExtension)
        {
            // For example, "fan_template" with "docx" gives Templates/fan_template.docx under
            // AppContext.BaseDirectory, so the current directory has no effect.
            return Path.Combine(AppContext.BaseDirectory, TemplatesDirectoryName, $"{templateName}.{templateExtension}");
        }

        protected static string GetWordTemplatePath(string templateName) => GetTemplatePath(templateName, WordExtension);

        protected static Document GetWordTemplate(string templateName) => new Document(GetWordTemplatePath(templateName));

        protected static Document ImportDocument(string templateName, object data, bool sectionContinuous)
        {
            var template = GetWordTemplate(templateName);
            ImportDocument(template, data, sectionContinuous);

            return template;
        }

        protected static Document ImportDocument(System.IO.Stream templateStream, object data, bool sectionContinuous)
        {
            var template = new Document(templateStream);
            ImportDocument(template, data, sectionContinuous);

            return template;
        }

        protected static void ImportDocument(Document template, object data, bool sectionContinuous)
        {
            ReportingEngine reportEngine = new ReportingEngine( );
            // Members that the template names but the data lacks do not stop the build, so one
            // template can be filled from a FanSpec or from a whole FanSelectionData.
            reportEngine.Options = ReportBuildOptions.AllowMissingMembers;
            reportEngine.BuildReport(template, data);

            if( sectionContinuous )
            {
                template.FirstSection.PageSetup.SectionStart = SectionStart.Continuous;
            }
        }

        protected static void ImportDocumentNodes(Document doc, Document template)
        {
            // Enumerating a Document yields its sections, so each template's sections land after
            // the host's existing ones.
            foreach( Node templateNode in template )
            {
                Node newNode = doc.ImportNode(templateNode, true, ImportFormatMode.KeepSourceFormatting);
                doc.AppendChild(newNode);
            }
        }

        protected static void KeepOrRemoveTable(Document document, bool keep, int tableNumber)
        {
            if( keep )
                return;

            var tableCount = document.FirstSection.Body.Tables.Count;

            // tableNumber is 1-based within the first section's body; 0, or 3 when there are two
            // tables, leaves the document unchanged.
            if( tableNumber > 0 && tableNumber <= tableCount )
            {
                var index = tableNumber - 1;

                var table = document.FirstSection.Body.Tables[index];
                if( table == null )
                    return;

                table.Remove( );
            }
        }
    }
}
