''' <summary>
''' Wraps a list of UUID strings. The constructor stores the given list reference itself, so later
''' changes to that list show through uuidList.
''' </summary>
Public Class ArchiveGetStatusResponse

        Private _uuidList As List(Of String)
        Public Property uuidList As List(Of String)
            Get
                Return _uuidList
            End Get
            Set
                _uuidList = Value
            End Set
        End Property

        Public Sub New(uuid As List(Of String))
            uuidList = uuid
        End Sub
    End Class
