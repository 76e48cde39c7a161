' Acts as a command-line helper that opens a document through COM GetObject and either counts its
' pages, exports a page range to PDF, or saves it in the default document format. Main splits the
' comma-separated arguments and hands them to one worker. Each worker binds to the file, hides its
' window, does its job, then closes the window without saving. Each worker reports its outcome
' through WriteIniReturn, which records one number in an INI file in the temp folder, so a caller
' reads that file after the process ends instead of relying on a return value.
Imports System.Globalization.CharUnicodeInfo
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Namespace WordConvert
Module Module1

    ''' <summary>
    ''' These values match the automation object model's enumerations so they can be passed as plain
    ''' integers to late-bound calls; only wdFormatDocumentDefault and a few export constants are
    ''' used below.
    ''' </summary>
    Const wdFormatDocument = 0
    Const wdFormatDocument97 = 0
    Const wdFormatDocumentDefault = 16
    Const wdFormatDOSText = 4
    Const wdFormatDOSTextLineBreaks = 5
    Const wdFormatEncodedText = 7
    Const wdFormatFilteredHTML = 10
    Const wdFormatFlatXML = 19
    Const wdFormatFlatXMLMacroEnabled = 20
    Const wdFormatFlatXMLTemplate = 21
    Const wdFormatFlatXMLTemplateMacroEnabled = 22
    Const wdFormatHTML = 8
    Const wdFormatPDF = 17
    Const wdFormatRTF = 6
    Const wdFormatTemplate = 1
    Const wdFormatTemplate97 = 1
    Const wdFormatText = 2
    Const wdFormatTextLineBreaks = 3
    Const wdFormatUnicodeText = 7
    Const wdFormatWebArchive = 9
    Const wdFormatXML = 11
    Const wdFormatXMLDocument = 12
    Const wdFormatXMLDocumentMacroEnabled = 13
    Const wdFormatXMLTemplate = 14
    Const wdFormatXMLTemplateMacroEnabled = 15
    Const wdFormatXPS = 18

    Const wdExportFormatPDF = 17
    Const wdExportFormatXPS = 18

    Const wdExportOptimizeForPrint = 0
    Const wdExportOptimizeForOnScreen = 1

    Const wdExportCreateNoBookmarks = 0
    Const wdExportCreateHeadingBookmarks = 1
    Const wdExportCreateWordBookmarks = 2

    Const wdExportDocumentContent = 0
    Const wdExportDocumentWithMarkup = 7

    Const wdExportAllDocument = 0
    Const wdExportSelection = 1
    Const wdExportCurrentPage = 2
    Const wdExportFromTo = 3

    Const wdFrenchBoth = 0
    Const wdFrenchPreReform = 1
    Const wdFrenchPostReform = 2


    ''' <summary>
    ''' Zero means success and each failing step has its own negative code; GetDocCount replaces the
    ''' code with the page count when counting succeeds, so a non-negative result from that command
    ''' is a count.
    ''' </summary>
    Public Enum CONVERT_INFO
        SUCCESS = 0
        COMMAND_ERROR = -1
        GETWORDOBJECT_ERROR = -2
        WORDSAVE_AS_ERROR = -3
        WORD2PDF_ERROR = -4
        GETWORDCOUNT_ERROR = -5
    End Enum

    ''' <summary>
    ''' ANSI INI writer used by WriteIniReturn; it creates the file or section when absent.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" _
    Alias "WritePrivateProfileStringA" _
    (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
    ByVal lpString As String, ByVal lpFileName As String) As Long

    Declare Function CommandLineToArgvW Lib "shell32" _
        (ByVal lpCmdLine As Long, pNumArgs As Long) As Long

    Declare Function LocalFree Lib "kernel32" _
        (ByVal hMem As Long) As Long

    Declare Function GetCommandLine Lib "kernel32" Alias "GetCommandLineA" _
        () As Long

    Declare Function GetCommandLineW Lib "kernel32" () As Long

    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Long, ByVal lpBuffer As String) As Long

    Sub Main()
        Dim cmdStr As String
        Dim cmdArray() As String
        ' Command returns only the text after the executable name, e.g.
        ' "gskernel,doc_count,C:\a.docx" splits into three fields, the minimum accepted below; a
        ' comma inside a path also splits it.
        cmdStr = Command()
        cmdArray = Split(cmdStr, ",")
        '以，分隔命令行
        If cmdArray.Length <= 2 Then
            '命令行参数个数错误
            WriteIniReturn(CONVERT_INFO.COMMAND_ERROR)
            Return
        End If
        If "gskernel" <> cmdArray(0) Then '第一个参数固定为gskernel
            WriteIniReturn(CONVERT_INFO.COMMAND_ERROR)
            Return
        End If
        '根据第二个参数，判断功能选择
        Select Case cmdArray(1)
            ' Names are compared case-sensitively, and a name matching no case returns without
            ' writing any result.
            Case "doc_count" : GetDocCount(cmdArray(2))
            ' word_convert needs seven fields: type, source, destination, first page and last
            ' page, with the numeric ones parsed by CInt.
            Case "word_convert" : Convert(CInt(cmdArray(2)), cmdArray(3), cmdArray(4), CInt(cmdArray(5)), CInt(cmdArray(6)))
            Case "save_as" : WordSaveAs(cmdArray(2), cmdArray(3))
        End Select
    End Sub

    Sub GetDocCount(doc_path As String)
        Dim info As CONVERT_INFO = CONVERT_INFO.SUCCESS
        Dim doc As Object = vbNull
        Try
            ' GetObject with a file path binds to the document through its registered application;
            ' any failure skips the work below and reports GETWORDOBJECT_ERROR.
            doc = GetObject(doc_path)
        Catch ex As Exception
            info = CONVERT_INFO.GETWORDOBJECT_ERROR
        End Try
        If info = CONVERT_INFO.SUCCESS Then
            Try
                ' Hiding the window keeps the document out of view while its laid-out pages are
                ' counted from the active pane.
                doc.ActiveWindow.Visible = False
                info = doc.ActiveWindow.ActivePane.Pages.Count
                ' Passing 0 closes without saving, leaving the file on disk unchanged.
                doc.ActiveWindow.Close(0)
            Catch ex As Exception
                info = CONVERT_INFO.GETWORDCOUNT_ERROR
                ' Closed without saving, so Word does not keep the document open.
                Try
                    ' This close has its own empty handler so a second failure cannot replace the
                    ' error code already set.
                    doc.Close(0)
                Catch
                End Try
            End Try
        End If
        WriteIniReturn(info)
    End Sub

    '向ini中写入最后一个参数
    Sub WriteIniReturn(result As Integer)
        Dim tmp_ini As String
        ' The value goes to key result in section GSConverter of this file, and each call
        ' overwrites the previous value.
        tmp_ini = Environ("Temp") & "\GSConverter.ini"
        WritePrivateProfileString("GSConverter", "result", CStr(result), tmp_ini)
    End Sub

    '转换逻辑
    Sub Convert(type As Integer, src_path As String, dst_path As String, first As Integer, last As Integer)
        ' Type 0 selects PDF export and passes the page range through unchanged.
        Select Case type
            Case 0 : Word2PDF(src_path, dst_path, first, last)
            Case 1
            Case 2
        End Select
    End Sub

    Sub WordSaveAs(src_path As String, dst_path As String)
        Dim info As CONVERT_INFO = CONVERT_INFO.SUCCESS
        Dim doc As Object = vbNull
        Try
            doc = GetObject(src_path)
        Catch ex As Exception
            info = CONVERT_INFO.GETWORDOBJECT_ERROR
        End Try
        If info = CONVERT_INFO.SUCCESS Then
            Try
                doc.ActiveWindow.Visible = False
                ' wdFormatDocumentDefault (16) writes dst_path in the default document format
                ' whatever the source format was.
                doc.ActiveWindow.Document.SaveAs(dst_path, wdFormatDocumentDefault)
                doc.ActiveWindow.Close(0)
            Catch
                info = CONVERT_INFO.WORDSAVE_AS_ERROR
                Try
                    doc.Close(0)
                Catch
                End Try
            End Try
        End If
        WriteIniReturn(info)
    End Sub

    Sub Word2PDF(doc_path As String, pdf_path As String, first As Integer, last As Integer)
        Dim info As CONVERT_INFO = CONVERT_INFO.SUCCESS
        Dim doc As Object = vbNull
        Try
            doc = GetObject(doc_path)
        Catch ex As Exception
            info = CONVERT_INFO.GETWORDOBJECT_ERROR
        End Try
        If info = CONVERT_INFO.SUCCESS Then
            Try
                ' wdExportFromTo limits output to pages first through last, so 2 and 5 give pages
                ' 2 to 5; the PDF is not opened afterwards, is optimised for print and holds
                ' content without markup.
                doc.ExportAsFixedFormat(pdf_path, wdExportFormatPDF, False, wdExportOptimizeForPrint, wdExportFromTo, first, last, wdExportDocumentContent, False, True, wdExportAllDocument, True, True, False)
                doc.ActiveWindow.Close(0)
            Catch
                info = CONVERT_INFO.WORD2PDF_ERROR
                Try
                    doc.Close(0)
                Catch
                End Try
            End Try
        End If
        ' This runs on every path, so the INI always gets a fresh status after a PDF export
        ' attempt.
        WriteIniReturn(info)
    End Sub


End Module
End Namespace
