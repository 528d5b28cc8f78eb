' Appends error entries to a text file in the Log folder resolved by Util.GetPath. One shared
' instance is created under a lock, and the same lock serializes the file writes. Each Log
' overload builds a message from the exception or text, up to two inner-exception levels, the
' time, the caller-supplied place and Sabitler.KullaniciAdi, then hands it to WriteToFile. On
' Error Resume Next keeps logging failures from reaching the caller.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Class LogFile
    Private Shared _instance As LogFile
    ''' <summary>
    ''' Guards both instance creation in GetInstance and the file append in WriteToFile.
    ''' </summary>
    Private Shared ReadOnly [Lock] As New Object

    Public Shared ReadOnly Property GetInstance() As LogFile
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New LogFile
                End If
            End SyncLock

            Return _instance
        End Get
    End Property
    Private Sub New()
    End Sub

#Region "Log Methods"
    ''' <summary>
    ''' Because of On Error Resume Next, a failing statement such as a WriteToFile that cannot
    ''' create the folder is skipped. The method returns False on every path, so the return value
    ''' says nothing about whether the entry was written.
    ''' </summary>
    Public Function Log(ex As System.Exception, Optional nerden As String = "") As Boolean
        On Error Resume Next
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("Message: " & ex.Message)

        ' Only two levels of inner exceptions are written; deeper ones are dropped.
        If Not IsNothing(ex.InnerException) Then
            sb.Append(vbCrLf)
            sb.Append("InnerException: " & ex.InnerException.Message.ToString())
            If Not IsNothing(ex.InnerException.InnerException) Then
                sb.Append(vbCrLf)
                sb.Append("InnerException.InnerException: " & ex.InnerException.InnerException.Message.ToString())
            End If
        End If

        sb.Append(vbCrLf)
        sb.Append("Zaman : " & DateTime.Now)
        sb.Append(vbCrLf)
        sb.Append("Yer   : " & nerden)
        sb.Append(vbCrLf)
        sb.Append("KullaniciAdi : " & Sabitler.KullaniciAdi)
        Me.WriteToFile(sb)

        Err.Clear()
        Return False
    End Function

    ''' <summary>
    ''' ExceptionObject is typed Object, so its members are reached by late binding.
    ''' </summary>
    Public Function Log(ex As UnhandledExceptionEventArgs, Optional nerden As String = "") As Boolean
        On Error Resume Next
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("Message: " & ex.ExceptionObject.Message)

        If Not IsNothing(ex.ExceptionObject.InnerException) Then
            sb.Append(vbCrLf)
            sb.Append("InnerException: " & ex.ExceptionObject.InnerException.Message.ToString())
            If Not IsNothing(ex.ExceptionObject.InnerException.InnerException) Then
                sb.Append(vbCrLf)
                sb.Append("InnerException.InnerException: " & ex.ExceptionObject.InnerException.InnerException.Message.ToString())
            End If
        End If

        sb.Append(vbCrLf)
        sb.Append("Zaman : " & DateTime.Now)
        sb.Append(vbCrLf)
        sb.Append("Yer   : " & nerden)
        sb.Append(vbCrLf)
        sb.Append("KullaniciAdi : " & Sabitler.KullaniciAdi)
        Me.WriteToFile(sb)

        Err.Clear()
        Return False
    End Function
    ''' <summary>
    ''' Puts the place before the time and writes the user name without a label.
    ''' </summary>
    Public Function Log(ByRef hatan As String, Optional nerden As String = "") As Boolean
        On Error Resume Next
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("Message: " & hatan & vbCrLf & "Yer   : " & nerden & vbCrLf & "Zaman : " & DateTime.Now & vbCrLf & "" & Sabitler.KullaniciAdi)
        Me.WriteToFile(sb)
        Return False
    End Function
#End Region


    Private Sub WriteToFile(msg As StringBuilder)
        ' CreateDirectory does not throw when the folder already exists, so two threads both
        ' passing this check outside the lock is harmless.
        If Directory.Exists(Util.GetPath("Log\")) = False Then
            Directory.CreateDirectory(Util.GetPath("Log\"))
        End If


        ' The file name is ErrorFileHarfi plus the current time as rendered by CDateToString_; all
        ' entries for which that text is the same share one file.
        Dim logFilePath As String = Util.GetPath("Log\" & Sabitler.ErrorFileHarfi & Sabitler.Conv.CDateToString_(DateTime.Now.ToString) & ".txt")
        ' FileMode.Append creates a missing file and writes at its end, so earlier entries are
        ' kept.
        ' One writer at a time, so an entry from another thread does not find the file open.
        SyncLock [Lock]
            Using fs = New FileStream(logFilePath, FileMode.Append, FileAccess.Write)
                ' Disposing the writer flushes and closes the file before the lock is released, so
                ' the next writer finds it free.
                Using sw = New StreamWriter(fs)
                    sw.Write(msg.ToString())
                    sw.Write("================================================" & vbCrLf)
                End Using
            End Using
        End SyncLock
    End Sub
End Class
