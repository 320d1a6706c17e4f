Partial Module mdlCommon
    ' The product's registration number; "" means unregistered. Nothing in this program sets it.
    Public pmsRegNo As String = ""
End Module
