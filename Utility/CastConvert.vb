' Converts loosely typed values to numbers, booleans and dates without throwing on Nothing or
' non-numeric input, returning a caller-supplied default instead. The conversions are reached
' through one lazily created shared instance. The date helpers fall back to Utility.Util.IlkTarih,
' and StringToDate and CDateToString_ convert between dates and eight-digit year-month-day text.
Imports System.Data.SqlTypes
Imports Extensions

Public Class CastConvert
    Private Sub New()

    End Sub
    Private Shared _instance As CastConvert
    Private Shared ReadOnly [Lock] As New Object()
    ''' <summary>
    ''' The lock stops two threads that arrive together on first access from each creating an
    ''' instance.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As CastConvert
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New CastConvert()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property
    Public Function CInt_(gelen As Object, Optional defaultDeger As Integer = 0) As Integer
        If IsNothing(gelen) = True Then
            Return defaultDeger
        End If

        If IsNumeric(gelen) = True Then
            ' Boolean input passes IsNumeric, so it is handled here: True maps to 1, not VB's -1.
            If UCase(gelen.ToString) = UCase("False") Then
                Return 0
            End If
            If UCase(gelen.ToString) = UCase("True") Then
                Return 1
            End If
            ' CInt uses banker's rounding, so "2.5" gives 2, and text outside the Integer range
            ' throws OverflowException instead of returning the default.
            Return CInt(gelen.ToString)
        Else
            Return defaultDeger
        End If
    End Function
    Public Function CBool_(gelen As Object, Optional defaultDeger As Boolean = False) As Boolean
        If IsNothing(gelen) = False Then

            ' Numbers pass only if they round to 0 or 1: 0.6 rounds to 1, and CBool then gives
            ' True, while 2 falls through to the default. A Boolean True converts to -1 and fails
            ' here, so the text comparison below catches it.
            If IsNumeric(gelen) = True AndAlso (Math.Round(CDbl(gelen)) = 0 Or Math.Round(CDbl(gelen)) = 1) Then
                Return CBool(gelen)
            ElseIf UCase(gelen.ToString) = UCase("False") Then
                Return False
            ElseIf UCase(gelen.ToString) = UCase("True") Then
                Return True
            Else
                Return defaultDeger
            End If

        Else
            Return defaultDeger
        End If
    End Function
    Public Function CDec_(gelen As Object, Optional defaultDeger As Decimal = 0) As Decimal
        If IsNothing(gelen) = True Then
            Return defaultDeger
        End If

        If IsNumeric(gelen) = True Then
            ' Going through the string form means parsing follows the current culture's decimal
            ' separator.
            Return CDec(gelen.ToString)
        Else
            Return defaultDeger
        End If
    End Function
    Public Function EnumToInt(Of T)(enumVal As T) As Integer
        Return Convert.ToInt32(enumVal)
    End Function
    Public Function CDbl_(gelen As Object, Optional defaultDeger As Double = 0) As Double
        If IsNothing(gelen) = True Then
            Return defaultDeger
        End If

        If IsNumeric(gelen) = True Then
            Return CDbl(gelen.ToString)
        Else
            Return defaultDeger
        End If
    End Function
    Public Function Clng_(gelen As Object, Optional defaultDeger As Long = 0) As Long
        If IsNothing(gelen) = True Then
            Return defaultDeger
        End If

        If IsNumeric(gelen) = True Then
            Return CLng(gelen.ToString)
        Else
            Return defaultDeger
        End If
    End Function
    Public Function CDate_(gelen As Object) As Date
        If IsDate(gelen) Then
            Return CDate(gelen)
        Else
            Return Utility.Util.IlkTarih
        End If
    End Function
    Public Function CDateShort_(gelen As Object) As Date
        If IsDate(gelen) Then
            ' Round-tripping through ToShortDateString drops the time of day, leaving midnight.
            Return CDate(CDate(gelen).ToShortDateString)
        Else
            Return cDate(Utility.Util.IlkTarih.ToShortDateString)
        End If
    End Function
    Public Function StringToDate(gelenTarih As String) As Date
        ' Expects year-month-day digits: characters 7-8 become the day, 5-6 the month and 1-4 the
        ' year, joined with dots, so CDate must accept day.month.year in the current culture.
        Return CDate(Mid(gelenTarih, 7, 2) & "." & Mid(gelenTarih, 5, 2) & "." & Mid(gelenTarih, 1, 4))
    End Function
    Public Function CDateToString_(gelenTarih As String) As String
        ' Reads the global Err object left by earlier error handling; when it holds 450, today's
        ' date is used.
        If Err.Number = 450 Then
            gelenTarih = Date.Now.Date.ToString()
        End If
        ' Text made only of two dots and spaces, such as " . . ", also becomes today.
        If Replace(gelenTarih, " ", "") = ".." Then
            gelenTarih = Date.Now.Date.ToString()
        End If
        If gelenTarih.ExNotEmpty Then
            ' Builds year, zero-padded month and zero-padded day, the reverse of StringToDate.
            Return CDate(gelenTarih).Year & CDate(gelenTarih).Month.ToString.PadLeft(2, "0"c) & CDate(gelenTarih).Day.ToString.PadLeft(2, "0"c)
        End If
        Return String.Empty
    End Function
    Public Function CUInt64_(gelen As Object, Optional defaultDeger As UInt64 = 0) As UInt64
        If IsNothing(gelen) = True Then
            Return defaultDeger
        End If

        If IsNumeric(gelen) = True Then
            If UCase(gelen.ToString) = UCase("False") Then
                Return 0
            End If
            If UCase(gelen.ToString) = UCase("True") Then
                Return 1
            End If
            ' Negative values throw OverflowException here instead of returning the default.
            Return Convert.ToUInt64(gelen)
        Else
            Return defaultDeger
        End If
    End Function


End Class
