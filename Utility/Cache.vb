' Wraps the process-wide default MemoryCache in shared helpers, so every caller reads and writes
' one store. AddDataTable overwrites any entry and keeps it for one minute, while Add keeps an
' existing entry and defaults to 120 minutes. Entries can be removed by exact key, by key prefix
' or by key substring.
Imports System.Runtime.Caching

Public Class Cache
Private Shared ReadOnly MemCache As MemoryCache = MemoryCache.Default

    Public Shared Sub AddDataTable(key As String, value As DataTable)
        ' Nothing and tables with no rows are not cached, so a later lookup finds nothing rather
        ' than an empty table.
        If IsNothing(value) = false
            If value.Rows.Count > 0 Then
                MemCache.[Set](New CacheItem(key, value), New CacheItemPolicy() With {
                    .AbsoluteExpiration = Now.AddMinutes(1)
                })
            End If
        End If
    End Sub
    Public Shared Sub Add(key As String, value As Object, Optional durationMunite As Integer = 120)
        ' Because of this check, a second Add with the same key keeps the first value and its
        ' expiry.
        If IsNothing(GetCache(key)) = True Then
                MemCache.Add(New CacheItem(key, value), New CacheItemPolicy() With {
                    .AbsoluteExpiration = Now.AddMinutes(durationMunite)
                })
        End If
    End Sub
    Public Shared Function GetCache(param As String) As CacheItem
        Return MemCache.GetCacheItem(param)
    End Function

    Public Shared Sub RemoveStartsWith(key As String)
        
        For Each item As KeyValuePair(Of String, Object) In MemCache
            If item.Key.StartsWith(key) Then
            MemCache.Remove(item.Key)
            End If
        Next
    End Sub

    Public Shared Sub Remove(key As String)
        MemCache.Remove(key)
    End Sub
    Public Shared Sub RemoveIn(ParamArray keys As String())
        For Each item In keys
            ' ToList walks a snapshot, so removing entries inside the loop does not change the
            ' sequence being enumerated.
            For Each pair As KeyValuePair(Of String, Object) In MemCache.ToList()
                If False = pair.Key.Contains(item) Then
                    Continue For
                End If

                Cache.Remove(pair.Key)
            Next
        Next
    End Sub
End Class
