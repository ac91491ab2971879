''' <summary>
''' Starts the program once for all tests, through its own start (My.MyApplication.Main), on a
''' thread of its own with a message loop, from the output folder that holds the shipped settings
''' and map. Default form instances belong to the thread that uses them, so program code that
''' reaches a form runs on that thread through subOnUi / ftnOnUi.
''' </summary>
Public Class AppFixture
    Implements IDisposable
    Public Shared frmMain As Form

    Public Sub New()
        ' The runner runs in its own folder: the program's assemblies named by version-less
        ' references (the resource reader) come from the test output folder.
        Dim strFolder As String = Path.GetDirectoryName(GetType(AppFixture).Assembly.Location)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim strFile As String = Path.Combine(strFolder, New Reflection.AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(strFile), Reflection.Assembly.LoadFrom(strFile), Nothing)
            End Function
        Environment.CurrentDirectory = strFolder
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath("../../../../stubs/bin") & ":" & Environment.GetEnvironmentVariable("PATH"))
        File.Delete("TorreRio_Log.txt")
        Dim thMain As New Thread(Sub() My.MyApplication.Main(New String() {}))
        thMain.SetApartmentState(ApartmentState.STA)
        thMain.IsBackground = True
        thMain.Start()
        ' The start sequence ends by speaking "Ready".
        ftnWaitFor(Function() File.Exists("TorreRio_Log.txt") AndAlso ftnLog().Contains("Speech:  Ready"), 120)
        frmMain = Application.OpenForms("frmTorreRioTop")
    End Sub

    ''' <summary>
    ''' Ends the program as closing its window does, so its loops end with it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        boolSettingsChanged = False
        subOnUi(Sub() frmMain.Close())
        ' The API servers wait in Accept: a caller lets them see the shutdown and end.
        For Each intPort As Integer In {intRobot_Port + 100, intRobot_Port + 400}
            Using tcpCaller As New Net.Sockets.TcpClient("127.0.0.1", intPort)
            End Using
        Next
        ' Every loop ends by itself within a few seconds of the shutdown.
        Thread.Sleep(5000)
    End Sub

    Public Shared Function ftnLog() As String
        Using srLog As New StreamReader(New FileStream("TorreRio_Log.txt", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return srLog.ReadToEnd()
        End Using
    End Function

    Public Shared Function ftnWaitFor(ByVal ftnCondition As Func(Of Boolean), ByVal intSeconds As Integer) As Boolean
        Dim timeLimit As Date = Now.AddSeconds(intSeconds)
        Do Until ftnCondition()
            If Now > timeLimit Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Shared Sub subOnUi(ByVal subAction As Action)
        frmMain.Invoke(subAction)
    End Sub

    Public Shared Function ftnOnUi(Of T)(ByVal ftnAction As Func(Of T)) As T
        Return CType(frmMain.Invoke(ftnAction), T)
    End Function
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
