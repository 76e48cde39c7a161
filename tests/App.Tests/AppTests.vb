Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports Xunit

' Runs App.exe as a user does, with Temp set to a folder of the test's own, and reads GSConverter.ini.
Public Class AppTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Shared Function Output(program As String, arguments As String, Optional temp As String = Nothing) As String
        Dim start As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder}
        If temp IsNot Nothing Then
            start.EnvironmentVariables("Temp") = temp
            ' The Word stand-in keeps each open document in a folder under TMPDIR until it is closed.
            start.EnvironmentVariables("TMPDIR") = temp
        End If
        Using running = Process.Start(start)
            Dim text = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            Return text
        End Using
    End Function

    Private Function Result(arguments As String) As String
        Output("mono", "App.exe " & arguments, Temp)
        Return Regex.Match(File.ReadAllText(Path.Combine(Temp, "GSConverter.ini")), "\[GSConverter\]\s+result=(.*)").Groups(1).Value.Trim()
    End Function

    <Fact>
    Public Sub DocCountWritesThePageCount()
        Assert.Equal("3", Result("gskernel,doc_count,three-pages.docx"))
    End Sub

    <Fact>
    Public Sub WordConvertExportsPagesFirstToLast()
        Dim pdf = Path.Combine(Temp, "range.pdf")
        Assert.Equal("0", Result("gskernel,word_convert,0,three-pages.docx," & pdf & ",2,3"))
        Assert.Matches("Pages:\s+2\n", Output("pdfinfo", pdf))
        Dim text = Output("pdftotext", pdf & " -")
        Assert.Contains("Page two", text)
        Assert.DoesNotContain("Page one", text)
    End Sub

    <Fact>
    Public Sub SaveAsWritesADocx()
        Dim docx = Path.Combine(Temp, "copy.docx")
        Assert.Equal("0", Result("gskernel,save_as,three-pages.docx," & docx))
        Using zip = ZipFile.OpenRead(docx), reader As New StreamReader(zip.GetEntry("word/document.xml").Open())
            Assert.Contains("Page three", reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsWriteTheirCodes()
        Assert.Equal("-1", Result("other,doc_count,three-pages.docx"))
        Assert.Equal("-1", Result("gskernel"))
        Assert.Equal("-2", Result("gskernel,doc_count,missing.docx"))
        ' A file that opens but that no page count can be read from.
        Dim broken = Path.Combine(Temp, "broken.docx")
        File.WriteAllBytes(broken, {&H50, &H4B, 3, 4})
        Assert.Equal("-5", Result("gskernel,doc_count," & broken))
        ' A destination folder that does not exist fails the save and the export.
        Assert.Equal("-3", Result("gskernel,save_as,three-pages.docx," & Path.Combine(Temp, "none", "copy.docx")))
        Assert.Equal("-4", Result("gskernel,word_convert,0,three-pages.docx," & Path.Combine(Temp, "none", "range.pdf") & ",1,2"))
        ' Each failure still closed its document.
        Assert.Empty(Directory.GetDirectories(Temp, "word-*"))
    End Sub
End Class
