' Holds typed references to the controls of a WPF window: buttons, a tab control, five tab items,
' five list views, check boxes, radio buttons, text boxes, a tree view and images. Each one is a
' Friend WithEvents field. Any method of the class declared with a Handles clause on one of these
' fields is hooked to that control's event when the field is assigned, and unhooked when the field
' is replaced. Until a field is assigned it holds Nothing, so reading it earlier raises a null
' reference.
Imports System.Net.NetworkInformation
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Inventor
Imports Newtonsoft.Json


Imports System.Security.Cryptography

Partial Public Class ROBOCLEANER
    Inherits System.Windows.Window
    Implements TeldenexWindow

    ''' <summary>
    ''' Friend scope lets any code in the same assembly reach these controls, not only this window.
    ''' </summary>
    Friend WithEvents Btn_OtworzFolder As System.Windows.Controls.Button
    ''' <summary>
    ''' Picking a page through a TabItem field changes this control's SelectedItem only when that
    ''' item is in its Items.
    ''' </summary>
    Friend WithEvents ZAKŁADKI As System.Windows.Controls.TabControl
    Friend WithEvents TabItem_NORMALNE As System.Windows.Controls.TabItem
    Friend WithEvents Btn_NORMALNETAB_KUPNE As System.Windows.Controls.Button
    Friend WithEvents Btn_NORMALNETAB_ODNIESIENIE As System.Windows.Controls.Button
    Friend WithEvents ListView_NORMALNE As System.Windows.Controls.ListView
    Friend WithEvents TabItem_KUPNE As System.Windows.Controls.TabItem
    Friend WithEvents Btn_KUPNETAB_NORMALNE As System.Windows.Controls.Button
    Friend WithEvents Btn_KUPNETAB_ODNIESIENIE As System.Windows.Controls.Button
    Friend WithEvents Btn_KUPNETAB_ZAMOW As System.Windows.Controls.Button
    Friend WithEvents ListView_KUPNE As System.Windows.Controls.ListView
    Friend WithEvents TabItem_ODNIESIENIE As System.Windows.Controls.TabItem
    Friend WithEvents Btn_ODNIESIENIETAB_NORMALNE As System.Windows.Controls.Button
    Friend WithEvents Btn_ODNIESIENIETAB_KUPNE As System.Windows.Controls.Button
    Friend WithEvents ListView_ODNIESIENIE As System.Windows.Controls.ListView
    Friend WithEvents TabItem_KONFLIKTY As System.Windows.Controls.TabItem
    Friend WithEvents Btn_KONFLIKTYTAB_ROZWIĄŻ As System.Windows.Controls.Button
    Friend WithEvents Btn_KONFLIKTYTAB_ZAKONCZ As System.Windows.Controls.Button
    Friend WithEvents ListView_KONFLIKTY As System.Windows.Controls.ListView
    Friend WithEvents TabItem_ZMIANY As System.Windows.Controls.TabItem
    Friend WithEvents Btn_ZMIANYTAB_COFNIJ As System.Windows.Controls.Button
    Friend WithEvents ListView_ZMIANY As System.Windows.Controls.ListView
    Friend WithEvents Panel_NumeracjaKontynuacja As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' IsChecked is Nullable(Of Boolean), so a three-state box can yield Nothing, and in VB
    ''' comparing Nothing to True gives Nothing rather than False.
    ''' </summary>
    Friend WithEvents chck_box_Rysunki As System.Windows.Controls.CheckBox
    Friend WithEvents chck_box_NowyProjekt As System.Windows.Controls.CheckBox
    Friend WithEvents txtOpisNumeracji As System.Windows.Controls.TextBlock
    Friend WithEvents txt_PrefixUzytkownika As System.Windows.Controls.TextBox
    Friend WithEvents Btn_Start As System.Windows.Controls.Button
    Friend WithEvents Btn_Podglad As System.Windows.Controls.Button
    Friend WithEvents Btn_Dalej_2 As System.Windows.Controls.Button
    Friend WithEvents Btn_Dalej_3 As System.Windows.Controls.Button
    Friend WithEvents Btn_Kopiuj As System.Windows.Controls.Button
    Friend WithEvents Btn_ZAMKNIJ As System.Windows.Controls.Button
    Friend WithEvents txtStatus As System.Windows.Controls.TextBlock
    Friend WithEvents StackPanel_SchematNazw As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Radio buttons without a GroupName are grouped by their parent panel, and checking one clears
    ''' the others in that group.
    ''' </summary>
    Friend WithEvents radioOption1 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption2 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption3 As System.Windows.Controls.RadioButton
    Friend WithEvents txtVersion As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' TreeView.SelectedItem is read-only; to change the selection, set IsSelected on the item
    ''' container instead.
    ''' </summary>
    Friend WithEvents MyTreeView As System.Windows.Controls.TreeView
    Friend WithEvents MyImageControl As System.Windows.Controls.Image
    Friend WithEvents LEGENDA As System.Windows.Controls.StackPanel
    Friend WithEvents LOGO As System.Windows.Controls.Image
    Friend WithEvents About As System.Windows.Controls.Border
    Friend WithEvents Grid_MyTextBlock As System.Windows.Controls.Grid
    Friend WithEvents myTextBlock_Border As System.Windows.Controls.Border
    Friend WithEvents myTextBlock As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' This is a TextBlock, not a Button, so it has no Click event for a Handles clause and reacts
    ''' through mouse events such as MouseLeftButtonUp.
    ''' </summary>
    Friend WithEvents Ico_Wstecz_1 As System.Windows.Controls.TextBlock

End Class
