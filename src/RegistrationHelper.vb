Option Compare Text

Imports System.Net

Public Class RegistrationHelper

    ''' <summary>
    ''' Returns True only when both inputs are non-empty and the local check passes; the web check
    ''' is skipped when blnDoWebCheck is False, otherwise the service reply must contain ":TRUE",
    ''' matched after upper-casing.
    ''' </summary>
    Public Function IsValidRegistrationKey(ByVal strCallsign As String, ByVal strKey As String, Optional ByVal blnDoWebCheck As Boolean = True) As Boolean
        If (String.IsNullOrEmpty(strCallsign) Or String.IsNullOrEmpty(strKey)) Then Return False

        ' The local check runs first, so a key that fails it is rejected without any network
        ' request.
        If InternalRegistrationCheck(strCallsign, strKey) = False Then Return False

        If blnDoWebCheck = False Then Return True

        Dim blnResults As Boolean
        Try
            Dim wc As New WebClient()
            Dim strParams As String = String.Format("callsign={0}&key={1}&format=json", strCallsign, strKey)
            Dim result As String = wc.DownloadString("http://server.winlink.org:8085/lordevik/registration/valid?" & strParams)
            blnResults = result.ToUpper.Contains(":TRUE")
        Catch ex As Exception
            ' Any exception from the request counts as a valid key, so only a reply without
            ' ":TRUE" rejects a locally valid key.
            blnResults = True
        End Try

        Return blnResults
    End Function

    Public Function InternalRegistrationCheck(ByVal strCallsign As String, ByVal strKey As String) As Boolean

        ' Instrucitons on how to get the following dll are at:
        '
        '    http://code.google.com/p/winlink-lordevik-registration/wiki/windowsregistration#Using_Winlink_Registration_Helper_DLL
        '
        If strCallsign = "" Or strKey = "" Then Return True

        ' Empty inputs never reach here from IsValidRegistrationKey, because it returns False for
        ' them before calling this.
        Dim blnResults As Boolean = WinlinkRegistration.RegistrationHelper.IsValidRegistrationKey(strCallsign, strKey, "", False)

        Return blnResults

    End Function

End Class
