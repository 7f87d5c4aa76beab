Imports System.Windows.Threading
Imports MySql.Data.MySqlClient
Imports Smith.WPF.HtmlEditor

Imports System.Data.SqlClient
Imports System.Array

Imports System.Net.Mail
Imports System.Management
Imports System.Data.OleDb

Partial Public Class ClientWindow
    Inherits System.Windows.Window

#Region "Controlli"

    ''' <summary>
    ''' Because these controls are declared WithEvents, any method in this partial class whose
    ''' Handles clause names one of them is attached when the field is assigned, and detached when
    ''' the field is reassigned or set to Nothing.
    ''' </summary>
    Friend WithEvents Tab_Note As System.Windows.Controls.TabItem
    Friend WithEvents T_Note As System.Windows.Controls.TextBox
    Friend WithEvents Btn_Note As System.Windows.Controls.Button
    Friend WithEvents Liv_Cli_Note As System.Windows.Controls.ListView
    ''' <summary>
    ''' Being Friend, Menu_Note and its two MenuItem fields can be reached from any code in the same
    ''' assembly, not only from ClientWindow.
    ''' </summary>
    Friend WithEvents Menu_Note As System.Windows.Controls.ContextMenu
    Friend WithEvents Menu_Note_Rec As System.Windows.Controls.MenuItem
    Friend WithEvents Menu_Note_Del As System.Windows.Controls.MenuItem
    Friend WithEvents Tab_Sms As System.Windows.Controls.TabItem
    ''' <summary>
    ''' These labels take their displayed text through Content, which accepts any object.
    ''' </summary>
    Friend WithEvents L_Oggetto As System.Windows.Controls.Label
    Friend WithEvents L_Testo As System.Windows.Controls.Label
    Friend WithEvents L_Caratteri As System.Windows.Controls.Label
    ''' <summary>
    ''' Unlike the other L_ controls, this is a TextBlock. Its text is set through Text, not
    ''' Content.
    ''' </summary>
    Friend WithEvents L_Leg As System.Windows.Controls.TextBlock
    Friend WithEvents T_Txt As System.Windows.Controls.TextBox
    Friend WithEvents Btn_Canc As System.Windows.Controls.Button
    Friend WithEvents Btn_Save As System.Windows.Controls.Button
    Friend WithEvents Btn_PunAdd As System.Windows.Controls.Button
    Friend WithEvents Btn_PunDel As System.Windows.Controls.Button
    Friend WithEvents Btn_CreAdd As System.Windows.Controls.Button
    Friend WithEvents Btn_CreDel As System.Windows.Controls.Button
    Friend WithEvents Btn_PriPri As System.Windows.Controls.Button
    Friend WithEvents Btn_Sc As System.Windows.Controls.Button
    ''' <summary>
    ''' Img_Sc is an Image and shows nothing until its Source is set.
    ''' </summary>
    Friend WithEvents Img_Sc As System.Windows.Controls.Image
    Friend WithEvents L_Sc As System.Windows.Controls.Label
    Friend WithEvents Btn_PriRep As System.Windows.Controls.Button
    Friend WithEvents Btn_PriMai As System.Windows.Controls.Button
    ''' <summary>
    ''' Setting IsEnabled to False on either send button stops its Click event from firing.
    ''' </summary>
    Friend WithEvents Btn_SSms_Send As System.Windows.Controls.Button
    Friend WithEvents Btn_Mail_Send As System.Windows.Controls.Button

#End Region

End Class
