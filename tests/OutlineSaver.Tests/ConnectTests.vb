<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The add-in as the Visual Studio stand-in loads it, driven by the user's commands.
Public Class ConnectTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder, and
    ''' Dispose deletes that folder with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Title As String

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ' Connects as the start does; the demo notice's title is kept and the box closed.
    Private Function Connect() As Host
        ' This is a Windows Forms timer, so Tick runs on this thread only while messages are
        ' pumped. That happens while the notice form's own loop runs inside Start.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Until a form is open, each tick returns and the timer keeps
                                   ' polling every 50 ms. If no form ever opens, Title stays
                                   ' Nothing.
                                   If Application.OpenForms.Count = 0 Then Return
                                   timer.Stop()
                                   Title = Application.OpenForms(0).Text
                                   Application.OpenForms(0).Close()
                               End Sub
        timer.Start()
        Dim host As New Host
        host.Start()
        Return host
    End Function

    ' A file of 30 lines in the test's folder.
    Private Function Text(name As String) As String
        Dim file = Path.Combine(Folder, name)
        IO.File.WriteAllLines(file, Enumerable.Range(1, 30).Select(Function(i) "    line " & i))
        Return file
    End Function

    ' An .outlines file's bytes: the count, then StartLineOffset, StartLine, EndLineOffset, EndLine, Unfolded.
    Private Shared Function Records(ParamArray regions As Integer()()) As Byte()
        Dim stream As New MemoryStream, writer As New BinaryWriter(stream)
        writer.Write(regions.Length)
        ' The rows are flattened in order, so each row must give its five values in the record
        ' order.
        For Each value In regions.SelectMany(Function(r) r)
            writer.Write(value)
        Next
        Return stream.ToArray()
    End Function

    ' The regions as the show command prints them.
    Private Shared Function Shown(win As Win) As String()
        Return win.Doc.Regions.Select(Function(r) r.ToString()).ToArray()
    End Function

    Private Shared Function Run(host As Host, line As String) As String
        Dim out As New StringWriter, was = Console.Out
        Console.SetOut(out)
        host.Run(line)
        Console.SetOut(was)
        Return out.ToString()
    End Function

    <Fact>
    Public Sub ConnectShowsTheDemoNoticeAndDisconnectStopsTheEvents()
        Dim file = Text("a.vb")
        IO.File.WriteAllBytes(file & ".outlines", Records({0, 2, 0, 7, 0}))
        Dim host = Connect()
        Assert.Equal("Outline Saver - Demo Version", Title)
        host.Quit()
        ' The host still raises its events after Quit. An empty region list therefore shows the
        ' add-in no longer answers them.
        host.Run("open " & file)
        Assert.Empty(host.Active.Doc.Regions)
    End Sub

    <Fact>
    Public Sub SaveWritesTheRegionsOfASavedDocumentOnly()
        Dim older = Records({0, 0, 0, 1, 0})
        Dim saved = Text("a.vb"), abandoned = Text("b.vb"), emptied = Text("c.vb")
        Dim host = Connect()
        host.Run("open " & saved)
        host.Run("outline 3 1 8 1")
        host.Run("outline 12 1 20 5 expanded")
        host.Run("close save")
        Assert.Equal(Records({0, 2, 0, 7, 0}, {0, 11, 4, 19, 1}), IO.File.ReadAllBytes(saved & ".outlines"))

        host.Run("open " & abandoned)
        ' The old file is written after the open, so only the close could change it. With discard,
        ' the document is not Saved.
        IO.File.WriteAllBytes(abandoned & ".outlines", older)
        host.Run("outline 3 1 8 1")
        host.Run("close discard")
        Assert.Equal(older, IO.File.ReadAllBytes(abandoned & ".outlines"))

        host.Run("open " & emptied)
        IO.File.WriteAllBytes(emptied & ".outlines", older)
        ' A saved document with no regions leaves no .outlines file at all, even if an older one
        ' existed.
        host.Run("close save")
        Assert.False(IO.File.Exists(emptied & ".outlines"))
    End Sub

    <Fact>
    Public Sub RestoreHidesTheFirstTenRegionsOnce()
        Dim file = Text("a.vb"), bad = Text("b.vb")
        IO.File.WriteAllBytes(file & ".outlines", Records(Enumerable.Range(0, 12).Select(Function(i) {0, 2 * i, 3, 2 * i + 1, i Mod 2}).ToArray()))
        ' One stray byte after the single record: such a file is expected to restore no region.
        IO.File.WriteAllBytes(bad & ".outlines", Records({0, 2, 0, 7, 0}).Concat({CByte(0)}).ToArray())
        Dim host = Connect()
        host.Run("open " & file)
        Dim win = host.Active
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) $"{2 * i + 1},1-{2 * i + 2},4 {If(i Mod 2 = 0, "collapsed", "expanded")}"), Shown(win))
        ' Activating the window again must not add the regions a second time.
        host.Activate(win)
        Assert.Equal(10, win.Doc.Regions.Count)

        host.Run("open " & bad)
        Assert.Empty(host.Active.Doc.Regions)
    End Sub

    <Fact>
    Public Sub HtmlRegionsGoThroughTheSourceTabAndBack()
        Dim file = Text("page.htm")
        IO.File.WriteAllBytes(file & ".outlines", Records({0, 1, 0, 3, 0}, {0, 5, 2, 6, 1}))
        Dim host = Connect()
        host.Run($"open {file} html")
        Dim win = host.Active
        Assert.Equal({"2,1-4,1 collapsed", "6,1-7,3 expanded"}, Shown(win))
        Assert.Equal(vsHTMLTabs.vsHTMLTabsDesign, win.CurrentTab)
        host.Run("outline 10 1 12 1")
        host.Run("close save")
        Assert.Equal(Records({0, 1, 0, 3, 0}, {0, 5, 2, 6, 1}, {0, 9, 0, 11, 0}), IO.File.ReadAllBytes(file & ".outlines"))
        Assert.Equal(vsHTMLTabs.vsHTMLTabsDesign, win.CurrentTab)
    End Sub

    <Fact>
    Public Sub DesignerGetsItsRegionsThroughTheCodeView()
        Dim file = Text("Form1.vb")
        IO.File.WriteAllBytes(file & ".outlines", Records({0, 1, 0, 3, 0}, {0, 5, 2, 6, 1}, {0, 8, 2, 9, 0}))
        Dim host = Connect()
        host.Run($"open {file} designer")
        Dim designer = host.Active, code = host.Windows.Single(Function(w) w.View = "code")
        Assert.Equal("designer", designer.View)
        Assert.Equal({"2,1-4,1 collapsed", "6,1-7,3 expanded", "9,1-10,3 collapsed"}, Shown(code))

        ' The add-in closes the designer while the code view closes.
        Dim closed As New List(Of Object)
        AddHandler host.WindowClosing, Sub(w) closed.Add(w)
        ' The designer and the code view share one Doc, because Open reuses the Doc of a file
        ' already open. So this region lands in the regions that are saved.
        host.Run("outline 20 1 25 1")
        host.Run("close save")
        ' The close command closes the code view first, and the add-in's handler was added before
        ' this one. So the designer can come first only if it is closed inside the code view's
        ' WindowClosing.
        Assert.Equal({designer.Face, code.Face}, closed)
        Assert.Equal(Records({0, 1, 0, 3, 0}, {0, 5, 2, 6, 1}, {0, 8, 2, 9, 0}, {0, 19, 0, 24, 0}), IO.File.ReadAllBytes(file & ".outlines"))
    End Sub

    <Fact>
    Public Sub RenameMovesTheOutlinesFileWithItsItem()
        Dim form = Text("Form1.vb"), other = Text("c.cs")
        IO.File.WriteAllBytes(form & ".outlines", Records({0, 2, 0, 7, 0}))
        Dim host = Connect()
        ' Run returns what the host printed, so an empty string means neither rename printed an
        ' error.
        Assert.Equal("", Run(host, $"rename {form} Main.vb") & Run(host, $"rename {other} d.cs"))
        ' In ordinal order, "M" (77) sorts before "d" (100). c.cs had no outlines, so none is made
        ' for d.cs.
        Assert.Equal({"Main.vb", "Main.vb.outlines", "d.cs"}, Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal(Records({0, 2, 0, 7, 0}), IO.File.ReadAllBytes(Path.Combine(Folder, "Main.vb.outlines")))
    End Sub

    <Fact>
    Public Sub RemoveDeletesTheOutlinesOfADeletedFileOnly()
        Dim file = Text("page.htm")
        IO.File.WriteAllBytes(file & ".outlines", Records({0, 2, 0, 7, 0}))
        Dim host = Connect()
        ' Without "delete", page.htm stays on disk and its outlines are kept. With "delete", the
        ' host deletes the file before raising ItemRemoved.
        host.Run("remove " & file)
        Assert.True(IO.File.Exists(file & ".outlines"))
        host.Run($"remove {file} delete")
        Assert.False(IO.File.Exists(file & ".outlines"))
    End Sub
End Class
