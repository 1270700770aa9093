' Builds a Word specification document from a DocumentModel.Report by driving Word through
' late-bound Object variables, which Option Strict Off permits. Render is the only entry point: it
' recreates the target file, creates and saves a new document, defines styles, then calls the
' Generate* methods in a fixed order. Most of them append at the end through GetDocumentEndRange,
' so the call order is the document order; the preface is the exception and is pasted at the
' start. After the content is in place, Render numbers the heading styles, fills the table of
' contents, sets margins, shows Word and saves. All helpers share the Word objects and the report
' held in the private fields, which Render sets first.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Quaratia.Ubiquity.WordResources.WordWrapper

Public Class ReportGenerator

  ''' <summary>
  ''' Raised four times by Render before the page content and once per GeneratePageSection call, so
  ''' listeners see one step per page, template and reference section plus the four fixed steps.
  ''' </summary>
  Public Event StepProgressBar()

  Private _WordApplication As Object
  Private _WordDocument As Object
  ''' <summary>
  ''' Set by GenerateTOC; Render needs it after all content exists, to register heading styles and
  ''' refresh the table.
  ''' </summary>
  Private _TOC As Object
  ''' <summary>
  ''' Assigned at the start of Render and read by every Generate* helper.
  ''' </summary>
  Private _Report As DocumentModel.Report

  Sub New()
  End Sub

  ''' <summary>
  ''' Failures are reported in message boxes rather than thrown. A locked destination file or a
  ''' rejected save path ends the method early; in the second case the new document is closed
  ''' without saving.
  ''' </summary>
  Public Sub Render(ByVal report As DocumentModel.Report)
    Try
      _Report = report
      Dim strFileName As String = _Report.ReportPath()
      Try
        ' Deleting first lets SaveAs create a fresh file; if the delete fails, the file is taken
        ' to be held open elsewhere.
        If System.IO.File.Exists(strFileName) Then System.IO.File.Delete(strFileName)
      Catch e As Exception
        MessageBox.Show("There was a problem accessing the destination file." & vbCrLf & _
        "Please be sure it is not being used by another application.", "Error")
        Exit Sub
      End Try

      RaiseEvent StepProgressBar()

      ' WordApplication is reached unqualified through the imported WordWrapper.
      _WordApplication = WordApplication
      _WordDocument = _WordApplication.Documents.Add()
      ' Later, GenerateHeader and GenerateFooter fill only the primary header and footer, so the
      ' first page keeps its own separate, empty ones.
      _WordDocument.PageSetup.DifferentFirstPageHeaderFooter = True

      RaiseEvent StepProgressBar()

      Try
        ' Saving before any content is generated tests the path early, so a bad name costs no
        ' generation work.
        _WordDocument.SaveAs(strFileName)
      Catch e As Exception
        MessageBox.Show("The Destination filename is not valid." & vbCrLf & "Please try again.", "Error")
        _WordDocument.Close(False)
        Exit Sub
      End Try

      ' Must run before any InsertText, InsertList or InsertTable call, because those apply the
      ' custom style names by string.
      CreateDocumentStyles()

      RaiseEvent StepProgressBar()

      ' The preface goes to position 0 and the TOC is appended after it, so the preface comes
      ' before the table of contents.
      Me.GeneratePreface()
      Me.GenerateTOC()
      Me.GenerateHeader()
      Me.GenerateFooter()

      RaiseEvent StepProgressBar()

      Me.GeneratePagesSection()
      Me.GenerateTemplatesSection()
      Me.GenerateReferencesSection()

      Me.GeneratePostscript()

      Dim oListGallery, oListTemplate, oListCurrent As Object

      '# Create list template in order to add numbering to headings

      oListGallery = _WordApplication.ListGalleries.Item(Word.WdListGalleryType.wdOutlineNumberGallery)
      ' The second outline-numbered gallery template gets heading levels 1 to 5 linked to the
      ' Ubiquity heading styles, so every paragraph in those styles is numbered hierarchically (1,
      ' 1.1, 1.1.1…); zero positions with a trailing space put the number flush left followed by
      ' one space.
      oListTemplate = oListGallery.ListTemplates.Item(2)

      oListTemplate.ListLevels.Item(1).LinkedStyle = "UbiquityHeading1"
      oListTemplate.ListLevels.Item(1).TrailingCharacter = Word.WdTrailingCharacter.wdTrailingSpace
      oListTemplate.ListLevels.Item(1).NumberPosition = 0
      oListTemplate.ListLevels.Item(1).TextPosition = 0

      oListTemplate.ListLevels.Item(2).LinkedStyle = "UbiquityHeading2"
      oListTemplate.ListLevels.Item(2).TrailingCharacter = Word.WdTrailingCharacter.wdTrailingSpace
      oListTemplate.ListLevels.Item(2).NumberPosition = 0
      oListTemplate.ListLevels.Item(2).TextPosition = 0

      oListTemplate.ListLevels.Item(3).LinkedStyle = "UbiquityHeading3"
      oListTemplate.ListLevels.Item(3).TrailingCharacter = Word.WdTrailingCharacter.wdTrailingSpace
      oListTemplate.ListLevels.Item(3).NumberPosition = 0
      oListTemplate.ListLevels.Item(3).TextPosition = 0

      oListTemplate.ListLevels.Item(4).LinkedStyle = "UbiquityHeading4"
      oListTemplate.ListLevels.Item(4).TrailingCharacter = Word.WdTrailingCharacter.wdTrailingSpace
      oListTemplate.ListLevels.Item(4).NumberPosition = 0
      oListTemplate.ListLevels.Item(4).TextPosition = 0

      oListTemplate.ListLevels.Item(5).LinkedStyle = "UbiquityHeading5"
      oListTemplate.ListLevels.Item(5).TrailingCharacter = Word.WdTrailingCharacter.wdTrailingSpace
      oListTemplate.ListLevels.Item(5).NumberPosition = 0
      oListTemplate.ListLevels.Item(5).TextPosition = 0

      oListCurrent = GetDocumentEndRange()
      ' Applying the template to the final paragraph activates the style links set above for the
      ' whole document.
      oListCurrent.ListFormat.ApplyListTemplate(oListTemplate, True, Word.WdListApplyTo.wdListApplyToWholeList, Word.WdDefaultListBehavior.wdWord9ListBehavior)

      ' Removes one character from the last paragraph, which served only as the anchor for
      ' applying the list template.
      _WordDocument.Paragraphs.Last.Range.Delete(Word.WdUnits.wdCharacter, 1)

      '# Create headings for TOC

      _TOC.HeadingStyles.Add("UbiquityHeading1", 1)
      _TOC.HeadingStyles.Add("UbiquityHeading2", 2)
      _TOC.HeadingStyles.Add("UbiquityHeading3", 3)
      _TOC.HeadingStyles.Add("UbiquityHeading4", 4)
      _TOC.Update()

      '# Set margins

      With _WordDocument.PageSetup
        ' Word measures margins in points; 72 points is one inch on each side.
        .LeftMargin = 72
        .RightMargin = 72
        .TopMargin = 72
        .BottomMargin = 72
      End With

      ' Word is left visible and open for the user; the final Save writes the completed content to
      ' the path validated earlier.
      _WordApplication.Visible = True

      _WordDocument.Save()

    Catch e As Exception
      MessageBox.Show("There was a problem generating the specification." & vbCrLf & _
        "Please make sure preface and postscript documents are not open and try again.", "Error")
    End Try
  End Sub

