Imports System.Net

''' <summary>
''' The program's environment, the single-instance check and the sign-in with the maker's
''' PRITEVIK server.
''' </summary>
Module PRITEVIK_Connect
    Public AppPath As String
    Public CurVersion As String
    Public ATZHostN As String
    Public ATZHostIP As String
    Public GetUserN As String
    ''' <summary>
    ''' True when the program may show message boxes.
    ''' </summary>
    Public InteractWDT As Boolean
    Public PRITEVIKLogin As Boolean
    Public PRITEVIKValid As Boolean

    Public Sub GetEnvironment()
        Dim thisAsm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        AppPath = IO.Path.GetDirectoryName(thisAsm.Location)
        CurVersion = thisAsm.GetName().Version.ToString
        ATZHostN = Dns.GetHostName
        ATZHostIP = Dns.Resolve(ATZHostN).AddressList(0).ToString
        GetUserN = Environment.UserName
        InteractWDT = Environment.UserInteractive
    End Sub

    ''' <summary>
    ''' True while GALRAVO, the suite's server with a window, is running.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Return Process.GetProcessesByName("GALRAVO").Length > 0
    End Function

    Public Class PRITEVIK_ConnectI
        ''' <summary>
        ''' Signs this server in with the PRITEVIK server at ATZHostName and sets PRITEVIKValid from
        ''' its answer. Throws when the server can't be reached.
        ''' </summary>
        Public Sub PRITEVIK_Connect()
            PRITEVIKValid = (PRITEVIK_Ask(ATZHostName, "LOGIN " & ATZHostN & " " & CurVersion) = "OK")
        End Sub
    End Class
End Module
