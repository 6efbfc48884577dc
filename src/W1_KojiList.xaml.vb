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

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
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
    ''' WithEvents lets handlers in this class attach with Handles clauses. Assigning a new object
    ''' to one of these fields moves those handlers to it. Friend exposes the fields to the whole
    ''' assembly.
    ''' </summary>
    Friend WithEvents Dtp_Filter As DatePicker
    Friend WithEvents Chk_TeianIkkatsu As ListBoxItem
    Friend WithEvents Chk_SekisanIkkatsu As ListBoxItem
    Friend WithEvents Skp_zoomTransform As StackPanel
    Friend WithEvents Btn_ZoomOUT As Button
    Friend WithEvents Lbl_zoomTransform As Label
    Friend WithEvents Btn_ZoomIN As Button
    Friend WithEvents Btn_Zoom As Button
    Friend WithEvents Txt_Today As TextBlock
    Friend WithEvents Txt_DBLastTime As TextBlock
    Friend WithEvents Txt_DBReadTime As TextBlock
    Friend WithEvents uxDockingManager As AvalonDock.DockingManager
    Friend WithEvents Dock_Parent As LayoutDocumentPane
    Friend WithEvents Dock_KojiList As LayoutDocument
    Friend WithEvents Dg_Koji As DataGrid
    Friend WithEvents Dg_ContextMenu As ContextMenu
    Friend WithEvents Btn_KokokuOpen As MenuItem
    Friend WithEvents Btn_TeianOpen As MenuItem
    Friend WithEvents Btn_SekisanOpen As MenuItem
    Friend WithEvents Tgb_TTeisyutsu As ToggleButton
    Friend WithEvents Tgb_TTanto As ToggleButton
    Friend WithEvents Tgb_Kessai As ToggleButton
    Friend WithEvents Tgb_Nyusatsu As ToggleButton
    Friend WithEvents Tgb_Kaisatsu As ToggleButton
    Friend WithEvents Tgb_Q2 As ToggleButton
    Friend WithEvents Tgb_A2 As ToggleButton
    Friend WithEvents Tgb_Bugakari As ToggleButton
    Friend WithEvents Tgb_STanto As ToggleButton
    Friend WithEvents Tgb_YTanto As ToggleButton
    Friend WithEvents Tgb_Kingaku As ToggleButton
    Friend WithEvents Tgb_Comment As ToggleButton
    Friend WithEvents Cp_Today As Border
    Friend WithEvents Cp_Yesterday As Border
    Friend WithEvents Cp_Soon As Border
    Friend WithEvents Txt_Soondays As TextBox
    Friend WithEvents Dclick_Edit As RadioButton
    Friend WithEvents Dclick_Kokoku As RadioButton
    Friend WithEvents Dclick_Teian As RadioButton
    Friend WithEvents Dclick_Sekisan As RadioButton
    Friend WithEvents Dclick_KojiInfo As RadioButton
    Friend WithEvents DMouseW_V As RadioButton
    Friend WithEvents DMouseW_H As RadioButton
    Friend WithEvents Tgb_DBReload As ToggleButton
    Friend WithEvents Rbt_MapProvider0 As RadioButton
    Friend WithEvents Rbt_MapProvider1 As RadioButton
    Friend WithEvents Txt_cache As TextBlock
    ''' <summary>
    ''' A Popup shows its content only while IsOpen is True.
    ''' </summary>
    Friend WithEvents ColorPick As Popup
    Friend WithEvents Txt_ColorPicker As TextBox
    Friend WithEvents ColorPicker As MaterialDesignThemes.Wpf.ColorPicker
    Friend WithEvents Btn_ColorOK As Button

    ''' <summary>
    ''' Shared, so every instance of this control reads and writes one and the same list. The New
    ''' runs once, when the class is first initialised, not once per instance.
    ''' </summary>
    Private Shared _list3 As New List(Of CalendarList)

End Class
