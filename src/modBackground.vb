' Runs a background monitor loop until boolShutDown is set. While tmiMoveInfo reports a move, it
' updates tbpBotPose from odometry every 50 ms, optionally refines it through ftnLocalizeRBPF_Top,
' and stops a non-turn move that runs too long. When the drive no longer reports moving, it
' records a HALT at the current pose.
Imports System.Threading

Namespace TorreRio
Module modBackground

	Public Class classBackground

		Public Sub subBackgroundMonitor()

			Try
				Thread.CurrentThread.Name = "threadBackground"
				Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
				While boolShutDown = False
					' The inner Try keeps one failed pass from ending the monitor loop.
					Try
					If tmiMoveInfo.boolBotIsMoving Then
						Do
							' Update bot pose based on odometry updates
							tbpBotPose = ftnLocalizeUsingOdometry(tbpBotPose)

							' Update SLAM Probability Map from Odometry Changes
							If boolSlam And tmiMoveInfo.boolBotIsMoving And boolLocalizationInProgress = False Then
								Dim boolRangeChanged As Boolean = False
								Dim sngDeltaRange As Single = 0
								tbpBotPose = ftnLocalizeRBPF_Top(tbpBotPose, boolRangeChanged, sngDeltaRange)
							End If

							Dim tmiCurrentMoveInfo As typeMoveInfo = ftnGetMoveInfo()
							' Handle Move Timeouts
							If tmiCurrentMoveInfo.boolBotIsMoving And
									    Not tmiCurrentMoveInfo.tomTypeOfMove = TypeOfMove.TURN And
									    ftnElapsedTimeS() > Math.Min(4 + 6 * sngBotLinearAccelerationTime +
									  4 * ftnDistanceBetweenLocations(tmiCurrentMoveInfo.tbpStartingPose.Location, tmiCurrentMoveInfo.tbpTargetPose.Location) / tmiCurrentMoveInfo.sngBotLinearVelocity * 0.3937, 15) Then
								boolStop = True
								frmDebug.subWriteLogs(ftnElapsedTimeS() & " ************************************************* subBackgroundMonitor: Move timeout ")
								tbpBotPose = ftnBotStop(tbpBotPose, intPowerStopped)
								subSpeak("play phrase 'ERROR! Move Timeout!'")
							End If

							subWait_ms(50)
							' Determine if the move is finished
						Loop Until InStr(ftnSendCommand("moving"), "False") <> 0 Or boolShutDown

						' Move is finished
						ftnSetMoveInfo(TypeOfMove.HALT, tbpBotPose, tbpBotPose, False, tmiMoveInfo.sngBotLinearVelocity)
					End If

					subWait_ms(550)
					Catch ex As Exception
						frmDebug.subWriteLogs(" EXCEPTION in subBackgroundMonitor :  " & ex.ToString)
						subWait_ms(550)
					End Try
				End While

			Catch ex As Exception
				' Only errors outside the loop land here, and they end the thread.
				frmDebug.subWriteLogs(" EXCEPTION in subBackgroundMonitor :  " & ex.ToString)
			End Try
		End Sub

	End Class
End Module
End Namespace
