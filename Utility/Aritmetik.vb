Imports Extensions.Extensions

''' <summary>
''' Rounding rules shared by the instalment plans and the e-document XML: amounts to kuruş,
''' quantities, exchange rates and discount fractions each to their own number of places.
''' </summary>
Public Class Aritmetik
    Private Shared _instance As Aritmetik
    Private Shared ReadOnly [Lock] As New Object()
    Public Shared ReadOnly Property GetInstance() As Aritmetik
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New Aritmetik()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

    ''' <summary>Totals, taxes and rates, to kuruş.</summary>
    Public Function Yuvarla(value As Decimal) As Decimal
        Return value.ToRound(2)
    End Function

    ''' <summary>Line amounts and prices, to kuruş: 100 over 3 gives 33.33.</summary>
    Public Function YuvarlaSatir(value As Decimal) As Decimal
        Return value.ToRound(2)
    End Function

    Public Function YuvarlaMiktar(value As Decimal) As Decimal
        Return value.ToRound(3)
    End Function

    ''' <summary>Exchange rates keep six places, so only a rate within 0.0000005 of 1 rounds to 1.</summary>
    Public Function YuvarlaDoviz(value As Decimal) As Decimal
        Return value.ToRound(6)
    End Function

    ''' <summary>A discount as a fraction: 12.5 % gives 0.125.</summary>
    Public Function YuvarlaFaturaIskonto(value As Decimal) As Decimal
        Return value.ToRound(4)
    End Function
End Class
