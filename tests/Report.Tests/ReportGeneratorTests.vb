Imports System.IO
Imports System.Text.RegularExpressions
Imports Quaratia.Ubiquity
Imports Quaratia.Ubiquity.DocumentModel
Imports Quaratia.Ubiquity.FunctionalSpecifications
Imports Quaratia.Ubiquity.Libraries
Imports Xunit

''' <summary>
''' Each fact renders a whole report to a temporary file and checks the HTML text it holds, so the
''' assertions pin exact markup fragments and not just words.
''' </summary>
Public Class ReportGeneratorTests

  ''' <summary>
  ''' Counts StepProgressBar raises during Render; xUnit builds a new class instance for each fact,
  ''' so the count starts at zero in every test.
  ''' </summary>
  Private _Steps As Integer

  ''' <summary>
  ''' Every test works on a new document created only after the application files are initialized.
  ''' </summary>
  Private Shared Function NewDocument() As DesignDocument
    ' An existing Libraries folder tells Initialize the default settings were copied before.
    System.IO.Directory.CreateDirectory(System.IO.Path.Combine(System.Windows.Forms.Application.LocalUserAppDataPath, "Libraries"))
    ApplicationFiles.Initialize()
    Return New DesignDocument()
  End Function

  ' Renders the report as Generate > Specification does, with the path turned to backslashes, and
  ' returns the file the Word stand-in wrote.
  Private Function Render(ByVal doc As DesignDocument) As String
    ' A GUID file name keeps tests from writing to the same file, and Render deletes the file once
    ' it has read it.
    Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".doc")
    doc.Report.ReportPath = path.Replace("/", "\")
    Dim generator As New ReportGenerator()
    ' The handler is attached before rendering starts, so every step is counted.
    AddHandler generator.StepProgressBar, Sub() _Steps += 1
    generator.Render(doc.Report)
    Dim text As String = File.ReadAllText(path)
    File.Delete(path)
    Return text
  End Function

  <Fact>
  Public Sub DefaultDocumentHasContentsPageTreePagesTemplatesAndReferences()
    Dim text As String = Render(NewDocument())

    Assert.Contains(">Table of Contents</p>", text)
    Assert.Contains(">1.1 Page Tree</a></p>", text)
    Assert.Contains(">1 Pages</h1>", text)
    Assert.Contains(">1.1 Page Tree</h2>", text)
    ' Home is an outer list item and Page 1 sits in a nested ol after it, which shows the page
    ' tree keeps its parent and child levels; lines are joined by vbLf only.
    Assert.Contains("<ol>" & vbLf & "<li class=""s-Normal"">Home</li>" & vbLf & "<ol>" & vbLf & "<li class=""s-Normal"">Page 1</li>", text)
    For Each name As String In New String() {"Home", "Page 1", "Page 2", "Page 3"}
      ' Each page heading must appear exactly once, numbered under section 1 with a single digit,
      ' such as 1.2 Home.
      Assert.Equal(1, Regex.Matches(text, "<h2[^>]*>1\.\d " & name & "</h2>").Count)
    Next
    Assert.Contains(">2 Templates</h1>", text)
    Assert.Contains(">3 References</h1>", text)
  End Sub

  <Fact>
  Public Sub AnnotatedLinkedObjectGetsPictureAndObjectTable()
    Dim doc As DesignDocument = NewDocument()
    ' The Owner property becomes an extra column in the object table.
    doc.GetPropertyKey("Quaratia::DiagramObject").AddProperty("Owner", DocumentDataType.Text)
    Dim home As Page = doc.DepthFirstPageList(0)
    Dim button As New Objects.Button(doc)
    home.Diagram.DiagramObjects.Add(button)
    Dim annotation As Annotation = doc.Annotate(button)
    annotation.Label = "Sign in"
    annotation.SetPropertyValue("Owner", "Sales")
    Dim target As Target = button.AddLink().AddTarget()
    target.Text = "Help"
    target.Hyperlink = "http://example.com/help"
    ' Called only after the annotation and link exist, so both reach the rendered table.
    home.Diagram.UpdateAnnLinkList()

    Dim text As String = Render(doc)

    Assert.Contains(">1.2.1 User Interface</h3>", text)
    Assert.Contains("<img ", text)
    Assert.Contains(">1.2.2 Object Table</h3>", text)
    ' Captures the text of each table cell in document order: the header row first, then the one
    ' data row.
    Dim cells As MatchCollection = Regex.Matches(text, "<td>\s*<p class=""s-\w+"">([^<]*)</p>")
    ' Cell 1 is the annotation's footnote number, and the link cell joins the target text and
    ' hyperlink with "links to".
    Assert.Equal(New String() {"Footnote", "Label", "Link", "Owner", "1", "Sign in", "Help links to http://example.com/help", "Sales"},
      cells.Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
  End Sub

  <Fact>
  Public Sub ProgressStepsFourTimesAndOncePerPageNonBlankTemplateAndReference()
    Dim doc As DesignDocument = NewDocument()
    Dim template As New Template(doc)
    template.Name = "Frame"
    Dim tle As New TemplateLibraryElement(doc)
    tle.ContainedTemplate = template
    doc.TemplateLibrary.AddElement(tle)
    tle.Name = "Frame"
    Dim reference As New Reference(doc)
    reference.Name = "Footer"
    Dim rle As New ReferenceLibraryElement(doc)
    rle.ContainedReference = reference
    doc.ReferenceLibrary.AddElement(rle)
    rle.Name = "Footer"

    ' Only the step count matters here, so the rendered text is ignored.
    Render(doc)

    ' 4 + 4 pages + "Frame" + "Footer"; the blank template counts for nothing.
    Assert.Equal(10, _Steps)
  End Sub

  <Fact>
  Public Sub RowWithoutLinkShowsNoLinkAfterALinkedRow()
    Dim doc As DesignDocument = NewDocument()
    Dim home As Page = doc.DepthFirstPageList(0)
    ' The linked button comes first, so the unlinked row checks that link text is not carried over
    ' from the row above.
    For Each linked As Boolean In New Boolean() {True, False}
      Dim button As New Objects.Button(doc)
      home.Diagram.DiagramObjects.Add(button)
      doc.Annotate(button)
      If linked Then button.AddLink().AddTarget().Text = "Help"
    Next
    home.Diagram.UpdateAnnLinkList()

    Assert.Equal(1, Regex.Matches(Render(doc), "Help links to").Count)
  End Sub

  <Fact>
  Public Sub PrefaceAndPostscriptTextsAreInTheReport()
    Dim doc As DesignDocument = NewDocument()
    ' An HTML preface: its h1 and p both come out as report paragraphs, and the escaped ampersand
    ' stays escaped.
    File.WriteAllText(doc.Report.PrefaceDocPath, "<html><head><title>x</title></head><body><h1>Aims</h1><p>Scope &amp; terms</p></body></html>")
    ' A plain-text postscript, where each line becomes its own paragraph.
    File.WriteAllText(doc.Report.PostscriptDocPath, "Thanks to all" & vbLf & "The team" & vbLf)

    Dim text As String = Render(doc)

    For Each paragraph As String In New String() {"Aims", "Scope &amp; terms", "Thanks to all", "The team"}
      Assert.Contains(">" & paragraph & "</p>", text)
    Next
  End Sub

End Class
