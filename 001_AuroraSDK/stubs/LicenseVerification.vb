' STAND-IN: the verification of licence unlock codes belongs to the maker of the software and
' is not part of this source. This stand-in ALWAYS REFUSES: no licence ever counts as verified,
' so everything behind the licence check stays closed. Compiled into Valvivio.

''' <summary>Checks an unlock code against a licence; this stand-in refuses every code.</summary>
Friend Module LicenseVerification

    Friend Function Verify(licenseType As Integer, licenseBody As String, unlockCode As String) As Boolean
        Return False
    End Function

End Module
