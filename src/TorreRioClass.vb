' Declares the program's main window as a Windows Forms form, in the designer-maintained half of a
' partial class. It holds the form's cleanup routine and the controls and components behind its
' menus, tool strip, status strip, map picture box and marker picture boxes. Each control lives in
' a Friend WithEvents field, so handlers in the class can attach to it with Handles clauses.
' Cleanup runs through Dispose, which releases the component container and bmpMap before the base
' Form releases its window handle and child controls.
Imports System.Speech
Imports System.Threading

Namespace TorreRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure MyBase.Dispose still runs if disposing the container or
        ' bmpMap throws, so the form's window and child controls are released either way.
        Try
            ' disposing is True only when Dispose is called explicitly. A False value means the
            ' call came from finalization, when managed objects may already be finalized and must
            ' not be touched.
            If disposing AndAlso components IsNot Nothing Then
                ' Disposing the container disposes, in one call, every component that was
                ' registered with it.
                components.Dispose()
                ' bmpMap is released by hand here rather than through the container, and only
                ' under the same condition that guards the container.
                bmpMap.Dispose()
            End If
        Finally
            ' The base call comes last so the form's own resources are released after the fields
            ' above, and it runs whether or not the branch above was taken.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' MenuStrip1 hosts the top-level menus whose items follow. With WithEvents, assigning a new
    ''' instance to any of these fields detaches the Handles handlers from the old object and
    ''' attaches them to the new one.
    ''' </summary>
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    ''' <summary>
    ''' A ColorDialog returns a chosen colour through its Color property only when ShowDialog
    ''' reports OK. On Cancel the previous value stays in place.
    ''' </summary>
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents FileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents picStop As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' OpenFD and SaveFileDialog1 are modal: ShowDialog blocks the UI thread until the dialog
    ''' closes, and FileName is meaningful only when the result is OK.
    ''' </summary>
    Friend WithEvents OpenFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HelpToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' A ToolStripStatusLabel has no window of its own. Setting its Text from a background thread
    ''' must be marshalled through the form with Invoke or BeginInvoke, like any other control
    ''' update.
    ''' </summary>
    Friend WithEvents StatusDriving As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblupdnOrientation As System.Windows.Forms.Label
    Friend WithEvents mnuNewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMapLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLoadSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' A ContextMenuStrip appears only when it is assigned to a control's ContextMenuStrip property
    ''' or shown explicitly with Show at a screen point.
    ''' </summary>
    Friend WithEvents MapContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLocalizeContext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picDestination As System.Windows.Forms.PictureBox
    Friend WithEvents picBot As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A BackgroundWorker runs its DoWork handler on a thread-pool thread, so that handler must not
    ''' touch controls directly. When RunWorkerAsync is called from the UI thread, ProgressChanged
    ''' and RunWorkerCompleted are raised back on it. Calling RunWorkerAsync while IsBusy is True
    ''' throws an InvalidOperationException.
    ''' </summary>
    Friend WithEvents API_Thread As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnuVerboseLogFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLoadSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents picPause As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread through the message loop, so its handler
    ''' can update controls directly. A slow handler stalls the window and delays the next tick,
    ''' because ticks do not overlap.
    ''' </summary>
    Friend WithEvents timerWatchDog As System.Windows.Forms.Timer
    ''' <summary>
    ''' myMap is a PictureBox. When its Image is replaced, the old image is not disposed
    ''' automatically.
    ''' </summary>
    Friend WithEvents myMap As System.Windows.Forms.PictureBox
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocalize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSLAM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDock As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGridSize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUnits As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripComboBox sits inside the menu itself. Its SelectedIndexChanged event fires for
    ''' changes made in code as well as by the user.
    ''' </summary>
    Friend WithEvents mnuMapUnits As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuBotConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotSelect As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripMenuItem toggles its Checked state on click only when CheckOnClick is True.
    ''' Otherwise Checked changes only where code sets it, so choosing between items such as this
    ''' one and mnuRoboRealmBotSelected depends on the handlers setting the flags.
    ''' </summary>
    Friend WithEvents mnuER1Selected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableBumperSwitches As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableEvolutionIRs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdjustIR_Threshold As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableRangerAveraging As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRoboRealmBotSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBotIP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotPort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPassword As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBotDiameter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMovementAccuracy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMaxTravel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBotAcceleration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVelocity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAngularVelocity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAngularAcceleration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCameraResolution As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCameraFOV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCameraOffset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDockConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KinectConfigureToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCompass As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBotPose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowDebugGraphics As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSimulatedMovement As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecognitionTime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableLocalizationWhileMoving As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocalVideoDelay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllowRoboRealmToControlBot As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Menu items like this one carry on/off options in their Checked property, which code can read
    ''' at any time from the UI thread.
    ''' </summary>
    Friend WithEvents mnuMute As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewsURL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWeatherURL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPCVoice As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVoiceCommandEnable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRangers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnableRecognizerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableBotRCC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableLocalRCC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableLocalRR As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableYRotation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableGotAGlyph As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEnableAVM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRangeCalibration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogFileEnable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMidCourseCorrection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuXYMotion As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The order in which the fields are declared does not set the display order. Items appear in
    ''' the order they are added to their owning strip's Items collection.
    ''' </summary>
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton

    'reload the map from the hard drive constantly.  This is the proper place.

    Private tmcMouseDown As typeMapCoordinate


End Class

End Namespace
