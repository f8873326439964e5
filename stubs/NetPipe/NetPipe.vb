' Stand-in for WCF's net.pipe transport (System.ServiceModel), which Mono lacks: its NetNamedPipeBinding
' has no duplex session channel. Only the members that the loader and the editor stand-in call, carried
' over a System.IO.Pipes named pipe named from the address's path. Not used on Windows.

Namespace Channels
    Public MustInherit Class Binding
    End Class
End Namespace

Public Class NetNamedPipeBinding
    Inherits Channels.Binding
End Class

Public Class EndpointAddress
    Public ReadOnly Property Uri As Uri

    Public Sub New(uri As String)
        Me.Uri = New Uri(uri)
    End Sub
End Class

Public Class ServiceContractAttribute
    Inherits Attribute
    Public Property ConfigurationName As String
End Class

Public Class OperationContractAttribute
    Inherits Attribute
    Public Property Action As String
    Public Property ReplyAction As String
End Class

Friend Module PipeWire
    ' net.pipe://localhost/PhotoMudPicLoad is served on the pipe PhotoMudPicLoad.
    Function PipeName(address As Uri) As String
        Return address.AbsolutePath.Trim("/"c)
    End Function

    Function ActionOf(operation As MethodBase) As String
        Return operation.GetCustomAttribute(Of OperationContractAttribute)()?.Action
    End Function
End Module

' Sends each call's Action and argument over the pipe, and returns the reply or throws the service's error.
Public MustInherit Class ClientBase(Of T As Class)
    Inherits RealProxy
    Private ReadOnly pipe As String

    Protected Sub New(binding As Channels.Binding, remoteAddress As EndpointAddress)
        MyBase.New(GetType(T))
        pipe = PipeName(remoteAddress.Uri)
    End Sub

    Protected ReadOnly Property Channel As T
        Get
            Return DirectCast(GetTransparentProxy(), T)
        End Get
    End Property

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim callMsg = DirectCast(msg, IMethodCallMessage)
        Try
            Using stream As New NamedPipeClientStream(".", pipe, PipeDirection.InOut)
                stream.Connect(2000)
                Dim writer As New BinaryWriter(stream), reader As New BinaryReader(stream)
                writer.Write(ActionOf(callMsg.MethodBase))
                writer.Write(CStr(callMsg.Args(0)))
                writer.Flush()
                If Not reader.ReadBoolean() Then Throw New InvalidOperationException(reader.ReadString())
                Return New ReturnMessage(reader.ReadString(), Nothing, 0, callMsg.LogicalCallContext, callMsg)
            End Using
        Catch ex As Exception
            Return New ReturnMessage(ex, callMsg)
        End Try
    End Function
End Class

' Serves one call at a time on a background thread, each on a new instance of the service type.
Public Class ServiceHost
    Private ReadOnly service As Type
    Private contract As Type, pipe As String

    Public Sub New(serviceType As Type)
        service = serviceType
    End Sub

    Public Sub AddServiceEndpoint(implementedContract As Type, binding As Channels.Binding, address As String)
        contract = implementedContract
        pipe = PipeName(New Uri(address))
    End Sub

    Public Sub Open()
        Dim listener As New Thread(AddressOf Serve) With {.IsBackground = True}
        listener.Start()
    End Sub

    Private Sub Serve()
        Do
            Using stream As New NamedPipeServerStream(pipe, PipeDirection.InOut)
                stream.WaitForConnection()
                Dim writer As New BinaryWriter(stream), reader As New BinaryReader(stream)
                Try
                    Dim action = reader.ReadString(), argument = reader.ReadString()
                    Dim operation = contract.GetMethods().First(Function(m) ActionOf(m) = action)
                    Dim reply = CStr(operation.Invoke(Activator.CreateInstance(service), {argument}))
                    writer.Write(True) : writer.Write(reply)
                Catch ex As Exception
                    writer.Write(False) : writer.Write(ex.GetBaseException().Message)
                End Try
                writer.Flush()
            End Using
        Loop
    End Sub
End Class
