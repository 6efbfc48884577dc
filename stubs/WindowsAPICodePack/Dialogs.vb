' Stand-in for the Windows API Code Pack library, written for TalvaVel: its common open dialog,
' handed on to WPF's OpenFolderDialog and OpenFileDialog.

Namespace Microsoft.WindowsAPICodePack.Dialogs

    ''' <summary>How a dialog was closed.</summary>
    Public Enum CommonFileDialogResult
        Ok = 1
        Cancel = 2
    End Enum

    ''' <summary>One entry of a dialog's file type list, such as ("データベース", "*.db").</summary>
    Public Class CommonFileDialogFilter

        Private ReadOnly _displayName As String
        Private ReadOnly _patterns As List(Of String)

        ''' <param name="extensionList">Extensions separated by "," or ";", each as "db", ".db" or "*.db".</param>
        Public Sub New(displayName As String, extensionList As String)
            _displayName = If(displayName, "")
            _patterns = New List(Of String)
            For Each part In If(extensionList, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
                Dim ext = part.TrimStart("*"c).TrimStart("."c)
                _patterns.Add(If(ext.Length = 0 OrElse ext = "*", "*.*", "*." & ext))
            Next
            If _patterns.Count = 0 Then _patterns.Add("*.*")
        End Sub

        ''' <summary>The entry in WPF's filter syntax: "name (*.db)|*.db".</summary>
        Friend Function ToFilterString() As String
            Dim joined = String.Join(";", _patterns)
            Return $"{_displayName} ({joined})|{joined}"
        End Function

    End Class

    ''' <summary>A dialog to pick one existing file, or one folder when IsFolderPicker is True.</summary>
    Public Class CommonOpenFileDialog
        Implements IDisposable

        Private _fileName As String = ""

        Public Property IsFolderPicker As Boolean
        Public Property Title As String
        Public Property InitialDirectory As String
        ''' <summary>When True, the process's current directory is put back after the dialog.</summary>
        Public Property RestoreDirectory As Boolean
        ''' <summary>The file types offered (ignored when IsFolderPicker is True).</summary>
        Public ReadOnly Property Filters As New Collection(Of CommonFileDialogFilter)

        ''' <summary>The chosen path after ShowDialog returned Ok.</summary>
        Public ReadOnly Property FileName As String
            Get
                Return _fileName
            End Get
        End Property

        ''' <summary>Shows the dialog, owned by the active window, and waits for it.</summary>
        Public Function ShowDialog() As CommonFileDialogResult
            Dim savedDirectory = Environment.CurrentDirectory
            Try
                If IsFolderPicker Then
                    Dim dialog As New OpenFolderDialog With {.Multiselect = False}
                    If Title IsNot Nothing Then dialog.Title = Title
                    If Not String.IsNullOrEmpty(InitialDirectory) Then dialog.InitialDirectory = InitialDirectory
                    If dialog.ShowDialog() = True Then
                        _fileName = dialog.FolderName
                        Return CommonFileDialogResult.Ok
                    End If
                Else
                    Dim dialog As New OpenFileDialog With {
                        .Multiselect = False,
                        .CheckFileExists = True,
                        .RestoreDirectory = RestoreDirectory,
                        .Filter = String.Join("|", Filters.Select(Function(f) f.ToFilterString()))
                    }
                    If Title IsNot Nothing Then dialog.Title = Title
                    If Not String.IsNullOrEmpty(InitialDirectory) Then dialog.InitialDirectory = InitialDirectory
                    If dialog.ShowDialog() = True Then
                        _fileName = dialog.FileName
                        Return CommonFileDialogResult.Ok
                    End If
                End If
                Return CommonFileDialogResult.Cancel
            Finally
                If RestoreDirectory Then Environment.CurrentDirectory = savedDirectory
            End Try
        End Function

        ''' <summary>Nothing to release: the WPF dialogs free themselves.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
