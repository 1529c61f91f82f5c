' Stand-in for the maker's licence check (CheckLicense): there is no licence service here, so it
' tells the user that no licence was found and refuses, always.
Namespace hgaddin2
Public Module LicenseCheck
    Public Function CheckLicense(ByVal product As String) As Boolean
        MessageBox.Show("No licence found for " & product, product, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
    End Function
End Module
End Namespace
