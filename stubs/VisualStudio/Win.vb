' Stand-in for Visual Studio, not Visual Studio: a window on a document in one of three views:
' code (its Object a TextWindow), html (an HTMLWindow, on the Design tab at first) or designer
' (an IDesignerHost, as a form designer).
Public Class Win
    Private ReadOnly Host As Host
    Public ReadOnly Doc As Doc
    Public ReadOnly View As String
    Public ReadOnly Kind As String
    Public ReadOnly Property Face As Object = Forwarder.Face(Me, GetType(Window))
    Public ReadOnly Property Document As Object
    Public ReadOnly Property [Object] As Object
    Public Property CurrentTab As vsHTMLTabs = vsHTMLTabs.vsHTMLTabsDesign

    Public Sub New(host As Host, doc As Doc, view As String)
        Dim objects As New Dictionary(Of String, Type) From {{"code", GetType(TextWindow)}, {"html", GetType(EnvDTE.HTMLWindow)}, {"designer", GetType(ComponentModel.Design.IDesignerHost)}}
        If Not objects.ContainsKey(view) Then Throw New ArgumentException("Unknown view: " & view)
        Me.Host = host
        Me.Doc = doc
        Me.View = view
        Kind = If(view = "designer", EnvDTE.Constants.vsViewKindDesigner, EnvDTE.Constants.vsViewKindCode)
        Document = doc.Face
        [Object] = Forwarder.Face(Me, objects(view))
    End Sub

    Public Sub Activate()
        Host.Activate(Me)
    End Sub

    Public Sub Close(saveChanges As vsSaveChanges)
        Host.Close(Me)
    End Sub
End Class
