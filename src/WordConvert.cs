/*
 * Converts a Word document to PDF through Word automation. Main takes the input and output paths,
 * reads flag/value pairs via ParseOptions, opens the document read-only with macros disabled and
 * optionally accepts revisions. It then writes the PDF by printing, by a page-range export or by
 * SaveAs2. On success it prints the page count as JSON after "SUCCESS:", and any exception goes to
 * the shared error serializer. The finally block releases the document before the application.
 */
using System;
using Word = Microsoft.Office.Interop.Word;
using SharedUtils;
using Microsoft.Office.Core;

class WordConvert
{
    /// <summary>
    /// Static so the finally block can reach both COM objects even when an exception is thrown
    /// partway through; null means not yet created or already released.
    /// </summary>
    private static Word.Application wordApplication = null;
    private static Word.Document wordDocument = null;

    static void Main(string[] args)
    {
        try
        {
            // if input is not provided, output an example and exits
            if (args.Length < 2)
            {
                Console.WriteLine("Usage: WordConvert.exe <input path> <output path> [options]");
                Console.WriteLine("Options:");
                Console.WriteLine("  --printout   : Use Microsoft print feature for PDF conversion");
                Console.WriteLine("  --page-from  : 1-based index of the first page to convert");
                Console.WriteLine("  --page-to    : 1-based index of the last page to convert");
                Console.WriteLine("  --accept-all-revisions : Accept all revisions before conversion");
                return;
            }

            string inputPath = args[0];
            string outputPath = args[1];
            ConvertOptions options = ParseOptions(args);

            if (!System.IO.File.Exists(inputPath))
            {
                Console.WriteLine($"The file {inputPath} does not exist");
            }

            wordApplication = new Word.Application();
            // ForceDisable keeps macros in the opened file from running during conversion.
            wordApplication.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityForceDisable;

            wordDocument = null;
            wordDocument = wordApplication.Documents.Open(inputPath, ReadOnly: true, AddToRecentFiles: false);
            wordDocument.ActiveWindow.View.Type = Word.WdViewType.wdNormalView;

            if (options.AcceptAllRevisions)
            {
                wordDocument.AcceptAllRevisions();
            }

            // print out document as pdf
            if (options.PrintOut)
            {
                // The print-to-file call below goes through this printer, which writes the PDF to
                // outputPath.
                wordApplication.ActivePrinter = "Microsoft Print to PDF";
                wordDocument.PrintOut(Background: false, OutputFileName: outputPath, PrintToFile: true);
            }
            // conversion through exporting as a fixed format
            else if (options.PageFrom.HasValue && options.PageTo.HasValue)
            {
                // Used only when both bounds are given, as 1-based page numbers; for example
                // --page-from 2 --page-to 4 exports pages 2 through 4.
                wordDocument.ExportAsFixedFormat(
                    outputPath,
                    Word.WdExportFormat.wdExportFormatPDF,
                    OpenAfterExport: false,
                    OptimizeFor: Word.WdExportOptimizeFor.wdExportOptimizeForOnScreen,
                    Range: Word.WdExportRange.wdExportFromTo,
                    From: options.PageFrom.Value,
                    To: options.PageTo.Value,
                    Item: Word.WdExportItem.wdExportDocumentContent,
                    IncludeDocProps: false,
                    KeepIRM: false,
                    CreateBookmarks: Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks,
                    DocStructureTags: false,
                    BitmapMissingFonts: false,
                    UseISO19005_1: false
                );
            }

            // original conversion method.
            else
            {
                wordDocument.SaveAs2(outputPath, Word.WdExportFormat.wdExportFormatPDF);
            }

            // Counted after conversion, so the count reflects accepted revisions when that option
            // was set.
            int pageCount = wordDocument.Content.Information[Word.WdInformation.wdNumberOfPagesInDocument];
            // Doubled braces are literal braces in the interpolated string, so the output looks
            // like SUCCESS: {"pageCount": 12}.
            Console.WriteLine($"SUCCESS: {{\"pageCount\": {pageCount}}}");
        }
        catch (Exception ex)
        {
            CSharpUtils.WriteSerializedError(ex);
        }
        finally
        {
            if (wordDocument != null)
            {
                CSharpUtils.CleanupWordDocument(wordDocument, "convertWordDocument");
                wordDocument = null;
            }

            if (wordApplication != null)
            {
                // Marking the Normal template as saved keeps Word from asking to save it when the
                // application is shut down.
                wordApplication.NormalTemplate.Saved = true;

                CSharpUtils.CleanupWordApplicationByApp(wordApplication, "convertWordApplication");
                wordApplication = null;
            }
        }
    }

    /// <summary>
    /// Reads arguments from index 2 onward as flag/value pairs, matching flags case-insensitively
    /// and skipping any unknown flag together with its value. A value that bool.Parse or int.Parse
    /// rejects throws, and Main's catch reports it.
    /// </summary>
    static ConvertOptions ParseOptions(string[] args)
    {
        ConvertOptions options = new ConvertOptions();
        for (int i = 2; i < args.Length; i += 2)
        {
            switch (args[i].ToLower())
            {
                case "--printout":
                    options.PrintOut = bool.Parse(args[i + 1]);
                    break;
                case "--page-from":
                    options.PageFrom = int.Parse(args[i + 1]);
                    break;
                case "--page-to":
                    options.PageTo = int.Parse(args[i + 1]);
                    break;
                case "--accept-all-revisions":
                    options.AcceptAllRevisions = bool.Parse(args[i + 1]);
                    break;
            }
        }
        return options;
    }

    /// <summary>
    /// With the defaults, giving no flags selects the SaveAs2 path and leaves revisions unaccepted.
    /// </summary>
    public class ConvertOptions
    {
        public int? PageFrom { get; set; } = null;
        public int? PageTo { get; set; } = null;
        public bool PrintOut { get; set; } = false;
        public bool AcceptAllRevisions { get; set; } = false;
    }
}
