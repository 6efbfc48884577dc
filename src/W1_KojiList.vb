Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class W1_KojiList
    Inherits UserControl

    Friend WithEvents Btn_Googlemap As MenuItem
    Friend WithEvents Btn_GooglemapIcon As MaterialDesignThemes.Wpf.PackIcon
    Friend WithEvents DMouseW_V2 As RadioButton
    Friend WithEvents DMouseW_H2 As RadioButton
    ''' <summary>
    ''' The grid keeps its first three columns frozen.
    ''' </summary>
    Friend WithEvents Chk_Frozen As CheckBox
    Friend WithEvents ColumnSort As MenuItem
    Friend WithEvents Col_Kibo As DataGridTextColumn
    Friend WithEvents Epd_Calendar As Expander
    Friend WithEvents Calendar01 As Calendar
    Friend WithEvents Calendar02 As Calendar
    Friend WithEvents Calendar03 As Calendar
    Friend WithEvents Calendar04 As Calendar
    Friend WithEvents Calendar05 As Calendar
    Friend WithEvents Dock_Browser As AvalonDock.Layout.LayoutDocument
    ''' <summary>
    ''' Each item's IsSelected is bound to its own IsMouseOver, so the selection follows the pointer
    ''' and clears when it leaves.
    ''' </summary>
    Friend WithEvents RadioButtonGroupChoiceChipPrimary As ListBox
    Friend WithEvents Lst_Map As ListBoxItem
    Friend WithEvents Lst_Intra As ListBoxItem
    Friend WithEvents Lst_Info As ListBoxItem
    Friend WithEvents Tgb_SetIdoKeido As ToggleButton
    Friend WithEvents Tgb_Browser As ToggleButton
    Friend WithEvents BackButton As Button
    Friend WithEvents ForwardButton As Button
    Friend WithEvents FaviconImage As System.Windows.Controls.Image
    Friend WithEvents Txt_Url As TextBox
    Friend WithEvents WebView21 As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents Btn_GetIdoKeido As Button
    Friend WithEvents Txt_GetIdoKeido As TextBox
    Friend WithEvents Btn_OK As Button
    Friend WithEvents Txt_KojiNameMap As TextBlock
    Friend WithEvents Lbl_KojiID As Label
    Friend WithEvents Txt_Maps As TextBlock
    Friend WithEvents Txt_IdoKeido As TextBlock
    Friend WithEvents SubPanel As AvalonDock.Layout.LayoutAnchorablePane
    Friend WithEvents Tree As AvalonDock.Layout.LayoutAnchorable
    ''' <summary>
    ''' Double-clicks are caught at the tree as a preview event, before any node handles them.
    ''' </summary>
    Friend WithEvents Tv_Koji As TreeView
    Friend WithEvents Pnl_EndSearch As StackPanel
    Friend WithEvents Exp_Comment As Expander
    Friend WithEvents Txt_CommentWindow As TextBlock
    ''' <summary>
    ''' This pane can float or auto-hide but cannot be closed or hidden.
    ''' </summary>
    Friend WithEvents Search As AvalonDock.Layout.LayoutAnchorable
    ''' <summary>
    ''' These three chips and the chips in the Search pane share GroupName ChoiceChipGroup2, so
    ''' checking one date mode unchecks the others in both panes.
    ''' </summary>
    Friend WithEvents Rbt_Nendo As ListBoxItem
    Friend WithEvents Rbt_Kaisatsu As ListBoxItem
    Friend WithEvents Rbt_Nashi As ListBoxItem
    ''' <summary>
    ''' Index 0 means no year filter; index 1 means all.
    ''' </summary>
    Friend WithEvents Cmb_Nendo As ComboBox
    Friend WithEvents SearchKaisatsubi As StackPanel
    ''' <summary>
    ''' Both pickers share searchSet_SelectedDateChanged, and the dialog closes on click-away, so a
    ''' date can change without CalendarOK_Click running.
    ''' </summary>
    Friend WithEvents Dtp_StartDay As DatePicker
    Friend WithEvents Dtp_EndDay As DatePicker
    Friend WithEvents Cmb_Hacchusya As ComboBox
    Friend WithEvents Txt_KojiName As TextBox
    ''' <summary>
    ''' As in the other filter boxes, index 0 is the no-filter entry.
    ''' </summary>
    Friend WithEvents Cmb_Kibo As ComboBox
    Friend WithEvents Cmb_Result As ComboBox
    Friend WithEvents Cmb_Gtanto As ComboBox
    Friend WithEvents Cmb_Stanto As ComboBox
    Friend WithEvents Cmb_Ytanto As ComboBox
    Friend WithEvents Txt_Hit As TextBox
    Friend WithEvents DaritsuExpander As Expander
    Friend WithEvents Txt_Daseki As TextBlock
    Friend WithEvents Txt_HR As TextBlock
    Friend WithEvents Txt_Sansin As TextBlock
    Friend WithEvents Txt_FB As TextBlock
    Friend WithEvents Txt_Daritsu As TextBlock
    Friend WithEvents Txt_Misyoka As TextBlock
    Friend WithEvents DaritsuChart As LiveCharts.Wpf.PieChart
    Friend WithEvents Txt_bounty As TextBlock
    Friend WithEvents Txt_totalbounty As TextBlock
    Friend WithEvents BountyChart As LiveCharts.Wpf.CartesianChart
    Friend WithEvents Setting As AvalonDock.Layout.LayoutAnchorable
    Friend WithEvents Tgb_Kibo As ToggleButton
    Friend WithEvents Tgb_Nendo As ToggleButton
    Friend WithEvents Tgb_Kickoff As ToggleButton
    Friend WithEvents Tgb_TSyubetsu As ToggleButton
    Friend WithEvents Tgb_Q1 As ToggleButton
    Friend WithEvents Tgb_A1 As ToggleButton

End Class
