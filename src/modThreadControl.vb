' Starts the program's background loops and brings events raised on their threads back onto the UI
' thread. subStartThreads puts each worker object in a WithEvents field, so the Handles clauses
' here receive its events, and then runs the object's loop on its own thread. API command and
' collision handlers call themselves again through Invoke on frmTorreRioTop, so parsing,
' responding and stopping the bot run on the UI thread. The command handlers set the
' boolAPIActivity flags and the timeout checks clear them, so a connection can only time out
' through repeated calls to those checks.
Imports TorreRio.modIF_ER1_AClient
Imports TorreRio.modIF_EV3_AServer
Imports TorreRio.modIF_Api1_Server
Imports TorreRio.modIF_Api2_Server
Imports TorreRio.modLocalRccClient
Imports TorreRio.modIF_GotAGlyph_AClient
Imports TorreRio.modIF_RoboRealm_AClient
Imports TorreRio.modLocalizeMovingVisual
Imports TorreRio.modCourseCorrection
Imports TorreRio.modPreventCollisions
Imports TorreRio.modImageRecognition
Imports TorreRio.modKinect

Namespace TorreRio
Public Module modThreadControl
    ''' <summary>
    ''' Both flags start True, so the first timeout check after startup never fires; after that
    ''' check the flag is False until a command arrives.
    ''' </summary>
    Private boolAPIActivity1 As Boolean = True
    Private boolAPIActivity2 As Boolean = True
    Private WithEvents classNewER1Client As classER1Client
    Private WithEvents classNewAPI1Server As classAPI1Server
    ''' <summary>
    ''' Raised on the API 1 server's thread. A False argument is ignored.
    ''' </summary>
    Public Sub evntAPI_evntAPICommandReceived(ByVal boolAPICommandReceived As Boolean) Handles classNewAPI1Server.evntAPICommandReceived
        If boolAPICommandReceived Then
            APICommandReceived()
        End If
    End Sub
    Public Sub APICommandReceived()
        On Error Resume Next
        ' Invoke runs this again on the UI thread and blocks the caller until it returns. Once
        ' boolShutDown is set, neither branch does anything. The server's thread has a hidden copy
        ' of frmTorreRioTop of its own: the shown window is found among the open forms.
        If Application.OpenForms("frmTorreRioTop").InvokeRequired And Not boolShutDown Then
            Dim d As New DelegateevntAPI(AddressOf APICommandReceived)
            Application.OpenForms("frmTorreRioTop").Invoke(d)
        Else
            If Not boolShutDown Then
                boolAPIActivity1 = True
                API1ParseAndRespond()
            End If
        End If
    End Sub
    Public Delegate Sub DelegateevntAPI()
    Private WithEvents classNewAPI2Server As classAPI2Server
    Public Sub evntAPI_evntAPI2CommandReceived(ByVal boolAPICommandReceived As Boolean) Handles classNewAPI2Server.evntAPICommandReceived
        If boolAPICommandReceived Then
            API2CommandReceived()
        End If
    End Sub
    ''' <summary>
    ''' Follows the same pattern as APICommandReceived, but with its own delegate and activity flag,
    ''' so the two API connections time out independently.
    ''' </summary>
    Public Sub API2CommandReceived()
        On Error Resume Next
        ' VB's And evaluates both sides. If the form is not open, the lookup returns Nothing and
        ' the resulting error is skipped by On Error Resume Next, so nothing runs.
        If Application.OpenForms("frmTorreRioTop").InvokeRequired And Not boolShutDown Then
            Dim d As New DelegateevntAPI2(AddressOf API2CommandReceived)
            Application.OpenForms("frmTorreRioTop").Invoke(d)
        Else
            If Not boolShutDown Then
                boolAPIActivity2 = True
                API2ParseAndRespond()
            End If
        End If
    End Sub
    Public Delegate Sub DelegateevntAPI2()
    Private WithEvents classNewLocalRccClient As classLRCCClient
    Private WithEvents classNewGotAGlyphClient As classGotAGlyphClient
    Private WithEvents classNewRoboRealmClient As classRoboRealmClient

    Private LocalizeMovingVisualMainThread As Threading.Thread
    Private WithEvents classNewLocalizeMovingVisual As classLocalizeMovingVisual
    Public Delegate Sub DelegateevntLocalizeMoving()
    Private CourseCorrectionThread As Threading.Thread
    Private WithEvents evntCourseCorrection As classCourseCorrection
    Public Delegate Sub DelegateevntCourseCorrection()
    Private WithEvents classNewObstacleMoving As classObstacleMoving
    ''' <summary>
    ''' Raised on the collision-prevention thread. It only forwards the call, so the stop itself
    ''' happens on the UI thread.
    ''' </summary>
    Public Sub subCollisionPredictedTop() Handles classNewObstacleMoving.evntCollisionPredicted
        subCollisionPredicted()
    End Sub
    Public Sub subCollisionPredicted()
        On Error Resume Next
        ' Unlike the API handlers, this tests the default frmTorreRioTop instance rather than the
        ' open-forms list, and it does not check boolShutDown.
        If frmTorreRioTop.InvokeRequired Then
            Dim d As New DelegateevntCollisionPredicted(AddressOf subCollisionPredicted)
            frmTorreRioTop.Invoke(d)
        Else
            ' Nothing happens unless the bot is moving. boolCollisionPredicted is True only while
            ' ftnBotStop runs, so code reached from that call can tell the stop came from a
            ' predicted collision. The pose given to ftnBotStop is the dead-reckoning result from
            ' tbpBotPose and tbpTargetPoseGlobal.
            If boolBotIsMoving Then
                boolCollisionPredicted = True
                ftnBotStop(ftnLocalizeUsingDeadReckoning(tbpBotPose, 0, tbpTargetPoseGlobal))
                boolCollisionPredicted = False
            End If
        End If
    End Sub
    Public Delegate Sub DelegateevntCollisionPredicted()
    Private WithEvents classNewAddImageToQueue As classAddImageToQueue
    Private WithEvents classNewKinect As classKinect

    Public Sub subCheckForAPITimeout1()
        subDoEventsIfMainThread()
        ' Example with checks five seconds apart: a command at 2 s keeps the check at 5 s quiet,
        ' but no command between 5 s and 10 s makes the check at 10 s time out. It then sets
        ' intApiUncertainty to 9999 and refreshes the status line.
        If classAPI1Server.Connected And Not boolAPIActivity1 Then
            intApiUncertainty = 9999
            modIF_Api1_Server.subAPITimeout()
            frmDebug.subWriteLogs(Color.DarkGray, " $$$$$$$$######################################## API 1 TIMEOUT = ")
            frmTorreRioTop.subUpdateStatusLine()
            subDoEventsIfMainThread()
        End If
        ' Clearing the flag after every check means a connection times out when no command
        ' arrives between two consecutive calls.
        boolAPIActivity1 = False
    End Sub

    ''' <summary>
    ''' Mirrors subCheckForAPITimeout1 for the second server, except that it does not call
    ''' subDoEventsIfMainThread before testing the flag.
    ''' </summary>
    Public Sub subCheckForAPITimeout2()
        If classAPI2Server.Connected And Not boolAPIActivity2 Then
            intApiUncertainty = 9999
            modIF_Api2_Server.subAPITimeout()
            frmDebug.subWriteLogs(Color.DarkGray, " $$$$$$$$######################################## API 2 TIMEOUT = ")
            frmTorreRioTop.subUpdateStatusLine()
            subDoEventsIfMainThread()
        End If
        boolAPIActivity2 = False
    End Sub

    ''' <summary>
    ''' Starts the background loops once settings and the map are loaded. Each loop ends by itself
    ''' once boolShutDown is set; as background threads they also end with the program. The
    ''' WithEvents variables are set first, so their Handles clauses bind.
    ''' </summary>
    Public Sub subStartThreads()
        classNewER1Client = New classER1Client
        ftnStartThread(AddressOf classNewER1Client.subMain)
        classNewAPI1Server = New classAPI1Server
        ' Both API servers' subMain is reached through the class name, so it is Shared. The
        ' instance fields exist so that the Handles clauses have an object to bind to.
        ftnStartThread(AddressOf classAPI1Server.subMain)
        classNewAPI2Server = New classAPI2Server
        ftnStartThread(AddressOf classAPI2Server.subMain)
        classNewLocalRccClient = New classLRCCClient
        ftnStartThread(AddressOf classNewLocalRccClient.subMain)
        ' The classRccClient and classBackground objects are never stored, so no handler in this
        ' module receives their events.
        ftnStartThread(AddressOf (New classRccClient).subMain)
        classNewGotAGlyphClient = New classGotAGlyphClient
        ftnStartThread(AddressOf classNewGotAGlyphClient.subMain)
        classNewRoboRealmClient = New classRoboRealmClient
        ftnStartThread(AddressOf classNewRoboRealmClient.MainRoboRealm)
        classNewAddImageToQueue = New classAddImageToQueue
        ftnStartThread(AddressOf classNewAddImageToQueue.subGetMoreRecognizedImages)
        classNewLocalizeMovingVisual = New classLocalizeMovingVisual
        ' Only the localization and course-correction threads are kept in fields; the other Thread
        ' objects returned by ftnStartThread are discarded.
        LocalizeMovingVisualMainThread = ftnStartThread(AddressOf classNewLocalizeMovingVisual.subLocalizeWhileMovingVisual_Top)
        evntCourseCorrection = New classCourseCorrection
        CourseCorrectionThread = ftnStartThread(AddressOf evntCourseCorrection.subCourseCorrection_Top)
        classNewObstacleMoving = New classObstacleMoving
        ftnStartThread(AddressOf classNewObstacleMoving.subPreventCollisions)
        ftnStartThread(AddressOf (New classBackground).subBackgroundMonitor)
        ' Both scan-vector loops are Shared members of classGetScanVectors, so no instance is
        ' created.
        ftnStartThread(AddressOf classGetScanVectors.subGetKinectScanVectors)
        ftnStartThread(AddressOf classGetScanVectors.subGetURGScanVectors)
    End Sub

    ''' <summary>
    ''' Each thread starts as soon as it is made, in the order subStartThreads calls this, so
    ''' earlier loops can already run before later worker objects exist.
    ''' </summary>
    Private Function ftnStartThread(ByVal thsLoop As Threading.ThreadStart) As Threading.Thread
        ftnStartThread = New Threading.Thread(thsLoop)
        ftnStartThread.IsBackground = True
        ftnStartThread.Start()
    End Function
End Module
End Namespace
