''' <summary>
''' Order stages numbered from zero, Approved through Completed, with Rejected as value one.
''' </summary>
Public Enum StatusEnum As Integer
    Approved = 0
    Rejected = 1
    Prepared = 2
    Delivery = 3
    Completed = 4
End Enum
