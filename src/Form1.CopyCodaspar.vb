' Copies a device configuration file from a shared source folder into a folder for each serial
' number, then returns that folder's path. All paths are built under the parent of the
' application's own directory. CopyCodasparToFolder gets the folder names and the source file name
' from the entry in myDevices whose first serial number matches, read through Pribero.IWelrovan.
' The two CopyCodasparToFolderOld overloads instead map a model name to a folder through a fixed
' table. Each method creates the destination folder if needed and copies only when no codaspar.bin
' is already there. Each writes its log lines through logText and SaveToLogFile, and returns "" if
' an exception is thrown.
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Timers.Timer
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the destination folder for the device with this serial number, "-1" when no device
    ''' in myDevices matches, or "" when anything throws. For example, with the application in
    ''' R\bin, an AppDirectory of "A" and serial "123", the result is R\A\123.
    ''' </summary>
    Private Function CopyCodasparToFolder(ByVal mySerialNumber As String) As String
        Try
            Dim defaultCodaspar As String = "codaspar.bin"
            Dim strAppDirectory As String
            Dim myroot_Codaspar As DirectoryInfo
            ' If the application lives in R\bin, rootPath becomes R. At a drive root GetParent
            ' gives Nothing, so FullName throws and the Catch returns "".
            myroot_Codaspar = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            Dim rootPath As String
            rootPath = myroot_Codaspar.FullName
            Dim CodasparSource As String
            Dim CodasparDestination As String
            Dim strCodasparDirectory As String
            CodasparDestination = ""
            'Find the destination app
            For Each d In myDevices
                ' Only the first entry of the device's SerialNumber is compared, and the first
                ' matching device wins because of Exit For.
                If (d.Value.SerialNumber(0) = mySerialNumber) Then
                    strAppDirectory = CType(d.Value, Pribero.IWelrovan).AppDirectory 'ie model and class MyApp.vb
                    ' Besides the locals, this loop also sets WelrovanAppName, which is not
                    ' declared here, for the matched device.
                    WelrovanAppName = CType(d.Value, Pribero.IWelrovan).WelrovanAppName
                    strCodasparDirectory = CType(d.Value, Pribero.IWelrovan).CodasparDirectory 'all subfolders of Wincoda that contain the compiled codaspar
                    defaultCodaspar = CType(d.Value, Pribero.IWelrovan).DefaultCodasparFilename
                    Exit For
                End If
            Next

            ' strAppDirectory is never assigned when no device matches. In Visual Basic, Nothing =
            ' "" is True, so an unmatched serial number lands here.
            If (strAppDirectory = "") Then
                Return "-1"
            End If
            ' The source folder holds the file named by DefaultCodasparFilename. The destination
            ' adds the serial number so that devices sharing an AppDirectory each get their own
            ' copy.
            CodasparSource = rootPath & "\" & strCodasparDirectory
            CodasparDestination = rootPath & "\" & strAppDirectory & "\" & mySerialNumber
            If System.IO.Directory.Exists(CodasparDestination) = False Then
                ' CreateDirectory also creates any missing parent folders, such as the
                ' AppDirectory level itself.
                System.IO.Directory.CreateDirectory(CodasparDestination)
            End If
            'Copy the codaspar to the application directory, useful for mulitple installations
            If (System.IO.File.Exists(CodasparDestination & "\codaspar.bin") = False) Then
                ' Logging before the copy means a failing FileCopy still leaves the attempted
                ' source and destination in the log, ahead of the error entry.
                logText = "Source: " & CodasparSource & "\" & defaultCodaspar & "  Destination: " & CodasparDestination & "\codaspar.bin"
                SaveToLogFile(logFileName, logText)
                ' Whatever the source file is called, the copy is always named codaspar.bin. A
                ' file already at the destination is left as it is and not overwritten.
                FileCopy(CodasparSource & "\" & defaultCodaspar, CodasparDestination & "\codaspar.bin")
            End If
            Return CodasparDestination
        Catch ex As Exception
            ' The log records the failing method's name, the message and the stack trace, so
            ' failures show up only in the log file.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' "" for a failure differs from "-1" for an unknown serial number, so a caller can
            ' tell the two apart.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Works like CopyCodasparToFolder, but picks the source folder from the model name instead of
    ''' the device list, and uses the device folder itself as the parent of the serial-number
    ''' folder.
    ''' </summary>
    Private Function CopyCodasparToFolderOld(ByVal modelName As String, ByVal SerialNumer As String) As String
        Try
            Dim strCodasparFilename As String = "codaspar.bin"
            Dim strDeviceName As String
            ' Get a DirectoryInfo object for the root directory.
            Dim myroot_Codaspar As DirectoryInfo
            myroot_Codaspar = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            Dim rootPath As String
            rootPath = myroot_Codaspar.FullName
            Dim CodasparSource As String
            Dim CodasparDestination As String
            ' DI-188, DI-710, DI-718 and DI-245 share newsk710\drivers, each with its own source
            ' file name. Every other listed model copies the file named codaspar.bin from its
            ' mapped folder. Several models share 4x08 or 4x08E, so they read the same source file
            ' but still get separate destinations by serial number.
            Select Case modelName
                Case "DI-188"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas188.bin" 'default file name in the Codaspar directory
                Case "DI-710"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas710.bin"
                Case "DI-718"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas718.bin" 'default file name in the Codaspar directory
                Case "DI-245"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas245.bin" 'default file name in the Codaspar directory

                Case "DI-1100"
                    strDeviceName = "1100"
                Case "DI-1110"
                    strDeviceName = "1110"
                Case "DI-1120"
                    strDeviceName = "1120"
                Case "DI-2008"
                    strDeviceName = "2008"
                Case "DI-2104"
                    strDeviceName = "2104"
                Case "DI-2108"
                    strDeviceName = "2108"
                Case "DI-2160"
                    strDeviceName = "2160"
                Case "DI-2108P"
                    strDeviceName = "2108P"
                Case "DI-4008"
                    strDeviceName = "4x08"
                Case "DI-4108"
                    strDeviceName = "4x08"
                Case "DI-1210"
                    strDeviceName = "1210"
                Case "DI-4785"
                    strDeviceName = "4x08"
                Case "DI-4718BX"
                    strDeviceName = "4x08"
                Case "DI-5108"
                    strDeviceName = "4x08"
                Case "DI-4208"
                    strDeviceName = "4x08"
                Case "DI-4710"
                    strDeviceName = "4710"
                Case "DI-4718"
                    strDeviceName = "4x08"
                Case "DI-4730"
                    strDeviceName = "4x08"
                Case "DI-1100E"
                    strDeviceName = "1100E"
                Case "DI-1110E"
                    strDeviceName = "1110E"
                Case "DI-1120E"
                    strDeviceName = "1120E"
                Case "DI-2008E"
                    strDeviceName = "2008E"
                Case "DI-2108E"
                    strDeviceName = "2108E"
                Case "DI-2108PE"
                    strDeviceName = "2108PE"
                Case "DI-4008E"
                    strDeviceName = "4x08E"
                Case "DI-4108E"
                    strDeviceName = "4x08E"
                Case "DI-1210E"
                    strDeviceName = "1210E"
                Case "DI-4785E"
                    strDeviceName = "4x08E"
                Case "DI-4718BXE"
                    strDeviceName = "4x08E"
                Case "DI-5108E"
                    strDeviceName = "4x08E"
                Case "DI-4208E"
                    strDeviceName = "4x08E"
                Case "DI-4710E"
                    strDeviceName = "4x08E"
                Case "DI-4718E"
                    strDeviceName = "4x08E"
                Case "DI-4730E"
                    strDeviceName = "4x08E"
                Case Else
                    ' Unlisted models use the text after the first "-", so "DI-9999" gives "9999".
                    ' With no "-", IndexOf returns -1 and the whole name is kept.
                    strDeviceName = modelName.Substring(modelName.IndexOf("-") + 1)
            End Select
            ' The source path keeps any \drivers part, because that is where the files for the
            ' newsk710 models are looked up.
            CodasparSource = rootPath & "\" & strDeviceName
            '
            'Verify the path in question and correct if necessary
            iTemp = strDeviceName.IndexOf("\drivers")
            ' For "newsk710\drivers", IndexOf finds "\drivers" at position 8, so the destination
            ' base becomes "newsk710". The result is root\newsk710\serial, while the source is
            ' still root\newsk710\drivers.
            If iTemp >= 0 Then
                strDeviceName = strDeviceName.Substring(0, iTemp)
            End If
            CodasparDestination = rootPath & "\" & strDeviceName & "\" & SerialNumer
            If System.IO.Directory.Exists(CodasparDestination) = False Then
                System.IO.Directory.CreateDirectory(CodasparDestination)
            End If
            'Copy the codaspar to the application directory, useful for mulitple installations
            If (System.IO.File.Exists(CodasparDestination & "\codaspar.bin") = False) Then
                ' A model-specific source name such as codas710.bin is copied under the name
                ' codaspar.bin. The copy is skipped when that file already exists.
                FileCopy(CodasparSource & "\" & strCodasparFilename, CodasparDestination & "\codaspar.bin")
            End If
            ' This line is written after the copy step whether or not a copy took place, and only
            ' if nothing before it threw.
            logText = "Copy codarpar source: " & CodasparSource & "   destination: " & CodasparDestination
            SaveToLogFile(logFileName, logText)
            ' On success the method returns the serial-number folder. Any exception above skips to
            ' the Catch and returns "" instead.
            Return CodasparDestination
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same mapping as the two-argument overload.
    ''' </summary>
    Private Function CopyCodasparToFolderOld(ByVal modelName As String, ByVal SerialNumer As String, ByVal CommPort As Byte) As String
        'Some device folders in Codasparf do not conform to the model names,
        'otherwise the name should match at least the first characters.
        Try
            ' Starts as codaspar.bin and changes only for the four newsk710 models in the table
            ' below.
            Dim strCodasparFilename As String = "codaspar.bin"
            Dim strDeviceName As String
            ' Get a DirectoryInfo object for the root directory.
            Dim myroot_Codaspar As DirectoryInfo
            ' Takes the parent of the application directory as the root, exactly as the other two
            ' methods do, so all three build paths under the same base.
            myroot_Codaspar = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            Dim rootPath As String
            rootPath = myroot_Codaspar.FullName
            Dim defaultCodaspar As String
            Dim CodasparSource As String
            Dim CodasparDestination As String
            ' Uses the same model-to-folder table as the two-argument overload. A change to one
            ' table has to be made in the other to keep them matching.
            Select Case modelName
                Case "DI-188"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas188.bin" 'default file name in the Codaspar directory
                Case "DI-710"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas710.bin"
                Case "DI-718"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas718.bin" 'default file name in the Codaspar directory
                Case "DI-245"
                    strDeviceName = "newsk710\drivers"
                    strCodasparFilename = "codas245.bin" 'default file name in the Codaspar directory

                Case "DI-1100"
                    strDeviceName = "1100"
                Case "DI-1110"
                    strDeviceName = "1110"
                Case "DI-1120"
                    strDeviceName = "1120"
                Case "DI-2008"
                    strDeviceName = "2008"
                Case "DI-2104"
                    strDeviceName = "2104"
                Case "DI-2108"
                    strDeviceName = "2108"
                Case "DI-2160"
                    strDeviceName = "2160"
                Case "DI-2108P"
                    strDeviceName = "2108P"
                Case "DI-4008"
                    strDeviceName = "4x08"
                Case "DI-4108"
                    strDeviceName = "4x08"
                Case "DI-1210"
                    strDeviceName = "1210"
                Case "DI-4785"
                    strDeviceName = "4x08"
                Case "DI-4718BX"
                    strDeviceName = "4x08"
                Case "DI-5108"
                    strDeviceName = "4x08"
                Case "DI-4208"
                    strDeviceName = "4x08"
                Case "DI-4710"
                    strDeviceName = "4710"
                Case "DI-4718"
                    strDeviceName = "4x08"
                Case "DI-4730"
                    strDeviceName = "4x08"
                Case "DI-1100E"
                    strDeviceName = "1100E"
                Case "DI-1110E"
                    strDeviceName = "1110E"
                Case "DI-1120E"
                    strDeviceName = "1120E"
                Case "DI-2008E"
                    strDeviceName = "2008E"
                Case "DI-2108E"
                    strDeviceName = "2108E"
                Case "DI-2108PE"
                    strDeviceName = "2108PE"
                Case "DI-4008E"
                    strDeviceName = "4x08E"
                Case "DI-4108E"
                    strDeviceName = "4x08E"
                Case "DI-1210E"
                    strDeviceName = "1210E"
                Case "DI-4785E"
                    strDeviceName = "4x08E"
                Case "DI-4718BXE"
                    strDeviceName = "4x08E"
                Case "DI-5108E"
                    strDeviceName = "4x08E"
                Case "DI-4208E"
                    strDeviceName = "4x08E"
                Case "DI-4710E"
                    strDeviceName = "4x08E"
                Case "DI-4718E"
                    strDeviceName = "4x08E"
                Case "DI-4730E"
                    strDeviceName = "4x08E"
                Case Else
                    strDeviceName = modelName.Substring(modelName.IndexOf("-") + 1)
            End Select
            ' The source folder still contains any \drivers part. Only the destination path is cut
            ' back below.
            CodasparSource = rootPath & "\" & strDeviceName

            'Make the directory as needed
            iTemp = strDeviceName.IndexOf("\drivers")
            ' Removes the \drivers part so the serial-number folder is created next to drivers,
            ' not inside it.
            If iTemp >= 0 Then
                strDeviceName = strDeviceName.Substring(0, iTemp)
            End If
            CodasparDestination = rootPath & "\" & strDeviceName & "\" & SerialNumer
            If System.IO.Directory.Exists(CodasparDestination) = False Then
                System.IO.Directory.CreateDirectory(CodasparDestination)
            End If
            'Copy the codaspar to the application directory, useful for mulitple installations
            If (System.IO.File.Exists(CodasparDestination & "\codaspar.bin") = False) Then
                ' defaultCodaspar is assigned only on this branch, when no codaspar.bin exists yet
                ' at the destination.
                defaultCodaspar = CodasparDestination & "\codaspar.bin"
                ' The copy always takes the name codaspar.bin, so callers can rely on one fixed
                ' file name in the returned folder.
                FileCopy(CodasparSource & "\" & strCodasparFilename, CodasparDestination & "\codaspar.bin")
            End If
            logText = "Copy codarpar source: " & CodasparSource & "   destination: " & CodasparDestination
            SaveToLogFile(logFileName, logText)
            ' Returns the same folder the two-argument overload would return for the same model
            ' and serial number.
            Return CodasparDestination
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' On error the log gets the method name, message and stack trace, and the caller
            ' receives "".
            Return ""
        End Try
    End Function
End Class
