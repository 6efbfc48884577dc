Imports System.IO
Imports Xunit

''' <summary>
''' Checks FileSystemHelper's sync and async existence tests, and that their answers are cached
''' until ClearCache is called.
''' </summary>
Public Class FileSystemHelperTests
    <Fact>
    Public Async Function FilesAndFoldersPresentAndAbsent() As Task
        ' Each test works in its own fresh temp subdirectory, which is deleted recursively at the
        ' end.
        Dim dir = Directory.CreateTempSubdirectory("talvavel").FullName
        Dim file = Path.Combine(dir, "a.txt")
        IO.File.WriteAllText(file, "x")
        Assert.True(FileSystemHelper.FileExists(file))
        ' A directory path does not count as a file.
        Assert.False(FileSystemHelper.FileExists(dir))
        Assert.True(FileSystemHelper.DirectoryExists(dir))
        Assert.False(FileSystemHelper.DirectoryExists(Path.Combine(dir, "none")))
        Assert.True(Await FileSystemHelper.FileExistsAsync(file))
        Assert.False(Await FileSystemHelper.FileExistsAsync(Path.Combine(dir, "none.txt")))
        Assert.True(Await FileSystemHelper.DirectoryExistsAsync(dir))
        ' The async directory check likewise rejects a path that names a file.
        Assert.False(Await FileSystemHelper.DirectoryExistsAsync(file))
        Directory.Delete(dir, True)
    End Function

    <Fact>
    Public Async Function CachedAnswerHoldsUntilClearCache() As Task
        Dim dir = Directory.CreateTempSubdirectory("talvavel").FullName
        Dim file = Path.Combine(dir, "b.txt")
        ' The first query stores a negative answer for a path whose file has not been written yet.
        Assert.False(Await FileSystemHelper.FileExistsAsync(file))
        IO.File.WriteAllText(file, "x")
        ' The file now exists, yet the stored answer is still returned, and the sync call on the
        ' next line sees it too.
        Assert.False(Await FileSystemHelper.FileExistsAsync(file))
        Assert.False(FileSystemHelper.FileExists(file))
        FileSystemHelper.ClearCache()
        ' Only after ClearCache is the path checked afresh.
        Assert.True(Await FileSystemHelper.FileExistsAsync(file))
        Directory.Delete(dir, True)
    End Function
End Class
