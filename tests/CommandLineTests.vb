''' <summary>
''' Runs the program through PSHelperRun with bad command lines and checks that each one exits with
''' 1 and prints its error. It also checks that a missing document is logged as a failure, and how
''' the page-range collection parses text.
''' </summary>
Public Class CommandLineTests
    Private ReadOnly T As New PSHelperRun

    <Fact>
    Public Sub CommandLineErrorsPrintTheirMessageAndExit1()
        Assert.Equal(1, T.Run())
        Assert.Contains("PSHelperLoadCMD(): Not enough quantity of arguments error!", T.Output)
        ' Three arguments after print are too few, and the message counts them against the nine
        ' that print needs.
        Assert.Equal(1, T.Run("print", "auto", "doc.ps"))
        Assert.Contains("Recieved only 4 of 9.", T.Output)
        Assert.Equal(1, T.Run("scan"))
        Assert.Contains("PSHelperLoadCMD() failed - unsupported helper action.", T.Output)
    End Sub

    <Fact>
    Public Sub MissingDocumentFailsAndIsLogged()
        ' The convert arguments are the document, the format, the output path, the overwrite flag
        ' and the log path.
        Assert.Equal(1, T.Run("convert", Path.Combine(T.Folder, "none.ps"), "pdf", Path.Combine(T.Folder, "out.pdf"), "1", T.Log))
        Dim log = File.ReadAllText(T.Log)
        Assert.Contains("CanReadTheFile() failed", log)
        Assert.Contains("CloseHelperApp( 'FAIL!' )", log)
    End Sub

    <Fact>
    Public Sub PageRangesFollowTheirRules()
        Dim ranges As New PSHelper.CRangesCollection
        ranges.Add("1-3;5,all")
        Assert.Equal(3, ranges.GetItemsQuantity())
        ' Ranges split on both ';' and ','. A lone page gives equal ends, and all gives 0 and -1.
        Assert.Equal({1, 3, 5, 5, 0, -1}, {ranges.GetItem(0).nFirst, ranges.GetItem(0).nLast,
                                            ranges.GetItem(1).nFirst, ranges.GetItem(1).nLast,
                                            ranges.GetItem(2).nFirst, ranges.GetItem(2).nLast})
        Assert.Throws(Of FormatException)(Sub() ranges.Add("2,x"))
    End Sub
End Class
