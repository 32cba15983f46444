''' <summary>
''' Runs convert and the direct, ghost and auto print modes in a temporary folder of printer
''' folders. It checks the PDFs that are written, the job files that each printer receives and the
''' log's ending. The print arguments are the mode, the document, the printer, the copies, the
''' ranges, a colour flag and the log path.
''' </summary>
Public Class PrintConvertTests
    Private ReadOnly T As New PSHelperRun

    <Fact>
    Public Sub ConvertWritesAPdfBesideAnExistingOneUnlessOverwriting()
        Dim doc = T.Document(2), pdf = Path.Combine(T.Folder, "out.pdf")
        Assert.Equal(0, T.Run("convert", doc, "PDF", pdf, "0", T.Log))
        Assert.Equal(2, PSHelperRun.PdfPages(pdf))
        ' The log ends with a data block holding PageCount=0, then the success line and a rule
        ' line.
        Assert.EndsWith(String.Join(Environment.NewLine, {"  <!--data-->", "  PageCount=0", "  <!--/data-->",
                        "  <span>CloseHelperApp( 'success' )</span>", "  <span>------------------------------</span>", ""}),
                        File.ReadAllText(T.Log))

        ' With overwrite 0, the existing out.pdf stays, and the output goes to the next free name,
        ' out 1.pdf.
        Assert.Equal(0, T.Run("convert", doc, "pdf", pdf, "0", "no"))
        Assert.Equal(2, PSHelperRun.PdfPages(Path.Combine(T.Folder, "out 1.pdf")))

        File.WriteAllText(pdf, "")
        ' With overwrite 1, the existing file is replaced, so no out 2.pdf appears.
        Assert.Equal(0, T.Run("convert", doc, "pdf", pdf, "1", "no"))
        Assert.Equal(2, PSHelperRun.PdfPages(pdf))
        Assert.False(File.Exists(Path.Combine(T.Folder, "out 2.pdf")))
    End Sub

    <Fact>
    Public Sub PrintDirectPassesEachCopyThrough()
        Dim doc = T.Document(2)
        T.Printer("lp", False)
        ' Two copies in direct mode give two jobs, and each is a byte copy of the document.
        Assert.Equal(0, T.Run("print", "direct", doc, "lp", "2", "all", "1", T.Log))
        Dim jobs = T.Jobs("lp")
        Assert.Equal(2, jobs.Length)
        For Each job In jobs
            Assert.Equal(File.ReadAllBytes(doc), File.ReadAllBytes(job))
        Next
    End Sub

    <Fact>
    Public Sub PrintGhostRendersOneJobARange()
        T.Printer("lp", False)
        ' Ghost mode makes one PDF job per range: 1 gives a one-page job and 2-3 a two-page job.
        Assert.Equal(0, T.Run("print", "ghost", T.Document(3), "lp", "1", "1,2-3", "1", T.Log))
        Dim jobs = T.Jobs("lp")
        Assert.Equal(2, jobs.Length)
        Assert.Equal(1, PSHelperRun.PdfPages(jobs(0)))
        Assert.Equal(2, PSHelperRun.PdfPages(jobs(1)))
    End Sub

    <Fact>
    Public Sub PrintAutoPassesThroughOnlyColourJobsOfAllPagesToPostScriptPrinters()
        Dim doc = T.Document(2)
        T.Printer("lp", False)
        T.Printer("ps", True)
        ' A printer without the postscript file gets a rendered PDF, even with colour 1 and all
        ' pages.
        Assert.Equal(0, T.Run("print", "auto", doc, "lp", "1", "all", "1", T.Log))
        Assert.Equal(2, PSHelperRun.PdfPages(T.Jobs("lp")(0)))
        ' A PostScript printer with colour 1 and all pages gets the document unchanged.
        Assert.Equal(0, T.Run("print", "auto", doc, "ps", "1", "all", "1", T.Log))
        Assert.Equal(File.ReadAllBytes(doc), File.ReadAllBytes(T.Jobs("ps")(0)))
        Assert.Equal(0, T.Run("print", "auto", doc, "ps", "1", "all", "0", T.Log))
        Assert.Equal(2, PSHelperRun.PdfPages(T.Jobs("ps")(1)))
        ' Listing the ranges instead of all gives rendered jobs, which brings the ps printer to
        ' four jobs.
        Assert.Equal(0, T.Run("print", "auto", doc, "ps", "1", "1,2", "1", T.Log))
        Assert.Equal(4, T.Jobs("ps").Length)
    End Sub

    <Fact>
    Public Sub PrintToAMissingPrinterFails()
        ' No printer folder named none exists, so the run exits with 1.
        Assert.Equal(1, T.Run("print", "ghost", T.Document(1), "none", "1", "all", "1", T.Log))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", File.ReadAllText(T.Log))
    End Sub
End Class
