' Maps device model strings and numeric product IDs onto the group headers and grouping keys the
' form uses to bucket devices. The lookups that take an IP address append the result of GetSubnet
' after a literal double backslash. The lookups that take a USB controller ID append that ID with
' no separator. Unlisted models or IDs fall back to a key built from the input itself. Each keyed
' lookup logs any exception through the shared logText and SaveToLogFile, then returns whatever
' name it had built so far.
Imports System.Management
Imports LibUsbDotNet
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets

Partial Public Class Form1

    Inherits System.Windows.Forms.Form

#Region " Windows Form Code "

    ''' <summary>
    ''' Picks one of two list-group header constants for a model string; only the explicit cases
    ''' below return the channel-stretch header, and every other model gets the non-channel-stretch
    ''' one.
    ''' </summary>
    Private Function GetGroupLabel(ByVal Model As String) As String

        ' Any "-X" model after the first character is forced into the non-channel-stretch group
        ' before the Select runs, e.g. "DI-4108-X" gives index 7, so it never reaches its
        ' "DI-4108" case. IndexOf here is case-sensitive.
        If Model.IndexOf("-X") > 0 Then
            Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
        End If

        Select Case Model
            Case "DI-1100", "DI-1110"
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-1120", "DI-2008"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-2104", "DI-2108"
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-2160"
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-2108P"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-4008", "DI-4108"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-1210", "DI-4785"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-4718BX"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-5108"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-4208"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-4710", "DI-4718"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            Case "DI-4730"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER

            ' Models absent from the list, such as "DI-718" (which GetGroupName does map to
            ' "4x08E"), land here.
            Case Else
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
        End Select

    End Function

    ''' <summary>
    ''' Builds a group key from a model string plus the subnet of IPAddress. Many distinct models
    ''' share "4x08E", so devices of those models on the same subnet get the same key.
    ''' </summary>
    Private Function GetGroupName(ByVal Model As String, ByVal IPAddress As String) As String
        Dim groupName As String = ""
        Try
            Select Case Model
                Case "DI-1100"
                    groupName = "1100E"

                Case "DI-1110"
                    groupName = "1110E"

                Case "DI-1120"
                    groupName = "4x08E"

                Case "DI-2008"
                    groupName = "2008E"

                Case "DI-2108"
                    groupName = "2108E"

                Case "DI-2160"
                    groupName = "2160E"

                Case "DI-2108P"
                    groupName = "2108PE"

                Case "DI-4008", "DI-4108"
                    groupName = "4x08E"

                Case "DI-1210", "DI-4785"
                    groupName = "4x08E"

                Case "DI-4718BX"
                    groupName = "4x08E"

                Case "DI-5108"
                    groupName = "4x08E"

                Case "DI-4208"
                    groupName = "4x08E"

                Case "DI-4710", "DI-4718"
                    groupName = "4x08E"

                ' "DI-718" appears here but not in GetGroupLabel, so its label comes from that
                ' method's Else branch.
                Case "DI-718"
                    groupName = "4x08E"

                Case "DI-4730"
                    groupName = "4x08E"

                ' Unlisted models, including "DI-2104" which GetGroupLabel does list, keep the
                ' model string unchanged as the prefix.
                Case Else
                    groupName = Model

            End Select

            Dim ipSubnet As String = GetSubnet(IPAddress)
            ' VB does not escape backslashes, so this inserts two literal backslash characters,
            ' e.g. "DI-2008" gives "2008E\\" followed by the subnet text.
            groupName = groupName & "\\" & ipSubnet

            Return groupName

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            ' If GetSubnet throws, the mapped prefix without any subnet suffix is returned, so the
            ' caller still gets a non-empty key.
            Return groupName

        End Try

    End Function

    ''' <summary>
    ''' Integer overload keyed on a USB product ID, returning a "DI-" model name with the controller
    ''' ID glued on directly, e.g. 8200 with "ABC" gives "DI-2008ABC".
    ''' </summary>
    Private Function GetGroupName(ByVal sPID As Integer, ByVal USBControllerID As String) As String
        Dim groupName As String = ""
        Try
            ' Several different IDs collapse onto "DI-1100" or "DI-4x08", so devices sharing a
            ' family prefix are distinguished only by the appended controller ID.
            Select Case sPID
                Case 392
                    groupName = "DI-1100"

                Case 4352
                    groupName = "DI-1100"

                Case 4368
                    groupName = "DI-1110"

                Case 4384
                    groupName = "DI-4x08"

                Case 8200
                    groupName = "DI-2008"

                Case 8452
                    groupName = "DI-2104"

                Case 8456
                    groupName = "DI-2108"

                Case 8544
                    groupName = "DI-2160"

                Case 8457
                    groupName = "DI-2108P"

                Case 16392
                    groupName = "DI-4x08"

                Case 16648
                    groupName = "DI-4x08"

                Case 4624
                    groupName = "DI-4x08"

                Case 18309
                    groupName = "DI-4x08"

                Case 20744
                    groupName = "DI-4x08"

                Case 16904
                    groupName = "DI-4x08"

                Case 18192
                    groupName = "DI-4x08"

                Case 18200
                    groupName = "DI-4x08"

                Case 18224
                    groupName = "DI-4x08"

                ' An unknown ID becomes its decimal text, e.g. 1234 gives "DI-1234".
                Case Else
                    groupName = "DI-" & sPID

            End Select

            Dim usbController As String = USBControllerID
            ' No separator is added here, unlike the string-based overloads that insert a double
            ' backslash.
            groupName = groupName & usbController

            Return groupName

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Return groupName

        End Try

    End Function

    ''' <summary>
    ''' Despite the parameter name, the Select compares decimal number strings, so callers must pass
    ''' the ID as text without a "DI-" prefix.
    ''' </summary>
    Private Function GetModelNumber(ByVal sPID As String) As String
        Dim groupName As String = ""
        Try
            Select Case sPID
                Case "710" '"DI-710"
                    groupName = "DI-710"

                Case "718" ' "DI-718"
                    groupName = "DI-718"

                ' Some entries rename rather than echo the input: "719" yields "DI-718Bx" and
                ' "1450" yields "DI-145", so the result is not always "DI-" plus the input.
                Case "719" ' "DI-719"
                    groupName = "DI-718Bx"

                Case "1450" ' "DI-1450"
                    groupName = "DI-145"
                Case "1490"
                    groupName = "DI-149"
                Case "1550" '"DI-155"
                    groupName = "DI-155"
                Case "1551" '"DI-155"
                    groupName = "DI-155"

                Case "1480" '"DI-148U"
                    groupName = "DI-148"
                Case "1481" '"DI-148U"
                    groupName = "DI-148"

                Case "2450"
                    groupName = "DI-245"
                Case "1100"
                    groupName = "DI-1100"
                Case "1110" '"DI-1110"
                    groupName = "DI-1110"

                Case "1120" '"DI-1120"

                    groupName = "DI-4x08"

                Case "2008" '"DI-2008"
                    groupName = "DI-2008"

                Case "2104" '"DI-2104"
                    groupName = "DI-2104"

                Case "2108" '"DI-2108"
                    groupName = "DI-2108"

                Case "2160" '"DI-2160"
                    groupName = "DI-2160"

                Case "2109" '"DI-2109"
                    groupName = "DI-2108P"

                Case "4008" '"DI-4008"

                    groupName = "DI-4x08"

                Case "4108" '"DI-4108"

                    groupName = "DI-4x08"

                Case "1210" '"DI-1210"

                    groupName = "DI-4x08"

                Case "4785" '"DI-4785"
                    groupName = "DI-4x08"

                Case "5108" '"DI-5108"

                    groupName = "DI-4x08"
                Case "4208" '"DI-4208"

                    groupName = "DI-4x08"
                Case "4710" '"DI-4710"

                    groupName = "DI-4x08"

                Case "4718" '"DI-4718"
                    groupName = "DI-4x08"

                Case "4730" '"DI-4730"
                    groupName = "DI-4x08"

                ' Unmatched text is prefixed verbatim, e.g. "9999" gives "DI-9999".
                Case Else
                    groupName = "DI-" & sPID

            End Select

            ' Unlike GetGroupName, nothing is appended, so this value is a bare model name.
            Return groupName

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Return groupName

        End Try

    End Function

    ''' <summary>
    ''' Returns a family key for a USB product ID with the controller ID appended directly. The case
    ''' list matches the integer GetGroupName except that it drops the "DI-" prefix and adds IDs
    ''' 9296, 1808 and 1816.
    ''' </summary>
    Private Function GetDeviceFamily(ByVal sPID As Integer, ByVal USBControllerID As String) As String
        Dim groupName As String = ""
        Try
            ' The Select uses Integer comparison, so a caller holding the ID as a string reaches
            ' the string overload instead of this one.
            Select Case sPID
                Case 392
                    groupName = "1100"

                Case 9296
                    groupName = "245"

                Case 1808
                    groupName = "710"

                Case 1816
                    groupName = "718"

                Case 4352
                    groupName = "1100"

                Case 4368
                    groupName = "1110"

                Case 4384
                    groupName = "4x08"

                Case 8200
                    groupName = "2008"

                Case 8452
                    groupName = "2104"

                Case 8456
                    groupName = "2108"

                Case 8544
                    groupName = "2160"

                Case 8457
                    groupName = "2108P"

                Case 16392
                    groupName = "4x08"

                Case 16648
                    groupName = "4x08"

                Case 4624
                    groupName = "4x08"

                Case 18309
                    groupName = "4x08"

                Case 20744
                    groupName = "4x08"

                Case 16904
                    groupName = "4x08"

                Case 18192
                    groupName = "4x08"

                Case 18200
                    groupName = "4x08"

                Case 18224
                    groupName = "4x08"

                ' Unknown IDs fall back to their plain decimal text, e.g. 1234 with "XY" gives
                ' "1234XY".
                Case Else
                    groupName = CStr(sPID)

            End Select

            Dim usbController As String = USBControllerID
            ' Family keys from this overload have no separator, so they never equal keys from the
            ' string overload, which inserts a double backslash.
            groupName = groupName & usbController

            Return groupName

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Return groupName

        End Try

    End Function

    'Get groupname for both usb and tcp/ip device
    Private Function GetDeviceFamily(ByVal sPID As String, ByVal ControllerID As String) As String
        ' Performs no lookup: the first argument is used as given and joined to ControllerID with
        ' two literal backslashes, e.g. "2008" and "ABC" give "2008\\ABC".
        Dim groupName As String = ""
        Try
            'now for usb device add S.No of the device:
            'for TCP:: old one stays as it is
            'For USB: sPID & USBControllerID
            groupName = sPID & "\\" & ControllerID

            ' Only the concatenation can fail inside the Try, so the Catch path returns the empty
            ' initial value.
            Return groupName

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Return groupName

        End Try

    End Function

#End Region

End Class
