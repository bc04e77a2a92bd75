' Part of the stand-in for Visual Studio (see Host.vb); no part of the add-in.

''' <summary>
''' Member name (get_Solution, get_Item, GetEnumerator, ...) to the code that answers it.
''' </summary>
Public Class Members
    Inherits Dictionary(Of String, Func(Of Object(), Object))
End Class

''' <summary>
''' One object of the stand-in. It poses as any interop interface and answers each call by member
''' name from its table.
''' </summary>
Public Class DteObject
    Inherits System.Runtime.Remoting.Proxies.RealProxy
    Implements System.Runtime.Remoting.IRemotingTypeInfo

    Private m_type As Type
    Private m_members As Members

    Private Sub New(ByVal type As Type, ByVal members As Members)
        MyBase.New(type)
        m_type = type
        m_members = members
    End Sub

    ''' <summary>Makes an object of interface T that answers with the given members.</summary>
    Public Shared Function Make(Of T)(ByVal members As Members) As T
        Return New DteObject(GetType(T), members).GetTransparentProxy()
    End Function

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim methodCall As IMethodCallMessage = msg
        Dim args() As Object = methodCall.Args
        Try
            Return New ReturnMessage(m_members(methodCall.MethodName)(args), args, args.Length, methodCall.LogicalCallContext, methodCall)
        Catch e As Exception
            Return New ReturnMessage(e, methodCall)
        End Try
    End Function

    Public Property TypeName As String Implements System.Runtime.Remoting.IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements System.Runtime.Remoting.IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(m_type)
    End Function
End Class
