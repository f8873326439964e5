' Stand-in for the photo editor "photo mud.exe", another program that is not rebuilt here. It opens a
' picture by showing its path in its window's title and printing it on standard output, a line a
' picture: the one it is started with, and each one sent to its LoadPic service.
Module PhotoMud
    ReadOnly Window As New Form With {.Text = "photo mud"}

    <STAThread()>
    Sub Main(args As String())
        If args.Length > 0 Then OpenPicture(args(0))
        Dim host As New ServiceModel.ServiceHost(GetType(PicLoadService))
        host.AddServiceEndpoint(GetType(IPhotoMudPicLoad), New ServiceModel.NetNamedPipeBinding(), "net.pipe://localhost/PhotoMudPicLoad")
        AddHandler Window.Load, Sub() host.Open()
        Application.Run(Window)
    End Sub

    Sub OpenPicture(path As String)
        Window.Text = "photo mud - " & path
        Console.WriteLine(path)
    End Sub

    <ServiceModel.ServiceContract()>
    Public Interface IPhotoMudPicLoad
        <ServiceModel.OperationContract(Action:="http://tempuri.org/IPhotoMudPicLoad/LoadPic", ReplyAction:="http://tempuri.org/IPhotoMudPicLoad/LoadPicResponse")>
        Function LoadPic(fName As String) As String
    End Interface

    Public Class PicLoadService
        Implements IPhotoMudPicLoad

        Public Function LoadPic(fName As String) As String Implements IPhotoMudPicLoad.LoadPic
            Window.Invoke(Sub() OpenPicture(fName))
            Return "opened " & fName
        End Function
    End Class
End Module
