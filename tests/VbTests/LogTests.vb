Imports System.IO
Imports Utility

''' <summary>
''' Checks that the logging singletons append entries to a per-day text file in a Log folder under
''' the working directory. Each test writes a unique message and then searches that day's file for
''' it. GununDosyasi reads the whole file back, so entries left by earlier runs do not disturb the
''' Contains checks.
''' </summary>
Public Class LogTests
    Inherits TestBase

    Private Shared Function GununDosyasi() As String
        ' The file name is Sabitler.ErrorFileHarfi followed by today's date as yyyyMMdd and
        ' ".txt"; on 15 March 2024 the date part reads 20240315.
        Return File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "Log", Sabitler.ErrorFileHarfi & Date.Now.ToString("yyyyMMdd") & ".txt"))
    End Function

    <Fact>
    Public Sub LogAppendsToTheDaysFileUnderLog()
        ' The Guid makes the message unique, so Contains can only match the entry written by this
        ' run.
        Dim hata = "hata " & Guid.NewGuid.ToString
        Assert.False(Log.GetInstance.Log(hata, "Test.Log"))
        ' The entry is written as Message, Yer and Zaman lines joined by CRLF, with labels padded
        ' so the colons line up.
        Assert.Contains("Message: " & hata & vbCrLf & "Yer   : Test.Log" & vbCrLf & "Zaman : ", GununDosyasi)
    End Sub

    <Fact>
    Public Sub ExceptionsAreLoggedWithTwoLevelsOfInnerExceptions()
        Dim id = Guid.NewGuid.ToString
        Dim ex As New Exception(id, New Exception("ic1", New Exception("ic2", New Exception("ic3"))))
        Assert.False(LogFile.GetInstance.Log(ex, "Yer1"))
        Assert.False(LogFile.GetInstance.Log(New UnhandledExceptionEventArgs(New Exception("u" & id), False)))
        Dim metin = GununDosyasi()
        ' Inner messages are written two levels deep, each on its own labelled line, before Zaman;
        ' the third inner exception is left out, as the next assert checks.
        Assert.Contains("Message: " & id & vbCrLf & "InnerException: ic1" & vbCrLf & "InnerException.InnerException: ic2" & vbCrLf & "Zaman", metin)
        Assert.DoesNotContain("ic3", metin)
        ' The UnhandledExceptionEventArgs overload logs the message of the exception it wraps.
        Assert.Contains("Message: u" & id, metin)
    End Sub
End Class
