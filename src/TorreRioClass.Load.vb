Option Explicit On

Imports Emgu.CV
Imports Emgu.CV.UI
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Util
Imports Emgu.CV.ML
Imports Phidget21

Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Event Handling Subroutine - Manual Control (Joystick,KeyBoard,Mouse,Voice)"

#End Region

#Region "Global Declarations"
    ''' <summary>
    ''' Loaded while the form is constructed, before the Load handler and its On Error run, so a
    ''' missing map file fails construction; Image.FromFile also keeps the file locked while the
    ''' image lives.
    ''' </summary>
    Public imgMap As Image = Image.FromFile("TorreRio_Map.bmp")

    Public boolMouseDown As Boolean = False '(+) Used to detect a Mouse Events in mapMain 
    Public boolSettingsChangedTemp As Boolean = False
    Public boolPlaceBot As Boolean = False ' Place the bot
    Public boolPlaceDestination As Boolean = False
    Public boolRedrawInProgress As Boolean = False
    Public boolManualControl As Boolean = False

#End Region

#Region "Form Handlers"
#Region "Default - Loading Program "
    ''' <summary>
    ''' A failing step is logged, reported and skipped, and loading carries on, so later steps
    ''' may run with settings or threads only partly set up.
    ''' </summary>
    Private Sub subTorreRioLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Catch Application Exception 
        On Error GoTo LoadError

        'ERROR MESSAGE SOURCE
        Dim f As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo("TorreRio_Log.txt")
        ' Dir returns an empty string when the log is missing; f.Length is read only inside this
        ' branch because FileInfo.Length throws for a file that does not exist.
        If Dir("TorreRio_Log.txt") <> "" Then
            ' Threshold is 10,000,000 bytes; the log is only warned about here, never trimmed or
            ' replaced.
            If f.Length > 10000000 Then
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in  TorreRio_Log.txt is growing excessively large.  Please start a new log file")
            End If

        Else

        End If


        'INITIAL DECLARATIONS
        'Additional Menu Options & Defaults
        mnuMapUnits.Items.Add("inch")
        mnuMapUnits.Items.Add("cm")

        'Load Saved Settings
        Call modSettings.LoadSettings("TorreRio_Settings.xml")
          
        'Initiate threads for streaming data.
        '   -> Set Routine Phidgets AudioDevice
        Call modThreadControl.Start_Threads()

        Call subOpenMap("TorreRio_Map.bmp")

        'Display Versioning Information
        Me.Text = "TORRERIO       (" & My.Application.Info.Version.ToString(3) & ")"

        StatusDriving.ForeColor = Color.Black

        'Redraw Annotation on PB Main
        Call subRedraw(tbpBotPose)

        'Do any Pending Events
        Application.DoEvents()
        Exit Sub

LoadError:
        frmDebug.subWriteLogs(Color.Red, " EXCEPTION in subTorreRioLoad: " & Information.Err.Description)
        MsgBox("Error while loading TorreRio: " & Information.Err.Description, MsgBoxStyle.Exclamation)
        Resume Next

    End Sub
#End Region

#End Region

#Region "Manual Control - Grid Settings"
    ''' <summary>
    ''' Fills the sine and cosine tables so angles can be looked up at 0.1 degree steps instead of
    ''' calling Math.Sin and Math.Cos each time.
    ''' </summary>
    Public Sub subGenerateTrigTable()
        Dim intCount As Int16

        ' Index is tenths of a degree: 0 to 3600 inclusive gives 3601 entries, so both tables need
        ' at least that many elements (e.g. 45.5 degrees is index 455).
        For intCount = 0 To 3600
            ' VB's "/" returns a Double, so 455 / 10 stays 45.5; integer division would drop the
            ' tenths.
            sngSineLookupTable(intCount) = CSng(Math.Sin(ftnDegreeToRadian(intCount / 10)))
            sngCoSineLookupTable(intCount) = CSng(Math.Cos(ftnDegreeToRadian(intCount / 10)))
        Next

    End Sub


#End Region


End Class
End Namespace
