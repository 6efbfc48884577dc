Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports AvalonDock.Layout
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports TalvaVel.DatabaseModule
Imports System.Globalization
Imports System.Text.Json
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Printing
Imports System.Windows.Documents
Imports System.Windows.Ink

Partial Public Class W1_KojiList
    Inherits UserControl

    '工事一覧

    '2021.11.1

    'ズーム

    '追加2025.3.18  R1.6.1
    ''' <summary>
    ''' Point is a structure, so before the first assignment it holds (0,0), not Nothing.
    ''' </summary>
    Private lastPosition As Point
    Private customCursor As Cursor
    ''' <summary>
    ''' Const, so the value is fixed when compiled and cannot be changed while running.
    ''' </summary>
    Private Const ScrollThreshold As Integer = 5
    '追加2025.3.18  R1.6.1

    ''' <summary>
    ''' The same thread rule as the timer above applies to this DispatcherTimer.
    ''' </summary>
    Private timer As DispatcherTimer


    ''' <summary>
    ''' Shared, so every instance of this control reads and writes one and the same list. The New
    ''' runs once, when the class is first initialised, not once per instance.
    ''' </summary>
    Private Shared _list3 As New List(Of CalendarList)

End Class
