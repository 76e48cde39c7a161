// Stand-in for Microsoft Word, a host program these machines lack: only the members of Word's
// object model that the two converters call, with Word's names and enum values. LibreOffice
// (soffice --headless --convert-to) does the document work on a working copy of the file.
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Microsoft.Office.Core
{
    public enum MsoAutomationSecurity { msoAutomationSecurityForceDisable = 3 }
}

namespace Microsoft.Office.Interop.Word
{
    public enum WdViewType { wdNormalView = 1 }
    public enum WdExportFormat { wdExportFormatPDF = 17 }
    public enum WdExportOptimizeFor { wdExportOptimizeForOnScreen = 1 }
    public enum WdExportRange { wdExportFromTo = 3 }
    public enum WdExportItem { wdExportDocumentContent = 0 }
    public enum WdExportCreateBookmarks { wdExportCreateNoBookmarks = 0 }
    public enum WdInformation { wdNumberOfPagesInDocument = 4 }

    public class Application
    {
        public Microsoft.Office.Core.MsoAutomationSecurity AutomationSecurity { get; set; }
        public string ActivePrinter { get; set; }
        public Template NormalTemplate { get; } = new Template();
        public Documents Documents { get; } = new Documents();

        // No Word process runs, so there is nothing to end.
        public void Quit(object SaveChanges = null) { }
    }

    public class Template
    {
        public bool Saved { get; set; }
    }

    public class Documents
    {
        /// <summary>
        /// ReadOnly and AddToRecentFiles are ignored here. Word honours both and opens the file
        /// itself rather than a copy.
        /// </summary>
        public Document Open(string FileName, bool ReadOnly = false, bool AddToRecentFiles = true) => new Document(FileName);
    }

    public class Window
    {
        internal Window(Document document) { Document = document; }
        public Document Document { get; }
        public bool Visible { get; set; } = true;
        public View View { get; } = new View();
        public Pane ActivePane => new Pane(Document);
        public void Close(object SaveChanges = null) => Document.Close(SaveChanges);
    }

    public class View
    {
        public WdViewType Type { get; set; }
    }

    public class Pane
    {
        internal Pane(Document document) { Pages = new Pages(document); }
        public Pages Pages { get; }
    }

    public class Pages
    {
        readonly Document document;
        internal Pages(Document document) { this.document = document; }
        public int Count => document.PageCount();
    }

    public class Range
    {
        internal Range(Document document) { Information = new Information(document); }
        public Information Information { get; }
    }

    public class Information
    {
        readonly Document document;
        internal Information(Document document) { this.document = document; }
        /// <summary>
        /// The Type argument is ignored and the page count comes back for any value, whereas Word
        /// returns different information for each WdInformation member.
        /// </summary>
        public int this[WdInformation Type] => document.PageCount();
    }

    public class Document
    {
        readonly string folder = Path.Combine(Path.GetTempPath(), "word-" + Guid.NewGuid().ToString("N"));
        readonly string path;
        string pdf;
        int conversions;

        // Works on a copy in a folder of its own, so the source stays untouched.
        internal Document(string fileName)
        {
            byte[] source = File.ReadAllBytes(fileName);
            Directory.CreateDirectory(folder);
            path = Path.Combine(folder, "document" + Path.GetExtension(fileName));
            File.WriteAllBytes(path, source);
            ActiveWindow = new Window(this);
        }

        public Window ActiveWindow { get; }
        public Range Content => new Range(this);

        internal int PageCount() => Regex.Matches(File.ReadAllText(Pdf(), Encoding.GetEncoding("ISO-8859-1")), @"/Type\s*/Page\b").Count;

        string Pdf() => pdf ?? (pdf = ConvertTo("pdf", "writer_pdf_Export"));

        // Each conversion writes to a folder of its own and uses the document's own LibreOffice profile.
        string ConvertTo(string extension, string filter)
        {
            string output = Path.Combine(folder, "out" + ++conversions);
            string profile = new Uri(Path.Combine(folder, "profile")).AbsoluteUri;
            var start = new ProcessStartInfo("soffice", $"-env:UserInstallation={profile} --headless --convert-to \"{extension}:{filter.Replace("\"", "\\\"")}\" --outdir \"{output}\" \"{path}\"")
            { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process soffice = Process.Start(start))
            {
                soffice.StandardOutput.ReadToEnd();
                soffice.WaitForExit();
            }
            string result = Path.Combine(output, "document." + extension);
            if (!File.Exists(result)) throw new COMException("LibreOffice wrote no " + extension + " file for " + path);
            return result;
        }

        // Deleted text (w:del) goes, inserted text (w:ins) stays as ordinary text.
        public void AcceptAllRevisions()
        {
            // Other files are left as they are, and only deletions and insertions in
            // word/document.xml are handled. Word accepts every kind of revision in every part of
            // the document, whatever its format.
            if (!path.EndsWith(".docx", StringComparison.OrdinalIgnoreCase)) return;
            XNamespace w = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
            using (ZipArchive zip = ZipFile.Open(path, ZipArchiveMode.Update))
            using (Stream stream = zip.GetEntry("word/document.xml").Open())
            {
                XDocument xml = XDocument.Load(stream);
                xml.Descendants(w + "del").Remove();
                XElement inserted;
                while ((inserted = xml.Descendants(w + "ins").FirstOrDefault()) != null) inserted.ReplaceWith(inserted.Nodes());
                stream.Position = 0;
                stream.SetLength(0);
                xml.Save(stream);
            }
            pdf = null;
        }

        public void SaveAs(object FileName, object FileFormat) => SaveAs2(FileName, FileFormat);

        // 17 writes a PDF, 16 (Word's default format) a .docx.
        public void SaveAs2(object FileName, object FileFormat)
        {
            int format = System.Convert.ToInt32(FileFormat);
            // Word accepts many FileFormat values, but this stub handles only 17 and 16 and throws
            // for the rest.
            string file = format == 17 ? Pdf() : format == 16 ? ConvertTo("docx", "MS Word 2007 XML") : throw new NotSupportedException("FileFormat " + format);
            File.Copy(file, (string)FileName, true);
        }

        /// <summary>
        /// ExportFormat and the options after Range are ignored and a PDF is always written, unlike
        /// Word, which honours them.
        /// </summary>
        public void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport = false,
            WdExportOptimizeFor OptimizeFor = 0, WdExportRange Range = 0, int From = 1, int To = 1,
            WdExportItem Item = 0, bool IncludeDocProps = false, bool KeepIRM = true,
            WdExportCreateBookmarks CreateBookmarks = 0, bool DocStructureTags = true,
            bool BitmapMissingFonts = true, bool UseISO19005_1 = false)
        {
            string file = Range == WdExportRange.wdExportFromTo
                ? ConvertTo("pdf", "writer_pdf_Export:{\"PageRange\":{\"type\":\"string\",\"value\":\"" + From + "-" + To + "\"}}")
                : Pdf();
            File.Copy(file, OutputFileName, true);
        }

        // Printing to a file writes the PDF of the whole document.
        public void PrintOut(bool Background = true, string OutputFileName = "", bool PrintToFile = false) => File.Copy(Pdf(), OutputFileName, true);

        public void Close(object SaveChanges = null)
        {
            // SaveChanges is ignored and the source file is never written, whereas Word saves the
            // document when asked to.
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
        }
    }
}
