' Stand-in for Visual Studio, not Visual Studio: an open document, which is also its text document
' and the text editor's selection: the file's lines, an anchor, a caret and the hidden regions.
Public Class Doc
    Private Const Wide As Long = 1000000 ' a position is line * Wide + offset, both counted from 1
    Private ReadOnly Host As Host
    Private ReadOnly Lines As String()
    Private Anchor, Caret As Long
    Public ReadOnly Regions As New List(Of Region)
    Public ReadOnly Property FullName As String
    Public Property Saved As Boolean
    Public ReadOnly Property Face As Object = Forwarder.Face(Me, GetType(Document))
    Public ReadOnly Property Selection As Object = Forwarder.Face(Me, GetType(TextSelection))

    Public Sub New(host As Host, file As String)
        Me.Host = host
        FullName = file
        Lines = IO.File.ReadAllLines(file)
    End Sub

    Public Function [Object](modelKind As String) As Object
        Return Forwarder.Face(Me, GetType(TextDocument))
    End Function

    ' A copy, so that the add-in can close windows while it goes through them; a new proxy each
    ' time, kept out of Face's cache, which is for objects whose identity counts.
    Public ReadOnly Property Windows As Object
        Get
            Return New Forwarder(Host.Windows.Where(Function(w) w.Doc Is Me).Select(Function(w) w.Face).ToArray(), GetType(EnvDTE.Windows)).GetTransparentProxy()
        End Get
    End Property

    Public Sub MoveToLineAndOffset(line As Integer, offset As Integer, extend As Boolean)
        line = Math.Max(1, Math.Min(line, Lines.Length))
        Caret = line * Wide + Math.Max(1, Math.Min(offset, Lines(line - 1).Length + 1))
        If Not extend Then Anchor = Caret
    End Sub

    Public Sub SelectAll()
        MoveToLineAndOffset(1, 1, False)
        MoveToLineAndOffset(Integer.MaxValue, Integer.MaxValue, True)
    End Sub

    Public Sub OutlineSection()
        Dim first = Math.Min(Anchor, Caret)
        Regions.Add(New Region With {.First = first, .Last = Math.Max(Anchor, Caret)})
        Anchor = first
        Caret = first
    End Sub

    ' Expands or collapses the innermost region at the caret.
    Public Sub Toggle()
        Dim r = Regions.Where(Function(x) x.First <= Caret AndAlso Caret <= x.Last).OrderBy(Function(x) x.Last - x.First).FirstOrDefault()
        If r IsNot Nothing Then r.Collapsed = Not r.Collapsed
    End Sub

    ' The selected text, and the document's regions under "Hidden Text Banner Format".
    Public Sub Copy()
        Dim stream As New MemoryStream, writer As New BinaryWriter(stream)
        writer.Write(Regions.Count)
        For Each r In Regions
            For Each value In {r.First Mod Wide, r.First \ Wide, r.Last Mod Wide, r.Last \ Wide}
                writer.Write(CInt(value) - 1)
            Next
            writer.Write(If(r.Collapsed, 0, 1))
        Next
        stream.Position = 0
        Dim first = Index(Math.Min(Anchor, Caret)), last = Index(Math.Max(Anchor, Caret))
        Dim data As New DataObject(DataFormats.UnicodeText, String.Join(vbLf, Lines).Substring(first, last - first))
        data.SetData("Hidden Text Banner Format", stream)
        Clipboard.SetDataObject(data)
    End Sub

    Private Function Index(position As Long) As Integer
        Return Lines.Take(CInt(position \ Wide) - 1).Sum(Function(l) l.Length + 1) + CInt(position Mod Wide) - 1
    End Function

    Public Class Region
        Public First, Last As Long
        Public Collapsed As Boolean = True

        Public Overrides Function ToString() As String
            Return $"{First \ Wide},{First Mod Wide}-{Last \ Wide},{Last Mod Wide} {If(Collapsed, "collapsed", "expanded")}"
        End Function
    End Class
End Class
