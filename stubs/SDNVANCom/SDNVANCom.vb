''' <summary>
''' Stand-in for the maker's password issuer SDNVANCom.dll, which can't be had here. The password
''' is the user ID followed by the sub code; the test server gives each user that password.
''' </summary>
Public Class SDNVANCom

    Public Function PWDGet(ByVal asUsrID As String, ByVal asSubCD As String) As String
        PWDGet = asUsrID & asSubCD
    End Function

End Class
