''' <summary>
''' Pairs an ettn with a status string. Red and Kabul build one with the given ettn and status "RED"
''' or "KABUL".
''' </summary>
Public Class GaiRequestSetStatus
    Public Property ettn As String
    Public Property status As String

    Public Shared Function Red(ettn As String) As GaiRequestSetStatus
        Return New GaiRequestSetStatus With {.ettn = ettn, .status = "RED"}
    End Function

    Public Shared Function Kabul(ettn As String) As GaiRequestSetStatus
        Return New GaiRequestSetStatus With {.ettn = ettn, .status = "KABUL"}
    End Function
End Class
