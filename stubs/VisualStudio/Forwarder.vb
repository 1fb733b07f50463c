' Stand-in for Visual Studio, not Visual Studio: each object that the host hands the add-in is a
' transparent proxy of the EnvDTE interfaces it stands for, forwarding each call by its member
' name (get_Events, add_WindowCreated, OutlineSection...) to a plain class of this program.
Public Class Forwarder
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private Shared ReadOnly Made As New Dictionary(Of Tuple(Of Object, Type), Object)
    Private ReadOnly Target As Object
    Private ReadOnly Types As Type()

    Public Sub New(target As Object, ParamArray types As Type())
        MyBase.New(types(0))
        Me.Target = target
        Me.Types = types
    End Sub

    ' One proxy for each object and interface, so that the add-in can compare windows with Is.
    Public Shared Function Face(target As Object, ParamArray types As Type()) As Object
        Dim key = Tuple.Create(target, types(0))
        If Not Made.ContainsKey(key) Then Made(key) = New Forwarder(target, types).GetTransparentProxy()
        Return Made(key)
    End Function

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim c = DirectCast(msg, IMethodCallMessage)
        Try
            Dim result = Target.GetType().InvokeMember(c.MethodName, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, Target, c.Args)
            Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        Catch ex As TargetInvocationException
            ' The add-in sees the member's own exception, as it would from the host.
            Return New ReturnMessage(ex.InnerException, c)
        End Try
    End Function

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return Array.Exists(Types, Function(t) fromType.IsAssignableFrom(t))
    End Function
End Class
