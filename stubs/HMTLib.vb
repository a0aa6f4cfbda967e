' Small working replacement for the host's utility library: only what XMLLib calls.
Namespace HMTLib
    Public Class HMTUtility
        ' The hex text of a plugin offset ("1C" or "0x1C") as its number.
        Public Shared Function strHexToDec(ByVal strHex As String) As Long
            Return Convert.ToInt64(strHex, 16)
        End Function
    End Class
End Namespace
