' Converts recognizer results from the RR server into landmark data. GetFiducials parses a flat
' comma-separated list into the caller's array of recognized images. ftnGetAVMResponse builds a
' text reply with one "object" line per detected object. Both fetch raw values through
' ftnGetVariableFromRR and scale range by sngCameraFOV. With On Error Resume Next, any failing
' statement is skipped and execution continues.
Option Explicit On
Imports System.Net.Sockets
Imports System.Math
Imports TorreRio.modPublicDeclarations
Imports TorreRio.modUtilities

Namespace TorreRio
Module modLocalizeRR
    ''' <summary>
    ''' The array needs room for one slot past the last match, because an empty Name is written
    ''' there to mark the end of the list.
    ''' </summary>
    Public Sub GetFiducials(ByRef tirFiducials() As typeImageRecognized)
        On Error Resume Next

        Dim intX As Integer
        Dim intY As Integer
        Dim sngScaleFactor As Single

        sngScaleFactor = 1

        Dim strFiducials As String
        strFiducials = ftnGetVariableFromRR("FIDUCIALS")
        Dim strFiducialsPath As String
        strFiducialsPath = ftnGetVariableFromRR("FIDUCIALS_PATH")
        Dim words As String() = strFiducials.Split(New Char() {","c})
        Dim i As Integer
        Dim intSlot As Integer

        tirFiducials(0).Name = ""
        If words.Length > 0 Then
            ' Each record is 17 fields, and integer division drops a trailing partial record; for
            ' example, 35 fields give 2 records.
            For i = 0 To words.Length \ 17 - 1
                Call subDoEventsIfMainThread()
                intY = 0
                intX = 0
                ' Fields 15 and 16 give the start position and length that Mid uses to cut this
                ' record's name out of strFiducialsPath.
                intY = CType(words((i * 17) + 15), Integer)
                intX = CType(words((i * 17) + 16), Integer)

                ' A record whose start or length is zero is skipped and does not use a slot.
                If intY > 0 And intX > 0 Then
                    tirFiducials(intSlot).Name = Mid(strFiducialsPath, intY, intX)
                    tirFiducials(intSlot).Name = tirFiducials(intSlot).Name.Replace("\", "")
                    tirFiducials(intSlot).Name = tirFiducials(intSlot).Name.Replace(".gif", "")
                    tirFiducials(intSlot).Name = tirFiducials(intSlot).Name.Replace("gif" & Chr(16) & Chr(16), "")
                    ' The pixel X is the average of fields 1, 3, 5 and 7.
                    tirFiducials(intSlot).intPixelX = CType((CType(words((i * 17) + 1), Short) + CType(words((i * 17) + 3), Short) + CType(words((i * 17) + 5), Short) + CType(words((i * 17) + 7), Short)) / 4, Short)
                    ' Range falls as field 11 grows; for example, field 11 = 100 with a 42 FOV
                    ' gives 2442/100*42/42 = 24.42.
                    tirFiducials(intSlot).Range = 2442 / CType(words((i * 17) + 11), Short) * 42 / sngCameraFOV
                    tirFiducials(intSlot).sngYRotation = CType(CType(words((i * 17) + 13), Single), Single)
                    tirFiducials(intSlot + 1).Name = ""
                    intSlot = intSlot + 1
                    Call subDoEventsIfMainThread()
                End If
            Next
        End If
    End Sub

    Function ftnGetAVMResponse() As String
        On Error Resume Next
        Dim sngScaleFactor As Single
        sngScaleFactor = 1

        Dim intNumberOfObjects As Integer
        intNumberOfObjects = CType(Val(ftnGetVariableFromRR("NV_OBJECTS_TOTAL")), Integer)
        ftnGetAVMResponse = ""

        If intNumberOfObjects > 0 Then
            Dim intAVMNum As Integer
            Dim sngRange As Single

            Dim strArrObjIdx As String, strArrObjRecX As String, strArrObjRecH As String, strArrObjRecW As String
            strArrObjIdx = ftnGetVariableFromRR("NV_ARR_OBJ_IDX")
            Dim strIdxs As String() = strArrObjIdx.Split(New Char() {","c})

            strArrObjRecX = ftnGetVariableFromRR("NV_ARR_OBJ_RECT_X")
            Dim strRecXs As String() = strArrObjRecX.Split(New Char() {","c})

            strArrObjRecW = ftnGetVariableFromRR("NV_ARR_OBJ_RECT_W")
            Dim strRecWs As String() = strArrObjRecW.Split(New Char() {","c})

            strArrObjRecH = ftnGetVariableFromRR("NV_ARR_OBJ_RECT_H")
            Dim strRecHs As String() = strArrObjRecH.Split(New Char() {","c})

            ' Each split array must hold at least intNumberOfObjects entries.
            For intAVMNum = 0 To intNumberOfObjects - 1
                'Get the AVM Tag

                ftnGetAVMResponse = ftnGetAVMResponse & "object ""AVM_" & strIdxs(intAVMNum) & """ 10 30 "
                ' The horizontal center is rect X plus half the width; for example, X=100 and W=40
                ' give 120.
                ftnGetAVMResponse = ftnGetAVMResponse & (CType(strRecXs(intAVMNum), Short) + Val(strRecWs(intAVMNum)) / 2).ToString & " 100 "
                ' The range divides the correction factor for this object index by width plus
                ' height.
                sngRange = intRangeCorrectionFactor(CType(Val(strIdxs(intAVMNum)), Integer)) / (Val(strRecWs(intAVMNum)) + Val(strRecHs(intAVMNum)))
                sngRange = sngRange * 1000 / sngCameraFOV
                ftnGetAVMResponse = ftnGetAVMResponse & (sngRange).ToString & vbCrLf
            Next
        End If

    End Function

End Module
End Namespace
