' Hands a file named on the command line to the photo editor. If a "photo mud" process is already
' running, the path is sent to it over a local named-pipe WCF call and its window is brought
' forward. Otherwise the editor executable in the loader's own folder is started with the path.
' Before any of this, each loader waits until its id is the highest among running loaders, so
' loaders launched together proceed one at a time.
Imports System.Threading
Imports System.IO

Module PhotoMudLoader

    <STAThread()>
    Sub Main()
        Dim myPID As Integer
        Dim maxpid As Integer = -1
        Dim pc As Process()
        Dim p As Process = Nothing
        Dim payLoad As String = ""
        Dim tries As Integer
        Dim AppName As String = "photo mud"

        Try
            ' Polls up to 100 times, 100 ms apart (about 10 s). A loader moves on once its own id
            ' is the highest, or after the last try regardless.
            pc = Process.GetProcessesByName("photomudloader")
            'Me should be the loader with the highest id
            For tries = 1 To 100
                ' UBound returns -1 for an empty array, so no matching processes ends the wait at
                ' once.
                If UBound(pc) < 0 Then Exit For
                maxpid = -1
                For Each p In pc
                    If p.Id > maxpid Then
                        maxpid = p.Id
                        myPID = p.Id
                    End If
                Next

                If myPID = Process.GetCurrentProcess.Id Then Exit For
                Thread.Sleep(100)
                pc = Process.GetProcessesByName("photomudloader")
            Next

            'Build payload
            payLoad = ""
            ' Only the first argument that names an existing file is used. Without one, the loader
            ' exits with no message.
            For Each x As String In My.Application.CommandLineArgs
                If File.Exists(x) Then
                    payLoad = x
                    Exit For
                End If
            Next

            If payLoad = "" Then Exit Sub

            ' The lookup uses the process name without ".exe". Any match means the path goes to
            ' the running instance.
            pc = Process.GetProcessesByName(AppName)
            If UBound(pc) >= 0 Then
                Dim client As New picClient(New System.ServiceModel.NetNamedPipeBinding(),
                      New System.ServiceModel.EndpointAddress("net.pipe://localhost/PhotoMudPicLoad"))
                ' If the first call fails, the loader waits 3 s and retries once with a new
                ' client. A second failure is swallowed, and the window is still activated.
                Try
                    client.LoadPic(payLoad)
                Catch ex As Exception
                    Thread.Sleep(3000)
                    Try
                        client = New picClient(New System.ServiceModel.NetNamedPipeBinding(),
                      New System.ServiceModel.EndpointAddress("net.pipe://localhost/PhotoMudPicLoad"))
                        client.LoadPic(payLoad)
                    Catch ex2 As Exception

                    End Try
                End Try

                ' Only the first matching process is activated, even if several are running.
                AppActivate(pc(0).Id)
            Else
                Dim Executable As String = My.Application.Info.DirectoryPath
                ' A trailing backslash is added if missing, so the file name joins the folder path
                ' correctly.
                If Right(Executable, 1) <> "\" Then Executable += "\"
                Executable += "photo mud.exe"
                ' The path is quoted so that spaces keep it a single argument.
                Process.Start(Executable, ControlChars.Quote + payLoad + ControlChars.Quote)
            End If
        Catch ex As Exception
            ' Any other exception, including from process lookup or start, is shown in a message
            ' box.
            MsgBox("Loader Error: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The return string of LoadPic is ignored by Main.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),
    System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IPhotoMudPicLoad")>
    Public Interface IPhotoMudPicLoad

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPhotoMudPicLoad/LoadPic", ReplyAction:="http://tempuri.org/IPhotoMudPicLoad/LoadPicResponse")>
        Function LoadPic(ByVal fName As String) As String
    End Interface

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>
    Public Class picClient
        Inherits System.ServiceModel.ClientBase(Of PhotoMudLoader.IPhotoMudPicLoad)
        Implements PhotoMudLoader.IPhotoMudPicLoad

        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding,
                ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function LoadPic(ByVal fName As String) As String Implements IPhotoMudPicLoad.LoadPic
            Return MyBase.Channel.LoadPic(fName)
        End Function
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>
    Public Class IPhotoMudPicLoadClient
        Inherits System.ServiceModel.ClientBase(Of PhotoMudLoader.IPhotoMudPicLoad)
        Implements PhotoMudLoader.IPhotoMudPicLoad

        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding,
                ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function LoadPic(ByVal fName As String) As String Implements IPhotoMudPicLoad.LoadPic
            Return MyBase.Channel.LoadPic(fName)
        End Function
    End Class
End Module
