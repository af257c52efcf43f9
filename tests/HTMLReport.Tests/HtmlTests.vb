Imports System.IO
Imports HTMLReport
Imports Xunit

Public Class HtmlTests

    ''' <summary>
    ''' Returns a fresh, unique path under the temp folder without creating it. The first test
    ''' relies on CreateHTMLFile creating the folder itself, while the other tests create it first.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Path.Combine(Path.GetTempPath(), "htmlreport-" & Guid.NewGuid().ToString("N"))
    End Function

    <Fact>
    Public Sub CreateHTMLFile_WritesWhatWasPutInAndCopiesResources()
        Dim sDir = NewFolder()
        Dim sCss = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".css")
        File.WriteAllText(sCss, "body {}")
        Dim oHtml As New Html
        oHtml.Head.AddElement(New Stylesheet(sCss))
        ' The "<0>" in the title text marks where the hyperlink is placed. The assertions below
        ' show it replaced by the anchor, while the other ">" in the text is escaped to &gt;.
        oHtml.Body.AddTitle("<0> Bericht > Kasse", 1, New Hyperlink("start.html", "Start"))
        oHtml.Body.AddParagraph("Erster Absatz")
        oHtml.Body.AddParagraph("Kosten < 100")
        oHtml.Body.AddElement(New Table("werte").AddHeader("Konto", "Betrag").AddRow("Kasse", 12))

        Dim sFile = oHtml.CreateHTMLFile(sDir, "seite")

        Assert.Equal(Path.Combine(sDir, "seite.html"), sFile)
        ' XDocument.Load throws unless the written page is well-formed XML, so this checks the
        ' markup as a whole before the text checks.
        Dim oPage = XDocument.Load(sFile).Root
        Assert.Equal("html", oPage.Name.LocalName)
        Dim sText = File.ReadAllText(sFile)
        Assert.Contains("<h1 class=""headline"">", sText)
        Assert.Contains(">Start</a> Bericht &gt; Kasse</h1>", sText)
        Assert.Contains("<p>Erster Absatz</p>", sText)
        Assert.Contains("<p>Kosten &lt; 100</p>", sText)
        Assert.Contains("<table id=""werte"">", sText)
        Assert.Contains(">Kasse</div>", sText)
        Assert.Contains("<div class=""break numbers"">12</div>", sText)
        ' The stylesheet is referenced by its bare file name, relative to the page, and the next
        ' assertion shows the file was copied beside the page.
        Assert.Contains($"href=""./{Path.GetFileName(sCss)}""", sText)
        Assert.True(File.Exists(Path.Combine(sDir, Path.GetFileName(sCss))))
    End Sub

    <Fact>
    Public Sub CreateHTMLFile_SecondTime_WritesTheSamePage()
        Dim sDir = Directory.CreateDirectory(NewFolder()).FullName
        Dim oHtml As New Html
        oHtml.Body.AddTitle("<0> Bericht", 1, New Hyperlink("start.html", "Start"))

        Dim sFirst = File.ReadAllText(oHtml.CreateHTMLFile(sDir, "seite"))

        ' A second CreateHTMLFile on the same object must write exactly the same text, so
        ' rendering may not change what it renders.
        Assert.Equal(sFirst, File.ReadAllText(oHtml.CreateHTMLFile(sDir, "seite")))
    End Sub

    <Fact>
    Public Sub Table_WithoutRows_RendersNotice()
        Dim sDir = Directory.CreateDirectory(NewFolder()).FullName
        Dim oHtml As New Html
        ' The table has a header but no rows, so only the notice is written; neither the table tag
        ' nor the header texts appear.
        oHtml.Body.AddElement(New Table("leer").AddHeader("Konto", "Betrag"))

        Dim sText = File.ReadAllText(oHtml.CreateHTMLFile(sDir, "leer"))

        Assert.Contains("Keine Werte verfügbar", sText)
        Assert.DoesNotContain("<table", sText)
        Assert.DoesNotContain("Konto", sText)
    End Sub

    <Fact>
    Public Sub TileGrid_RowOverTwelveSlots_Throws()
        ' A row may hold at most twelve slots. Thirteen ones sum to 13, and 8 + 5 also makes 13,
        ' so both calls throw even though the second has only two tiles.
        Assert.Throws(Of ArgumentException)(Sub() Call New TileGrid().CreateRow(1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1))
        Assert.Throws(Of ArgumentException)(Sub() Call New TileGrid().CreateRow(8, 5))
    End Sub

End Class