#Region "Build Document"
  ''' <summary>
  ''' Uses Word's TablesOfContents.Add arguments in order: heading styles on, levels 1 to 3, no TC
  ''' fields, right-aligned page numbers, page numbers included, and hyperlinked entries. The empty
  ''' Normal paragraph gives the table its own paragraph to occupy.
  ''' </summary>
  Private Sub GenerateTOC()
    Me.InsertPageBreak()
    Me.InsertText("UbiquityTOCHeading", "Table of Contents", True)
    Me.InsertText("Normal", "", True)
    Dim range As Object = Me.GetDocumentEndRange
    _TOC = _WordDocument.TablesOfContents.Add(range, True, 1, 3, False, "", True, True, "", True, True)

    Me.InsertPageBreak()

  End Sub

  Private Sub GenerateHeader()
    Dim range As Object
    range = Me.GetDocumentEndRange()
    ' Section 1's primary header; with the different-first-page setting this appears from page two
    ' onward.
    range = range.Sections.Item(1).Headers.Item(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range()
    range.InsertBefore("FileName")
    ' InsertAutoText replaces the text with the AutoText entry whose name matches it, if one
    ' exists in Word.
    range.InsertAutoText()
  End Sub

  Private Sub GenerateFooter()
    Dim range As Object
    range = Me.GetDocumentEndRange()
    range = range.Sections.Item(1).Footers.Item(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range()
    ' Like the header, the text is used only as an AutoText entry name for InsertAutoText.
    range.InsertBefore("Confidential, Page #, Date")
    range.InsertAutoText()
  End Sub

  ''' <summary>
  ''' Runs only when a path is given and the file exists. The whole source document goes through the
  ''' clipboard, so this replaces whatever the clipboard held, and the source must not be locked by
  ''' another open copy.
  ''' </summary>
  Private Sub GeneratePreface()
    If _Report.PrefaceDocPath.Length > 0 And
      System.IO.File.Exists(_Report.PrefaceDocPath) Then

      Dim wDoc
      wDoc = _WordApplication.Documents.Open(_Report.PrefaceDocPath)
      wDoc.Content.Copy()

      Dim range As Object
      range = Me.GetDocumentBeginRange()
      range.Paste()

      ' Appends an empty Normal paragraph so the following TOC heading does not share the last
      ' preface paragraph.
      Me.InsertText("Normal", "", True)
      wDoc.Close()

    End If
  End Sub

  ''' <summary>
  ''' Writes a numbered, tab-indented outline of the sitemap, then one full section per page in
  ''' depth-first order. If the tree has no children, strPageList stays Nothing and InsertList
  ''' writes nothing.
  ''' </summary>
  Private Sub GeneratePagesSection()
    Me.InsertText("UbiquityHeading1", "Pages", True)
    Me.InsertText("UbiquityHeading2", "Page Tree", True)
    Me.InsertText("Normal", "", True)

    'Add Page List
    Dim sitemap As DocumentModel.Sitemap = _Report.CurrentDocument.Sitemap
    Dim intCount As Integer = 0
    Dim strPageList() As String
    For Each child As DocumentModel.Node In sitemap.Tree.Children
      Me.AddChildren(0, child, strPageList, intCount)
    Next child

    Me.InsertList(strPageList)

    For Each page As DocumentModel.Page In _Report.CurrentDocument.DepthFirstPageList
      Me.GeneratePageSection(page, True)
    Next page

  End Sub

  ''' <summary>
  ''' Lists only non-blank templates. When every element is blank, or there are none, strPList stays
  ''' Nothing and both the list and the per-template sections are skipped.
  ''' </summary>
  Private Sub GenerateTemplatesSection()
    Me.InsertPageBreak()
    Me.InsertText("UbiquityHeading1", "Templates", True)

    Dim intCount As Integer = 0
    Dim strPList() As String
    Dim tle As Libraries.TemplateLibraryElement
    For Each tle In _Report.CurrentDocument.TemplateLibrary.Elements
      If Not tle.IsBlank Then
        ReDim Preserve strPList(intCount)
        strPList(intCount) = tle.Name
        intCount += 1
      End If
    Next

    If strPList IsNot Nothing Then
      Me.InsertText("UbiquityHeading2", "Template List", True)
      Me.InsertText("Normal", "", True)
      Me.InsertList(strPList)

      For Each tle In _Report.CurrentDocument.TemplateLibrary.Elements
        Me.GenerateTemplateSection(tle)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Unlike templates, every reference element is listed; with no elements, only the References
  ''' heading remains.
  ''' </summary>
  Private Sub GenerateReferencesSection()
    Me.InsertPageBreak()
    Me.InsertText("UbiquityHeading1", "References", True)
    Dim intCount As Integer = 0
    Dim strPList() As String
    Dim rle As Libraries.ReferenceLibraryElement
    For Each rle In _Report.CurrentDocument.ReferenceLibrary.Elements
      ReDim Preserve strPList(intCount)
      strPList(intCount) = rle.Name
      intCount += 1
    Next

    If strPList IsNot Nothing Then
      Me.InsertText("UbiquityHeading2", "Reference List", True)
      Me.InsertText("Normal", "", True)
      Me.InsertList(strPList)

      For Each rle In _Report.CurrentDocument.ReferenceLibrary.Elements
        Me.GenerateReferenceSection(rle)
      Next
    End If

  End Sub


  ''' <summary>
  ''' Pre-order walk that appends one entry per node, prefixed by one tab per depth level. pageCount
  ''' is both the next free index and the running total. Example: A with child B, which has child C,
  ''' gives "A", tab+"B", tab+tab+"C". At depth 0 the loop does not run, and the Nothing prefix
  ''' concatenates as an empty string.
  ''' </summary>
  Private Sub AddChildren(ByVal depth As Int16, ByVal node As DocumentModel.Node, ByRef pageList() As String, ByRef pageCount As Integer)
    Dim tabstr As String
    For i As Int16 = 1 To depth Step 1
      tabstr = tabstr & vbTab
    Next i
    ReDim Preserve pageList(pageCount)

    pageList(pageCount) = tabstr & _Report.CurrentDocument.Sitemap.GetPage(node).Name

    pageCount += 1

    If node.IsLeafNode = False Then
      For Each nodechild As DocumentModel.Node In node.Children
        Me.AddChildren(depth + 1, nodechild, pageList, pageCount)
      Next nodechild
    End If
  End Sub

  ''' <summary>
  ''' Adds two paragraphs at the end and centres the second-to-last, then embeds the picture rather
  ''' than linking it. The picture is scaled down proportionally, first to the text width and then
  ''' to the text height minus 20 points. Example: a 468-point usable width and a 936×600 picture
  ''' give factor 0.5, so 468×300.
  ''' </summary>
  Private Sub InsertImage(ByVal file As String, ByVal pafter As Boolean)
    Dim newImage, para As Object
    Dim wd, ht, wdCalc, htCalc As Single

    Dim range As Object = Me.GetDocumentEndRange

    range.InsertParagraphAfter()
    range.InsertParagraphAfter()

    para = _WordDocument.Paragraphs.Last
    para = _WordDocument.Paragraphs.Item(_WordDocument.Paragraphs.Count - 2)
    para.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter

    newImage = range.InlineShapes.AddPicture(file, False, True, range)
    wd = (_WordDocument.PageSetup.PageWidth - _WordDocument.PageSetup.LeftMargin - _WordDocument.PageSetup.RightMargin)
    ht = (_WordDocument.PageSetup.PageHeight - _WordDocument.PageSetup.TopMargin - _WordDocument.PageSetup.BottomMargin) - 20
    If newImage.Width > wd Then
      wdCalc = CSng(wd / newImage.Width)
      newImage.Width = newImage.Width * wdCalc
      newImage.Height = newImage.Height * wdCalc
    End If
    If newImage.Height > ht Then
      htCalc = CSng(ht / newImage.Height)
      newImage.Width = newImage.Width * htCalc
      newImage.Height = newImage.Height * htCalc
    End If

  End Sub

  ''' <summary>
  ''' The UI subsection appears only if the diagram has objects or an active template. The object
  ''' table appears only if the diagram has annotation links and the report enables element tables.
  ''' </summary>
  Private Sub GeneratePageSection(ByVal p As DocumentModel.PageFragment, ByVal showFields As Boolean)
    Me.InsertPageBreak()
    Me.InsertText("UbiquityHeading2", p.Name, True)
    If p.Diagram.DiagramObjects.Count > 0 Or p.Diagram.ActiveTemplate IsNot Nothing Then
      Me.InsertText("UbiquityHeading3", "User Interface", True)
      Me.InsertText("Normal", "", False)

      Dim strFile As String
      Dim im As System.Drawing.Image

      ' ShowFootnotes is forced on only for rendering and then restored, so the diagram's own
      ' setting is unchanged afterward.
      Dim savedShowFootnotes As Boolean = p.Diagram.ShowFootnotes
      p.Diagram.ShowFootnotes = True
      im = p.Diagram.RenderBitmap(False, True)
      p.Diagram.ShowFootnotes = savedShowFootnotes

      ' The PNG is named after the page inside the application's temporary folder and is embedded
      ' by InsertImage immediately after it is written.
      strFile = ApplicationFiles.TemporaryPath & "/" & p.Name & ".png"
      im.Save(strFile, System.Drawing.Imaging.ImageFormat.Png)
      im.Dispose()
      Me.InsertImage(strFile, True)
    End If

    If p.Diagram.AnnLinkListArray.Length > 0 Then
      If _Report.ElementTableShow Then

        ' GetFields always includes "Footnote", so the count test below succeeds whenever the
        ' element table is enabled.
        Dim soList As ArrayList = GetFields(_Report.ElementTableFields)
        If soList.Count > 0 Then
          Me.InsertText("UbiquityHeading3", "Object Table", True)
          Me.InsertText("Normal", "", True)

          ' Create the table
          Me.InsertTable(soList, p.Diagram.AnnLinkListArray)

        End If
      End If
    End If
    RaiseEvent StepProgressBar()

  End Sub

  Private Sub GenerateReferenceSection(ByVal rle As Libraries.ReferenceLibraryElement)
    ' References and templates reuse the page layout, each getting a page break, a Heading2 and
    ' optional diagram and table.
    Me.GeneratePageSection(rle.ContainedReference, False)
  End Sub

  Private Sub GenerateTemplateSection(ByVal tle As Libraries.TemplateLibraryElement)
    If Not tle.IsBlank Then
      ' Mirrors the blank filter used when building the template list, so every section matches a
      ' listed name.
      Me.GeneratePageSection(tle.ContainedTemplate, False)
    End If
  End Sub

  Private Sub GenerateElementSection(ByVal el As DocumentModel.Annotation)
    Me.InsertText("UbiquityHeading4", el.Name, True)
  End Sub

  ''' <summary>
  ''' Like the preface, but inserted after a page break at the end of the document instead of the
  ''' start.
  ''' </summary>
  Private Sub GeneratePostscript()
    If _Report.PostscriptDocPath.Length > 0 And
      System.IO.File.Exists(_Report.PostscriptDocPath) Then
      Me.InsertPageBreak()
      Dim wDoc As Object
      wDoc = _WordApplication.Documents.Open(_Report.PostscriptDocPath)
      wDoc.Content.Copy()

      Dim range As Object = Me.GetDocumentEndRange

      range.Paste()
      wDoc.Close()
    End If
  End Sub

  Private Sub CreateDocumentStyles()

    ' Adjusts the built-in TOC1 to TOC5 and Normal styles, then adds the custom paragraph styles
    ' referenced by name elsewhere; sizes and spacing are in points.
    Dim tc, tch, th1, th2, th3, th4, th5, tocHeadingStyle As Object

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC1).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC1).Font.Bold = 1
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC1).ParagraphFormat.LineSpacing = 18

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC2).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC2).ParagraphFormat.LineSpacing = 18

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC3).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC3).ParagraphFormat.LineSpacing = 18

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC4).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC4).ParagraphFormat.LineSpacing = 18

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC5).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleTOC5).ParagraphFormat.LineSpacing = 18

    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleNormal).Font.Name = "Arial"
    _WordDocument.Styles(Word.WdBuiltinStyle.wdStyleNormal).Font.Size = 9

    tocHeadingStyle = _WordDocument.Styles.Add("UbiquityTOCHeading", Word.WdStyleType.wdStyleTypeParagraph)
    tocHeadingStyle.Font.Name = "Arial"
    tocHeadingStyle.Font.Size = 12
    tocHeadingStyle.Font.Bold = 1
    tocHeadingStyle.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter

    th1 = _WordDocument.Styles.Add("UbiquityHeading1", Word.WdStyleType.wdStyleTypeParagraph)
    th1.Font.Name = "Arial"
    th1.Font.Size = 9
    th1.Font.Bold = 1
    th1.ParagraphFormat.SpaceBefore = 18

    th2 = _WordDocument.Styles.Add("UbiquityHeading2", Word.WdStyleType.wdStyleTypeParagraph)
    th2.Font.Name = "Arial"
    th2.Font.Size = 10
    th2.Font.Bold = 1
    th2.Font.Italic = 1
    th2.ParagraphFormat.SpaceBefore = 18

    th3 = _WordDocument.Styles.Add("UbiquityHeading3", Word.WdStyleType.wdStyleTypeParagraph)
    th3.Font.Name = "Arial"
    th3.Font.Size = 10
    th3.Font.Bold = 1
    th3.ParagraphFormat.SpaceBefore = 18

    th4 = _WordDocument.Styles.Add("UbiquityHeading4", Word.WdStyleType.wdStyleTypeParagraph)
    th4.Font.Name = "Arial"
    th4.Font.Size = 9
    th4.Font.Bold = 1
    th4.ParagraphFormat.SpaceBefore = 18

    th5 = _WordDocument.Styles.Add("UbiquityHeading5", Word.WdStyleType.wdStyleTypeParagraph)
    th5.Font.Name = "Arial"
    th5.Font.Size = 9
    th5.Font.Underline = 1
    th5.ParagraphFormat.SpaceBefore = 18

    tch = _WordDocument.Styles.Add("ColumnHeader", Word.WdStyleType.wdStyleTypeParagraph)
    tch.Font.Name = "Arial"
    tch.Font.Size = 8
    tch.Font.Bold = 1
    tch.ParagraphFormat.SpaceBefore = 3
    tch.ParagraphFormat.SpaceAfter = 3

    tc = _WordDocument.Styles.Add("TableCellText", Word.WdStyleType.wdStyleTypeParagraph)
    tc.Font.Name = "Arial"
    tc.Font.Size = 8
    tc.ParagraphFormat.SpaceBefore = 3
    tc.ParagraphFormat.SpaceAfter = 3

  End Sub

#End Region

#Region "Service Sub Routines"

  Private Function GetDocumentEndRange() As Object
    ' Collapsed range just before the final paragraph mark, so inserted text joins the last
    ' paragraph instead of falling past its mark; every appending helper relies on this.
    Return _WordDocument.Range(_WordDocument.Content.End - 1, _WordDocument.Content.End - 1)
  End Function

  Private Function GetDocumentBeginRange() As Object
    ' Collapsed range at the very start; used only to place the preface.
    Return _WordDocument.Range(0, 0)
  End Function

  ''' <summary>
  ''' The style is applied to the end range and so to the last paragraph. With pafter False, the
  ''' next insertion continues the same paragraph, as GeneratePageSection does before the diagram
  ''' image.
  ''' </summary>
  Private Sub InsertText(ByVal style As String, ByVal [text] As String, ByVal pafter As Boolean)
    Dim range As Object
    range = Me.GetDocumentEndRange()
    range.Style = style
    range.InsertAfter(text)
    If pafter Then
      range.InsertParagraphAfter()
    End If
  End Sub

  Private Sub InsertPageBreak()
    ' In a new document with one paragraph and no TOC, no break is inserted. Without a preface,
    ' the table of contents therefore starts on page one rather than after a blank page.
    If _WordDocument.Paragraphs.Count > 1 Or _WordDocument.TablesOfContents.Count > 0 Then
      Dim range As Object
      range = Me.GetDocumentEndRange()
      range.InsertBreak(Word.WdBreakType.wdPageBreak)
    End If
  End Sub

  Private Sub InsertTable(ByVal columns As ArrayList, ByVal docObjArray() As DocumentModel.DiagramObject)
    Dim col As String
    Dim i As Integer
    Dim el As DocumentModel.DiagramObject
    Dim range, t As Object
    Dim footnote As DocumentModel.Annotation
    Dim link As DocumentModel.Link
    Dim sLabel As String
    Dim target As DocumentModel.Target

    If columns.Count > 0 Then
      range = Me.GetDocumentEndRange
      ' One header row plus one row per diagram object, and one column per field name in list
      ' order.
      t = range.Tables.Add(range, docObjArray.Length + 1, columns.Count, Word.WdDefaultListBehavior.wdWord9ListBehavior, Word.WdAutoFitBehavior.wdAutoFitWindow)
      t.Columns.AutoFit()

      i = 0
      ' Format first row
      t.Rows.First.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray20
      For Each col In columns
        range.Style = "ColumnHeader"
        range.InsertAfter(col)
        ' Each Move advances the range to the next cell, so the fill order is row by row, left to
        ' right.
        range.Move(Word.WdUnits.wdCell, 1)
      Next col

      For Each el In docObjArray
        i = i + 1
        footnote = el.Annotation
        ' Reset on every row so a previous object's link is never reused.
        If el.HasLinks(True) Then link = el.GetEditingLink() Else link = Nothing
        For Each col In columns
          range.Style = "TableCellText"
          If col = "Footnote" Then
            ' i counts objects from 1, giving the row's sequence number.
            range.InsertAfter(i.ToString)
          ElseIf col = "Label" Then
            If footnote IsNot Nothing Then
              sLabel = footnote.Label
              range.InsertAfter(sLabel)
            End If
          ElseIf col = "Link" Then
            'shows targets of link
            If link IsNot Nothing Then
              For Each target In link.Targets
                range.InsertAfter(target.Text & " links to " & target.HyperlinkDisplay)
                range.InsertParagraphAfter()
              Next
            End If
          Else
            If footnote IsNot Nothing Then
              range.InsertAfter(footnote.GetPropertyValue(col))
            End If
          End If
          ' The move runs even when nothing was written, which keeps every later value in its own
          ' column.
          range.Move(Word.WdUnits.wdCell, 1)
        Next col
      Next el
    End If
  End Sub

  Private Sub InsertList(ByVal list() As String)
    If list Is Nothing Then Exit Sub
    Dim range As Object
    Dim i As Integer

    range = Me.GetDocumentEndRange()

    ' Uses the first outline-numbered template, not the second one used for headings, and restarts
    ' numbering for each list.
    range.ListFormat.ApplyListTemplate(ListTemplate:=_WordApplication.ListGalleries(Word.WdListGalleryType.wdOutlineNumberGallery).ListTemplates(1), ContinuePreviousList:=False, ApplyTo:=Word.WdListApplyTo.wdListApplyToWholeList, DefaultListBehavior:=Word.WdDefaultListBehavior.wdWord9ListBehavior)

    For i = 0 To list.Length - 1
      range = Me.GetDocumentEndRange
      range.InsertBefore(list(i))
      range.InsertParagraphAfter()
    Next

    range = Me.GetDocumentEndRange
    ' Applies Normal to the trailing paragraph after the last item.
    range.Style = "Normal"


  End Sub

#End Region

  ''' <summary>
  ''' Returns an ArrayList as Object; the caller's assignment converts it under Option Strict Off.
  ''' "Footnote" is always first, followed by the TextValue of each selected entry in input order,
  ''' which sets the table's column order.
  ''' </summary>
  Private Function GetFields(ByVal soList As ArrayList) As Object
    Dim strArray As New ArrayList
    Dim so As DocumentModel.SelectObject

    strArray.Add("Footnote")

    For Each so In soList
      If so.Selected Then
        strArray.Add(so.TextValue)
      End If
    Next

    Return strArray

  End Function

End Class
