' A stand-in for the registration helper library's licence check; not the real component.
' It knows no valid key, so every check is refused.

Namespace WinlinkRegistration

    Public Class RegistrationHelper

        ''' <summary>Always False: this stand-in accepts no registration key.</summary>
        Public Shared Function IsValidRegistrationKey(ByVal callsign As String, ByVal key As String,
                                                      ByVal other As String, ByVal flag As Boolean) As Boolean
            Return False
        End Function

    End Class

End Namespace
