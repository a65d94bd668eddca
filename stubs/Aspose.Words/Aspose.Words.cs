// Stand-in for Aspose.Words, a paid library that is not used here. It holds only the types and
// members that the desktop part's ReportGenerator and PdfExportService call. It is no document
// engine: License.SetLicense always refuses, as the library does without a licence file, so the
// report code stops at its licence check and nothing behind it runs.
using System;
using System.Collections;
using System.IO;

namespace Aspose.Words
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new InvalidOperationException($"Aspose.Words stand-in: the licence '{licenseName}' is refused.");
        }
    }

    public enum SectionStart { Continuous }

    public enum ImportFormatMode { KeepSourceFormatting }

    public class Node
    {
        public void Remove() => throw new NotSupportedException();
    }

    public class Document : Node, IEnumerable
    {
        /// <summary>
        /// Unlike Aspose.Words, which loads a supported document from the file or stream here, both
        /// constructors throw NotSupportedException, as does every other member below apart from
        /// License, the two enums and the plain SectionStart and Options properties.
        /// </summary>
        public Document(string fileName) => throw new NotSupportedException();
        public Document(Stream stream) => throw new NotSupportedException();
        public Section FirstSection => throw new NotSupportedException();
        public Node ImportNode(Node srcNode, bool isImportChildren, ImportFormatMode importFormatMode) => throw new NotSupportedException();
        public Node AppendChild(Node newChild) => throw new NotSupportedException();
        public void Save(string fileName) => throw new NotSupportedException();
        public IEnumerator GetEnumerator() => throw new NotSupportedException();
    }

    public class Section : Node
    {
        public PageSetup PageSetup => throw new NotSupportedException();
        public Body Body => throw new NotSupportedException();
    }

    public class PageSetup
    {
        public SectionStart SectionStart { get; set; }
    }

    public class Body : Node
    {
        public Tables.TableCollection Tables => throw new NotSupportedException();
    }
}

namespace Aspose.Words.Tables
{
    public class TableCollection
    {
        public int Count => throw new NotSupportedException();
        public Table this[int index] => throw new NotSupportedException();
    }

    public class Table : Node
    {
        public RowCollection Rows => throw new NotSupportedException();
    }

    public class RowCollection
    {
        public int Count => throw new NotSupportedException();
        public Row this[int index] => throw new NotSupportedException();
    }

    public class Row : Node
    {
        public int Count => throw new NotSupportedException();
        public CellCollection Cells => throw new NotSupportedException();
    }

    public class CellCollection
    {
        public Cell this[int index] => throw new NotSupportedException();
    }

    public class Cell : Node
    {
    }
}

namespace Aspose.Words.Reporting
{
    [Flags]
    public enum ReportBuildOptions { None = 0, AllowMissingMembers = 1 }

    public class ReportingEngine
    {
        public ReportBuildOptions Options { get; set; }
        /// <summary>
        /// The library fills the template's tags from dataSource and returns whether it did; this
        /// stub throws instead.
        /// </summary>
        public bool BuildReport(Document document, object dataSource) => throw new NotSupportedException();
    }
}
