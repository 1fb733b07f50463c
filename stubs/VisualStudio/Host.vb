' Stand-in for Visual Studio, not Visual Studio: the host. It creates the add-in by its ProgId,
' connects it, plays the user's commands and raises the events that the add-in handles. It is the
' DTE, its Events and ItemOperations, and the source of the window and document events.
Public Class Host
    Public Event WindowCreated As _dispWindowEvents_WindowCreatedEventHandler
    Public Event WindowActivated As _dispWindowEvents_WindowActivatedEventHandler
    Public Event WindowClosing As _dispWindowEvents_WindowClosingEventHandler
    Public Event DocumentClosing As _dispDocumentEvents_DocumentClosingEventHandler

    Private ReadOnly Sol As New ItemEvents, Misc As New ItemEvents, CS As New ItemEvents, VB As New ItemEvents
    Private AddIn As IDTExtensibility2
    Public ReadOnly Windows As New List(Of Win)
    Public Active As Win

    Public ReadOnly Property Events As Object = Forwarder.Face(Me, GetType(EnvDTE.Events))
    Public ReadOnly Property ItemOperations As Object = Forwarder.Face(Me, GetType(EnvDTE.ItemOperations))
    Public ReadOnly Property SolutionItemsEvents As Object = Sol.Face
    Public ReadOnly Property MiscFilesEvents As Object = Misc.Face
    Public Property SuppressUI As Boolean

    ''' <summary>
    ''' The filter is ignored and the same object is returned, so events come for every window.
    ''' Visual Studio, when given a window, raises them for that window only.
    ''' </summary>
    Public ReadOnly Property WindowEvents(filter As Object) As Object
        Get
            Return Forwarder.Face(Me, GetType(EnvDTE.WindowEvents))
        End Get
    End Property

    ''' <summary>
    ''' The filter is ignored here too, so DocumentClosing comes for every document. Visual Studio
    ''' limits the events to the document that is passed.
    ''' </summary>
    Public ReadOnly Property DocumentEvents(filter As Object) As Object
        Get
            Return Forwarder.Face(Me, GetType(EnvDTE.DocumentEvents))
        End Get
    End Property

    Public Function GetObject(name As String) As Object
        Select Case name
            Case "CSharpProjectItemsEvents" : Return CS.Face
            Case "VBProjectItemsEvents" : Return VB.Face
        End Select
        Throw New ArgumentException("Project type not installed: " & name)
    End Function

    Public Sub Start()
        AddIn = CreateObject("OutlineSaver.Connect")
        AddIn.OnConnection(Forwarder.Face(Me, GetType(DTE), GetType(_DTE)), ext_ConnectMode.ext_cm_Startup, Forwarder.Face(New Object, GetType(EnvDTE.AddIn)), New Object() {})
        AddIn.OnStartupComplete(New Object() {})
    End Sub

    Public Sub Quit()
        AddIn.OnBeginShutdown(New Object() {})
        AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, New Object() {})
    End Sub

    ' Plays one line of the user's commands; False for quit.
    Public Function Run(line As String) As Boolean
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim arg = Function(i As Integer) If(i < words.Length, words(i), "")
        Try
            If {"open", "rename", "remove"}.Contains(arg(0)) AndAlso Not File.Exists(arg(1)) Then Throw New FileNotFoundException("No such file: " & arg(1))
            Select Case arg(0)
                Case "open"
                    Open(Path.GetFullPath(arg(1)), If(arg(2) = "", "code", arg(2)))
                Case "outline"
                    Dim doc = Current().Doc
                    doc.MoveToLineAndOffset(CInt(arg(1)), CInt(arg(2)), False)
                    doc.MoveToLineAndOffset(CInt(arg(3)), CInt(arg(4)), True)
                    doc.OutlineSection()
                    If arg(5) = "expanded" Then ExecuteCommand("Edit.ToggleOutliningExpansion", "")
                Case "show"
                    For Each r In Current().Doc.Regions
                        Console.WriteLine(r)
                    Next
                    If Active.View = "html" Then Console.WriteLine("tab: " & Active.CurrentTab.ToString().Substring("vsHTMLTabs".Length))
                Case "close"
                    Dim doc = Current().Doc
                    ' Text views first, then the designer views that are still open.
                    For Each w In Windows.Where(Function(x) x.Doc Is doc).OrderBy(Function(x) x.View = "designer").ToList()
                        If Windows.Contains(w) Then Close(w)
                    Next
                    doc.Saved = arg(1) <> "discard"
                    RaiseEvent DocumentClosing(doc.Face)
                Case "rename"
                    Dim item As New Item(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(arg(1))), arg(2)))
                    File.Move(arg(1), item.Path)
                    ItemEventsOf(item.Path).Rename(item.Face, Path.GetFileName(arg(1)))
                Case "remove"
                    If arg(2) = "delete" Then File.Delete(arg(1))
                    Dim item As New Item(Path.GetFullPath(arg(1)))
                    ItemEventsOf(item.Path).Remove(item.Face)
                Case "quit"
                    Return False
                Case Else
                    Console.WriteLine("Unknown command: " & line)
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Return True
    End Function

    Private Function Current() As Win
        If Active Is Nothing Then Throw New InvalidOperationException("No document is open.")
        Return Active
    End Function

    ' Items of .vb files belong to the VB project, of .cs files to the C# project, others to the solution.
    Private Function ItemEventsOf(file As String) As ItemEvents
        Select Case Path.GetExtension(file).ToLowerInvariant()
            Case ".vb" : Return VB
            Case ".cs" : Return CS
            Case Else : Return Sol
        End Select
    End Function

    Public Function Open(file As String, view As String) As Win
        Dim same = Windows.FirstOrDefault(Function(w) w.Doc.FullName = file)
        Dim win As New Win(Me, If(same?.Doc, New Doc(Me, file)), view)
        Windows.Add(win)
        RaiseEvent WindowCreated(win.Face)
        Activate(win)
        Return win
    End Function

    Public Sub Activate(win As Win)
        Dim lost = Active
        Active = win
        RaiseEvent WindowActivated(win.Face, lost?.Face)
    End Sub

    Public Sub Close(win As Win)
        RaiseEvent WindowClosing(win.Face)
        Windows.Remove(win)
        If Active Is win Then Active = Windows.LastOrDefault()
    End Sub

    ''' <summary>
    ''' A window counts only when its Kind equals viewKind exactly, so vsViewKindAny matches no
    ''' window here. In Visual Studio it matches a window in any view.
    ''' </summary>
    Public Function IsFileOpen(file As String, viewKind As String) As Boolean
        Return Windows.Exists(Function(w) w.Doc.FullName = file AndAlso w.Kind = viewKind)
    End Function

    Public Function OpenFile(file As String, viewKind As String) As Object
        Return Open(file, If(viewKind = EnvDTE.Constants.vsViewKindDesigner, "designer", "code")).Face
    End Function

    ''' <summary>
    ''' Only this command acts here and args is ignored. Visual Studio runs any command it knows by
    ''' name.
    ''' </summary>
    Public Sub ExecuteCommand(name As String, args As String)
        If name = "Edit.ToggleOutliningExpansion" Then Current().Doc.Toggle()
    End Sub
End Class
