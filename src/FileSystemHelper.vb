Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Public Class FileSystemHelper

    ' 타임아웃 시간 (초)
    Public Shared Property TimeoutSeconds As Integer = 2

    ' 캐싱
    Private Shared ReadOnly fileCache As New ConcurrentDictionary(Of String, Boolean)()
    Private Shared ReadOnly dirCache As New ConcurrentDictionary(Of String, Boolean)()

    ''' <summary>
    ''' 파일 존재 여부 확인 (동기식, 캐싱 지원)
    ''' </summary>
    Public Shared Function FileExists(path As String) As Boolean
        ' Answers stay cached per path until ClearCache, so later changes on disk are not seen; a
        ' null path throws.
        Return fileCache.GetOrAdd(path, Function(p) TimeoutCore(
            Function() File.Exists(p)))
    End Function

    ''' <summary>
    ''' 디렉토리 존재 여부 확인 (동기식, 캐싱 지원)
    ''' </summary>
    Public Shared Function DirectoryExists(path As String) As Boolean
        Return dirCache.GetOrAdd(path, Function(p) TimeoutCore(
            Function() Directory.Exists(p)))
    End Function

    ''' <summary>
    ''' 캐시 초기화
    ''' </summary>
    Public Shared Sub ClearCache()
        fileCache.Clear()
        dirCache.Clear()
    End Sub

    ''' <summary>
    ''' 동기식 타임아웃 처리 코어
    ''' </summary>
    Private Shared Function TimeoutCore(existFunction As Func(Of Boolean)) As Boolean
        Dim existTask = Task.Run(existFunction)
        ' Wait returns False once the limit passes, e.g. 2 seconds → 2000 ms, and short-circuits
        ' so Result is never read from an unfinished task.
        Return existTask.Wait(TimeoutSeconds * 1000) AndAlso existTask.Result
    End Function

    ''' <summary>
    ''' 파일 존재 여부 확인 (비동기식, 캐싱 지원)
    ''' </summary>
    Public Shared Async Function FileExistsAsync(path As String) As Task(Of Boolean)
        Return Await fileCache.GetOrAddAsync(path, Async Function(p) Await TimeoutCoreAsync(Function() File.Exists(p)))
    End Function

    ''' <summary>
    ''' 디렉토리 존재 여부 확인 (비동기식, 캐싱 지원)
    ''' </summary>
    Public Shared Async Function DirectoryExistsAsync(path As String) As Task(Of Boolean)
        Return Await dirCache.GetOrAddAsync(path, Async Function(p) Await TimeoutCoreAsync(Function() Directory.Exists(p)))
    End Function

    ''' <summary>
    ''' 비동기식 타임아웃 처리 코어
    ''' </summary>
    Private Shared Async Function TimeoutCoreAsync(existFunction As Func(Of Boolean)) As Task(Of Boolean)
        Using cts As New CancellationTokenSource()

            ' Cancelled when the check finishes first so the delay does not stay pending.
            Dim timeoutTask = Task.Delay(TimeSpan.FromSeconds(TimeoutSeconds), cts.Token)
            Dim existTask = Task.Run(existFunction)

            Dim completedTask = Await Task.WhenAny(existTask, timeoutTask)

            If completedTask Is existTask Then
                cts.Cancel()
                Return Await existTask ' 실제 결과값 반환
            Else
                ' The check task is not stopped and keeps running in the background.
                Throw New TimeoutException() ' 타임아웃 → false, not cached (GetOrAddAsync)
            End If

        End Using
    End Function

End Class

Friend Module ConcurrentDictionaryExtensions
    ''' <summary>
    ''' The cached value when the key is there; otherwise the awaited factory's value, stored for
    ''' the next call. A factory that times out gives the default (False) and stores nothing, so a
    ''' slow network folder is asked again next time.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Friend Async Function GetOrAddAsync(Of TKey, TValue)(cache As ConcurrentDictionary(Of TKey, TValue), key As TKey, factory As Func(Of TKey, Task(Of TValue))) As Task(Of TValue)
        Dim value As TValue
        If cache.TryGetValue(key, value) Then Return value
        Try
            value = Await factory(key)
        Catch ex As TimeoutException
            Return Nothing
        End Try
        Return cache.GetOrAdd(key, value)
    End Function
End Module
