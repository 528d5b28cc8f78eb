''' <summary>
''' Has no members, so it sends a request with no data.
''' </summary>
Public Class GaiRequestEmpty
End Class
