' Downloads a file from a device into a caller-supplied stream while showing a progress bar. On
' load, the form starts a background worker. The worker sends a read request and then polls the
' connection, writing each packet's payload to the stream until an end marker arrives. It resends
' the request from the current offset after a timeout, and gives up after three timeouts.
' Progress, errors and completion go back to the UI thread through the worker's events, and the
' form closes itself when the worker finishes.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.Pribero.Devices
Imports System.IO
Imports System.ComponentModel
Imports WindowsApplication1.Pribero.Connections

Public Class frmFileProgress

    Private currentDevice As IDevice

    Private myStream As Stream
    Private myFilename As String
    Private myFileSize As ULong

    Private progress As Double
    Private currentIndex As ULong
    Private bCancel As Boolean = False

    Private Declare Function ShowScrollBar Lib "user32" _
      (ByVal hwnd As IntPtr, ByVal wBar As Int32, _
      ByVal bShow As Boolean) As Integer

    ''' <summary>
    ''' Device, Stream, Filename and FileSize must all be set before the form is shown, because Load
    ''' starts the download at once and the worker thread reads them.
    ''' </summary>
    Friend Property Device() As IDevice
        Get
            Return currentDevice
        End Get
        Set(value As IDevice)
            currentDevice = value
        End Set
    End Property

    Friend Property Stream() As Stream
        Get
            Return myStream
        End Get
        Set(value As Stream)
            myStream = value
        End Set
    End Property

    Friend Property Filename() As String
        Get
            Return myFilename
        End Get
        Set(value As String)
            myFilename = value
        End Set
    End Property

    Friend Property FileSize() As ULong
        Get
            Return myFileSize
        End Get
        Set(value As ULong)
            myFileSize = value
        End Set
    End Property

    Private Sub frmFileProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The bar runs from 0 to 100 to match the whole-number percentages that DoWork
            ' reports.
            ProgressBar1.Maximum = 100  'initialize the progress bar
            bgWorker.RunWorkerAsync()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub bgWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker.DoWork
        Dim Index As UInteger = 0
        Dim temp(10000) As Byte
        Dim temp2 As Byte
        Dim lastpercent As Integer = 0
        Dim currentPercent As Integer = 0
        Dim myTimer As New Stopwatch
        Dim Remaining As UInteger = FileSize
        Dim errCount As Integer = 0
        Dim cmd As String = ""
        Dim ChunkSize As String = CStr(5000)
        Dim ErrLimit As Integer = 3
        ' The timeout counts from the last data received, not from the request, because the
        ' stopwatch restarts on every read.
        Dim Timeout As Integer = 10000   'set the timeout to 10 seconds
        Dim tx As Byte()
        Dim Avail As Integer = 0
        Dim i As Integer = 0
        Dim transferDone As Boolean = False
        Dim headerIsOK As Integer = 0
        Dim headerData As Integer = 0
        Dim headerSeq As Integer = 0


        Try

            Do While transferDone = False
                If Remaining < CDbl(ChunkSize) Then ChunkSize = CStr(Remaining)
                ' A retry asks again from the first byte not yet written.
                Index = CUInt(i)
                ' The request names the file, the byte offset to start from and the total size,
                ' separated by spaces and sent as ASCII.
                cmd = "ud_read " & Filename & " " & Index.ToString & " " & FileSize.ToString
                tx = New Byte(cmd.Length - 1) {}
                tx = System.Text.Encoding.ASCII.GetBytes(cmd)
                CType(currentDevice.Connection, IConnectionIO).Write(tx, 0, tx.Count)
                myTimer.Restart()

                Do While transferDone = False
                    ' errCount is never reset when data arrives, so it counts timeouts over the
                    ' whole transfer, and the third one ends it at the check after this loop.
                    If myTimer.ElapsedMilliseconds > Timeout Then
                        errCount = errCount + 1
                        Exit Do   'exit the wait loop
                    End If

                    Avail = CType(currentDevice.Connection, IConnectionIO).Available
                    If Avail > 0 Then
                        myTimer.Restart()
                        temp = New Byte(Avail - 1) {}
                        ' Each read is handled as one packet: its first four bytes are compared
                        ' with the marker values, and the sequence and length fields are read at
                        ' fixed offsets in this buffer.
                        CType(currentDevice.Connection, IConnectionIO).Read(temp, 0, Avail)

                        If Avail >= 4 Then
                            headerIsOK = System.BitConverter.ToInt32(temp, 0)  'check for the packet header
                        Else
                            headerIsOK = 0
                        End If
                        If headerIsOK = 389154056 AndAlso Avail >= 16 Then
                            'get the sequence number and length from the packet
                            headerSeq = System.BitConverter.ToInt32(temp, 8) 'sequence number
                            headerData = System.BitConverter.ToInt32(temp, 12) 'length
                            ' Payload is written only when the stated length fits in the bytes
                            ' read. With Avail 116, a length of 100 writes bytes 16 to 115 and
                            ' moves i on by 100. A length of 101 is dropped and i stays the same.
                            If headerData >= 0 AndAlso headerData <= Avail - 16 Then
                                myStream.Write(temp, 16, headerData)
                                i = i + headerData
                            End If
                        End If
                        ' The end marker is tested on the same first four bytes, so a read that
                        ' starts with it finishes the transfer even with no payload.
                        If headerIsOK = 1701736260 Then   'This checks for the end marker - meaning this is the end of the file transfer
                            transferDone = True
                        End If
                    End If

                    'update the progress bar
                    currentPercent = CInt((CDbl(i) / CDbl(FileSize)) * 100)
                    ' The percentage is bytes written over FileSize, so 2500 of 10000 gives 25. A
                    ' FileSize of zero makes CInt throw; the Catch logs and rethrows it.
                    If currentPercent > lastpercent Then
                        ' Only rising values are reported, so the UI thread gets at most one
                        ' update per percentage step.
                        bgWorker.ReportProgress(currentPercent)
                        lastpercent = currentPercent
                    End If

                Loop

                ' If the wait loop ended by timeout and the limit is not reached, the outer loop
                ' resends the request from offset i.
                If Not transferDone AndAlso errCount >= ErrLimit Then
                    Throw New TimeoutException("No response from device after " & ErrLimit.ToString & " attempts.")
                End If

                'cancel the background thread (if selected by user)
                If bgWorker.CancellationPending Then
                    Exit Do
                End If

            Loop

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' Rethrowing hands the exception to RunWorkerCompleted as e.Error, which shows it and
            ' aborts the dialog.
            Throw
        Finally
            ' The stream is closed on every exit path, so the caller gets it back closed whether
            ' the transfer finished, was cancelled or failed.
            myStream.Close()
        End Try
    End Sub

    Private Sub bgWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker.ProgressChanged
        Try
            ' This handler runs on the UI thread, so the bar can be set directly.
            ProgressBar1.Value = e.ProgressPercentage
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub bgWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker.RunWorkerCompleted
        ' This runs on the UI thread after DoWork ends, by end marker, cancel or error. An error
        ' is shown and DialogResult set to Abort before closing.
        If e.Error IsNot Nothing Then
            Me.DialogResult = DialogResult.Abort
            MsgBox(e.Error.Message)
        End If
        Me.Close()   'close the dialog when done
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' CancelAsync only sets CancellationPending. The form closes through RunWorkerCompleted
        ' once DoWork returns.
        bgWorker.CancelAsync()
    End Sub

End Class
