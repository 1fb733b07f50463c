' A Visual Studio add-in that keeps the outlining (collapsible sections) of text documents across
' close and reopen, in a binary side file named after the document plus ".outlines". When a text
' window closes, it copies the whole text to the clipboard, reads outline ranges from a clipboard
' data format, and holds them in pending fields. The matching DocumentClosing event then writes
' the file, but only if the document was saved. When a newly created window is first activated,
' the file is read back and the ranges are outlined again, at most ten of them. Rename and remove
' events from several project types keep the side file in step with its source file.
Imports System
Imports System.IO
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.Office
Imports System.Resources
Imports System.Runtime.InteropServices

''' <summary>
''' The COM GUID and ProgId are how the host finds and creates this add-in class.
''' </summary>
<GuidAttribute("CE72B400-EDF9-470E-8DFD-ED604AB38348"), ProgIdAttribute("OutlineSaver.Connect")> _
Public Class Connect
    Implements IDTExtensibility2

    ''' <summary>
    ''' The host's automation root, set in OnConnection; every ItemOperations, SuppressUI and
    ''' ExecuteCommand call goes through it.
    ''' </summary>
    Private AppObj As DTE
    Private AddInInst As AddIn

    ''' <summary>
    ''' Set by WindowCreated and cleared on the next WindowActivated, so outlines are restored only
    ''' on a window's first activation and not on each later focus change.
    ''' </summary>
    Private LastWinCreated As Window = Nothing

    ''' <summary>
    ''' The ProjectItemsEvents fields below differ only by project type; OnItemRenamed and
    ''' OnItemRemoved handle all of them. A field left Nothing raises nothing.
    ''' </summary>
    Private WithEvents WindowEvents As WindowEvents
    Private WithEvents ProjectItemsEvents_Sol As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_Misc As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_CS As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_VB As ProjectItemsEvents
    Private WithEvents DocumentEvents As DocumentEvents
    Private WithEvents ProjectItemsEvents_JS As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_HelpKit As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_InstallShield As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_ACT As ProjectItemsEvents
    Private WithEvents ProjectItemsEvents_EnterpriseFramework As ProjectItemsEvents

#Region "Connection code"

    Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

    Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    ''' <summary>
    ''' Setting each WithEvents field to Nothing detaches its Handles methods, so no handler runs
    ''' after the add-in unloads.
    ''' </summary>
    Sub OnDisconnection(ByVal remove_mode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        WindowEvents = Nothing
        DocumentEvents = Nothing
        ProjectItemsEvents_Sol = Nothing
        ProjectItemsEvents_Misc = Nothing
        ProjectItemsEvents_CS = Nothing
        ProjectItemsEvents_VB = Nothing
        ProjectItemsEvents_JS = Nothing
        ProjectItemsEvents_HelpKit = Nothing
        ProjectItemsEvents_InstallShield = Nothing
        ProjectItemsEvents_ACT = Nothing
        ProjectItemsEvents_EnterpriseFramework = Nothing
    End Sub

    Sub OnConnection(ByVal application As Object, ByVal connect_mode As Extensibility.ext_ConnectMode, ByVal add_in_inst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        AppObj = DirectCast(application, DTE)
        AddInInst = DirectCast(add_in_inst, AddIn)

        ' Passing Nothing subscribes to window and document events for every window and document
        ' rather than one.
        WindowEvents = CType(AppObj, EnvDTE._DTE).Events.WindowEvents(Nothing)
        DocumentEvents = CType(AppObj, EnvDTE._DTE).Events.DocumentEvents(Nothing)
        ProjectItemsEvents_Sol = CType(AppObj, EnvDTE._DTE).Events.SolutionItemsEvents
        ProjectItemsEvents_Misc = CType(AppObj, EnvDTE._DTE).Events.MiscFilesEvents
        ' Each language-specific event object is fetched by name in its own Try. If that name is
        ' not available, the exception is swallowed and only that field stays Nothing, so the
        ' remaining sources are still wired up.
        Try
            ProjectItemsEvents_CS = CType(AppObj, EnvDTE._DTE).Events.GetObject("CSharpProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_VB = CType(AppObj, EnvDTE._DTE).Events.GetObject("VBProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_JS = CType(AppObj, EnvDTE._DTE).Events.GetObject("VJSharpProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_HelpKit = CType(AppObj, EnvDTE._DTE).Events.GetObject("MSVHWProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_InstallShield = CType(AppObj, EnvDTE._DTE).Events.GetObject("IsDevProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_ACT = CType(AppObj, EnvDTE._DTE).Events.GetObject("ActProjectItemsEvents")
        Catch ex As Exception
        End Try
        Try
            ProjectItemsEvents_EnterpriseFramework = CType(AppObj, EnvDTE._DTE).Events.GetObject("EFProjectItemsEvents")
        Catch ex As Exception
        End Try

        MsgBox("Demo version of 'Outline Saver' will restore only up to 10 outlines.", MsgBoxStyle.Information, Title:="Outline Saver - Demo Version")
    End Sub

#End Region

#Region "Event handlers"

    Public Sub OnWindowCreated(ByVal win As Window) Handles WindowEvents.WindowCreated
        LastWinCreated = win
    End Sub

    ''' <summary>
    ''' A window activated without a WindowCreated just before it is one that was already open, so
    ''' it is skipped and the marker is cleared either way.
    ''' </summary>
    Public Sub OnWindowActivated(ByVal win As Window, ByVal lostwin As Window) Handles WindowEvents.WindowActivated
        If win IsNot LastWinCreated Then
            LastWinCreated = Nothing
            Exit Sub
        End If
        LastWinCreated = Nothing

        If win.Document Is Nothing Then Exit Sub
        If TypeOf win.Document.Object("") IsNot TextDocument Then Exit Sub

        ' For a designer whose code view is not open, this opens the code view so that a text
        ' window gets created, then brings the designer back to the front and stops here.
        If TypeOf win.Object Is System.ComponentModel.Design.IDesignerHost AndAlso CType(AppObj, EnvDTE._DTE).ItemOperations.IsFileOpen(win.Document.FullName, EnvDTE.Constants.vsViewKindCode) = False Then
            CType(AppObj, EnvDTE._DTE).ItemOperations.OpenFile(win.Document.FullName, EnvDTE.Constants.vsViewKindCode)
            win.Activate()
            Exit Sub
        End If

        ' The side file's full name is the document path plus ".outlines", for example
        ' C:\p\Form1.vb.outlines. Nothing back means no file or unreadable data, and nothing is
        ' applied.
        Dim Outlines As Outline() = GetOutlinesFromFile(win.Document.FullName + ".outlines")
        If Outlines Is Nothing Then Exit Sub

        If TypeOf win.Object Is EnvDTE.TextWindow Then
            ApplyOutlinesOnDocument(CType(win.Document.Object(""), EnvDTE.TextDocument), Outlines)
        ElseIf TypeOf win.Object Is EnvDTE.HTMLWindow Then
            ' Outlines can only be set on the source tab, so the current tab is saved, switched to
            ' source while applying, and then put back.
            Dim w As EnvDTE.HTMLWindow = CType(win.Object, EnvDTE.HTMLWindow)
            Dim currenttab As EnvDTE.vsHTMLTabs = w.CurrentTab
            w.CurrentTab = vsHTMLTabs.vsHTMLTabsSource
            ApplyOutlinesOnDocument(CType(win.Document.Object(""), EnvDTE.TextDocument), Outlines)
            w.CurrentTab = currenttab
        End If
    End Sub

    ''' <summary>
    ''' Outlines are captured here, while the window still exists. They are written or dropped later
    ''' in OnDocumentClosing, once it is known whether the document was saved.
    ''' </summary>
    Public Sub OnWindowClosing(ByVal win As Window) Handles WindowEvents.WindowClosing
        If win.Document Is Nothing Then Exit Sub
        If TypeOf win.Document.Object("") IsNot EnvDTE.TextDocument Then Exit Sub

        If TypeOf win.Object Is EnvDTE.TextWindow Then
            ' Any designer windows on the same document are closed without saving before the text
            ' is copied.
            If CType(AppObj, EnvDTE._DTE).ItemOperations.IsFileOpen(win.Document.FullName, EnvDTE.Constants.vsViewKindDesigner) = True Then
                For Each w As EnvDTE.Window In win.Document.Windows
                    If TypeOf w.Object Is System.ComponentModel.Design.IDesignerHost Then
                        w.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
                    End If
                Next
            End If

            ' SuppressUI is set around the select-all and copy, which replace the current
            ' clipboard content.
            CType(AppObj, EnvDTE._DTE).SuppressUI = True
            PendingDocumentName = win.Document.FullName
            PendingDocumentOutlines = GetOutlinesFromClipboard(CType(win.Document.Object(""), EnvDTE.TextDocument))
            CType(AppObj, EnvDTE._DTE).SuppressUI = False
        ElseIf TypeOf win.Object Is EnvDTE.HTMLWindow Then
            Dim w As EnvDTE.HTMLWindow = CType(win.Object, EnvDTE.HTMLWindow)
            Dim currenttab As EnvDTE.vsHTMLTabs = w.CurrentTab
            w.CurrentTab = vsHTMLTabs.vsHTMLTabsSource

            CType(AppObj, EnvDTE._DTE).SuppressUI = True
            PendingDocumentName = win.Document.FullName
            PendingDocumentOutlines = GetOutlinesFromClipboard(CType(win.Document.Object(""), EnvDTE.TextDocument))
            CType(AppObj, EnvDTE._DTE).SuppressUI = False

            w.CurrentTab = currenttab
        End If
    End Sub

    ''' <summary>
    ''' Shared between OnWindowClosing, which fills them, and OnDocumentClosing, which consumes and
    ''' always clears them, so one close cannot leak into the next.
    ''' </summary>
    Private PendingDocumentName As String = Nothing
    Private PendingDocumentOutlines As Outline() = Nothing

    ' The document has been saved or abandoned at this point.

    Public Sub OnDocumentClosing(ByVal doc As Document) Handles DocumentEvents.DocumentClosing
        ' The side file is rewritten only when the document is saved and is the one captured at
        ' window close. Otherwise the existing file is kept as is.
        If TypeOf doc.Object("") IsNot EnvDTE.TextDocument Then Exit Sub

        If doc.Saved = True And PendingDocumentName Is Nothing = False And (PendingDocumentName = doc.FullName) Then
            ' The old file is deleted first, so a saved document with no captured outlines ends up
            ' with no side file.
            DeleteFile(doc.FullName + ".outlines")
            If PendingDocumentOutlines Is Nothing = False Then SaveOutlinesToFile(doc.FullName + ".outlines", PendingDocumentOutlines)
        End If
        PendingDocumentName = Nothing
        PendingDocumentOutlines = Nothing
    End Sub

    Public Sub OnItemRenamed(ByVal item As ProjectItem, ByVal oldname As String) Handles ProjectItemsEvents_VB.ItemRenamed, ProjectItemsEvents_Sol.ItemRenamed, ProjectItemsEvents_Misc.ItemRenamed, ProjectItemsEvents_CS.ItemRenamed, ProjectItemsEvents_JS.ItemRenamed, ProjectItemsEvents_HelpKit.ItemRenamed, ProjectItemsEvents_InstallShield.ItemRenamed, ProjectItemsEvents_ACT.ItemRenamed, ProjectItemsEvents_EnterpriseFramework.ItemRenamed
        ' Items with zero or several files are ignored, because the side file path is built from
        ' one file name.
        If Not item.FileCount = 1 Then Exit Sub

        Dim NewOutlinesPath As String = item.FileNames(1) + ".outlines"
        ' OldOutlinesPath is the path under the old name in the same folder. The move goes from old
        ' to new, for example Form1.vb.outlines becomes Main.vb.outlines. A missing file or an
        ' existing target is ignored.
        Dim OldOutlinesPath As String = System.IO.Path.GetDirectoryName(NewOutlinesPath) + System.IO.Path.DirectorySeparatorChar + oldname + ".outlines"

        ' MoveTo throws if the old file is missing or the target exists. Both cases are swallowed.
        Try
            Dim fi As New System.IO.FileInfo(OldOutlinesPath)
            fi.MoveTo(NewOutlinesPath)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnItemRemoved(ByVal item As ProjectItem) Handles ProjectItemsEvents_VB.ItemRemoved, ProjectItemsEvents_Sol.ItemRemoved, ProjectItemsEvents_Misc.ItemRemoved, ProjectItemsEvents_CS.ItemRemoved, ProjectItemsEvents_JS.ItemRemoved, ProjectItemsEvents_HelpKit.ItemRemoved, ProjectItemsEvents_InstallShield.ItemRemoved, ProjectItemsEvents_ACT.ItemRemoved, ProjectItemsEvents_EnterpriseFramework.ItemRemoved
        ' The side file is deleted only when the source file itself no longer exists on disk. An
        ' item removed from the project but still on disk keeps its outlines.
        If Not item.FileCount = 1 Then Exit Sub
        Dim fname As String = item.FileNames(1)
        Dim fi As New System.IO.FileInfo(fname)
        If fi.Exists Then Exit Sub

        Try
            fi = New System.IO.FileInfo(fname + ".outlines")
            fi.Delete()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Outline operations"

    ''' <summary>
    ''' Layout: one Int32 header, then five Int32 per outline in constructor order. The count is
    ''' taken from the length, and the header is read and ignored.
    ''' </summary>
    Private Function GetOutlinesFromStream(ByVal s As System.IO.Stream) As Outline()
        If s Is Nothing Then Throw New ArgumentNullException("s")
        ' int + struct * n and struct.size = 20, so size_of_stream must be 4 + 20 * n == 4 + 20 * result...
        ' s.Length is Int64. The result of the addition or substraction is also Int64.
        If s.Length < 8 OrElse (s.Length - 4) Mod 20 <> 0 Then
            Return Nothing
        End If

        ' Example: 64 bytes gives (64 - 4) / 20 = 3 outlines, so the array's upper bound is 2.
        Dim Outlines(CInt((s.Length - 4) / 20 - 1)) As Outline
        Dim br As New System.IO.BinaryReader(s)

        br.ReadInt32()

        For i As Int32 = 0 To Outlines.Length - 1
            ' Arguments are evaluated left to right, so the five reads fill StartLineOffset,
            ' StartLine, EndLineOffset, EndLine and Unfolded in that order.
            Outlines(i) = New Outline(br.ReadInt32, br.ReadInt32, br.ReadInt32, br.ReadInt32, br.ReadInt32)
        Next

        Return Outlines
    End Function

    Private Function GetOutlinesFromFile(ByVal fname As String) As Outline()
        If fname Is Nothing Then Throw New System.ArgumentNullException("fname")

        Try
            Dim fs As New System.IO.FileStream(fname, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim Outlines As Outline() = GetOutlinesFromStream(fs)
            fs.Close()
            Return Outlines
        Catch ex As System.IO.FileNotFoundException
            Return Nothing
        Catch ex As Exception
            MsgBox("Unhandled exception in GetOutlinesFF()." & vbNewLine & vbNewLine & _
                   "Please report back this error." & vbNewLine & vbNewLine & _
                   "Exception text: " + ex.Message, MsgBoxStyle.Exclamation, "Outline Saver: Error")
            Return Nothing
        End Try

    End Function

    Private Function GetOutlinesFromClipboard(ByVal txtdoc As EnvDTE.TextDocument) As Outline()
        If txtdoc Is Nothing Then Throw New System.ArgumentNullException("txtdoc")
        Dim sel As EnvDTE.TextSelection

        sel = txtdoc.Selection
        If sel Is Nothing Then Return Nothing

        Try
            ' The outline data is taken from the clipboard after copying the whole document, not
            ' from the selection API.
            sel.SelectAll()
            sel.Copy()


            Dim dob As System.Windows.Forms.IDataObject
            Dim trycount As Int32 = 0

            ' The clipboard can be briefly unavailable after Copy, so reading is retried with no
            ' delay. The 501st consecutive failure (trycount reaching 500) gives up with a
            ' message.
            While True
                Try
                    dob = System.Windows.Forms.Clipboard.GetDataObject
                    If dob Is Nothing Then Return Nothing
                    Exit While

                Catch ex As Exception
                    If trycount >= 500 Then
                        MsgBox("Failed to get outlines.", MsgBoxStyle.Exclamation, "Outline Saver: Error")
                        Return Nothing
                    End If
                    trycount += 1
                End Try
            End While

            ' Without the named format there are no outlines to read, and Nothing is returned. The
            ' stream in that format is parsed with the same layout as the side file.
            If dob.GetDataPresent("Hidden Text Banner Format", False) = False Then Return Nothing

            Return GetOutlinesFromStream(CType(System.Windows.Forms.Clipboard.GetDataObject.GetData("Hidden Text Banner Format", False), System.IO.Stream))

        Catch ex As Exception
            MsgBox("Unhandled exception in GetOutlinesFC()." & vbNewLine & vbNewLine & _
                   "Please report back this error." & vbNewLine & vbNewLine & _
                   "Exception text: " + ex.Message, MsgBoxStyle.Exclamation, "Outline Saver: Error")
            Return Nothing
        End Try
    End Function

    Private Sub ApplyOutlinesOnDocument(ByVal txtdoc As EnvDTE.TextDocument, ByVal o() As Outline)
        If txtdoc Is Nothing Then Throw New System.ArgumentNullException("txtdoc")
        If o Is Nothing Then Throw New System.ArgumentNullException("o")
        Dim sel As EnvDTE.TextSelection

        sel = txtdoc.Selection
        If sel Is Nothing Then Exit Sub

        ' ReDim Preserve keeps only the first ten entries: an array of 14 is cut to indexes 0
        ' through 9. The parameter is ByVal, so the caller's array is left unchanged.
        If o.Length > 10 Then
            ReDim Preserve o(0 To 9)
        End If
        For Each t As Outline In o
            sel.MoveToLineAndOffset(t.StartLine + 1, t.StartLineOffset + 1, False)
            ' Passing True extends the selection from the start point to the end point, so
            ' OutlineSection turns exactly that range into a section.
            sel.MoveToLineAndOffset(t.EndLine + 1, t.EndLineOffset + 1, True)
            sel.OutlineSection()
            ' Entries with Unfolded equal to 1 get the toggle command, which flips the expansion
            ' of the section just created.
            If t.Unfolded = 1 Then
                CType(AppObj, EnvDTE._DTE).ExecuteCommand("Edit.ToggleOutliningExpansion", "")
            End If
        Next
        sel.MoveToLineAndOffset(-2, 1, False)
    End Sub

    ''' <summary>
    ''' FileMode.Create truncates an existing file. The header holds the count, then 20 bytes per
    ''' outline in the order GetOutlinesFromStream reads them, so a file with n outlines is 4 + 20n
    ''' bytes.
    ''' </summary>
    Private Sub SaveOutlinesToFile(ByVal fname As String, ByVal o() As Outline)
        If fname Is Nothing Then Throw New System.ArgumentNullException("fname")
        If o Is Nothing Then Throw New System.ArgumentNullException("o")

        Try
            Using fs As New System.IO.FileStream(fname, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim bw As New System.IO.BinaryWriter(fs)

                bw.Write(o.Length)

                For Each t As Outline In o
                    bw.Write(t.StartLineOffset)
                    bw.Write(t.StartLine)
                    bw.Write(t.EndLineOffset)
                    bw.Write(t.EndLine)
                    bw.Write(t.Unfolded)
                Next

            End Using
        Catch ex As Exception
            MsgBox("Unhandled exception in SaveOutlinesToFile()." & vbNewLine & vbNewLine & _
                   "Please report back this error." & vbNewLine & vbNewLine & _
                   "Exception text: " + ex.Message, MsgBoxStyle.Exclamation, "Outline Saver: Error")
        End Try

    End Sub

    ''' <summary>
    ''' Errors such as access denied are swallowed, so callers go on whether or not the delete
    ''' succeeded.
    ''' </summary>
    Private Sub DeleteFile(ByVal fname As String)
        If fname Is Nothing Then Throw New System.ArgumentNullException("fname")
        Try
            Dim fi As New System.IO.FileInfo(fname)
            fi.Delete()
        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class

''' <summary>
''' One outlined range: start and end line with column offsets, zero-based as stored, and an
''' Unfolded flag that is acted on only when it equals 1. The field order matches the side file's
''' record order.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
Friend Class Outline
    Public StartLineOffset As Int32
    Public StartLine As Int32
    Public EndLineOffset As Int32
    Public EndLine As Int32
    Public Unfolded As Int32
    Public Sub New(ByVal slo As Int32, ByVal sl As Int32, ByVal elo As Int32, ByVal el As Int32, ByVal unf As Int32)
        StartLineOffset = slo
        StartLine = sl
        EndLineOffset = elo
        EndLine = el
        Unfolded = unf
    End Sub
End Class
