/*
 * Each test runs the converter under mono as its own process, checks the SUCCESS or ERROR line it
 * prints, and inspects the PDF it wrote using the poppler tools pdfinfo and pdftotext.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using Xunit;

// Runs WordConvert.exe as a user does and reads what it prints and writes.
public class WordConvertTests
{
    static readonly string Folder = AppDomain.CurrentDomain.BaseDirectory;
    /// <summary>
    /// xUnit builds a new instance for every test, so each test gets its own random output path.
    /// </summary>
    readonly string pdf = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".pdf");

    static string Output(string program, string arguments)
    {
        // The working directory is the test output folder, so bare names such as WordConvert.exe
        // and three-pages.docx resolve there.
        var start = new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Folder };
        using (Process running = Process.Start(start))
        {
            // Reading all output before WaitForExit keeps the child from blocking on a full pipe.
            string text = running.StandardOutput.ReadToEnd();
            running.WaitForExit();
            return text;
        }
    }

    static string Convert(string arguments) => Output("mono", "WordConvert.exe " + arguments);

    /// <summary>
    /// pdfinfo prints a line like "Pages: 3", and the first number after it is parsed. If that line
    /// is missing, int.Parse throws and the test fails.
    /// </summary>
    static int Pages(string pdf) => int.Parse(Regex.Match(Output("pdfinfo", pdf), @"Pages:\s+(\d+)").Groups[1].Value);

    static string ErrorType(string output)
    {
        // Single requires exactly one ERROR line. Substring(7) drops the seven characters of
        // "ERROR: " so the JSON from WriteSerializedError can be deserialized.
        string line = output.Split('\n').Single(l => l.StartsWith("ERROR: "));
        return new JavaScriptSerializer().Deserialize<Dictionary<string, string>>(line.Substring(7))["type"];
    }

    [Fact]
    public void NoArgumentsPrintTheUsage() => Assert.StartsWith("Usage: WordConvert.exe <input path> <output path>", Convert(""));

    [Fact]
    public void ConvertsTheWholeDocument()
    {
        Assert.Contains("SUCCESS: {\"pageCount\": 3}", Convert("three-pages.docx " + pdf));
        Assert.Equal(3, Pages(pdf));
    }

    [Fact]
    public void PageRangeExportsThosePagesAndCountsTheWholeDocument()
    {
        // Pages 2 to 3 give a two-page file, but the reported pageCount stays 3, the length of the
        // whole document.
        Assert.Contains("SUCCESS: {\"pageCount\": 3}", Convert($"three-pages.docx {pdf} --page-from 2 --page-to 3"));
        Assert.Equal(2, Pages(pdf));
    }

    [Fact]
    public void PrintOutWritesThePdf()
    {
        Assert.Contains("SUCCESS: {\"pageCount\": 3}", Convert($"three-pages.docx {pdf} --printout true"));
        Assert.Equal(3, Pages(pdf));
    }

    [Fact]
    public void AcceptAllRevisionsKeepsInsertionsAndDropsDeletions()
    {
        Assert.Contains("SUCCESS", Convert($"revisions.docx {pdf} --accept-all-revisions true"));
        string text = Output("pdftotext", pdf + " -");
        Assert.Contains("inserted words", text);
        Assert.DoesNotContain("removed words", text);
    }

    [Fact]
    public void ErrorsPrintASerializedError()
    {
        string missing = Convert("missing.docx " + pdf);
        Assert.Contains("The file missing.docx does not exist", missing);
        Assert.Equal("FileNotFoundException", ErrorType(missing));
        // This expects a trailing --page-from with no value to be reported as an
        // IndexOutOfRangeException.
        Assert.Equal("IndexOutOfRangeException", ErrorType(Convert($"three-pages.docx {pdf} --page-from")));
    }
}
