' Declares the controls and state of a Windows Forms window built around a DataGridView, with a
' BindingNavigator for stepping through rows, nested TableLayoutPanels and Panels for layout, and
' buttons for closing, adding, editing and deleting. Every control field is Friend WithEvents, so
' code in the same assembly can reach it and methods can attach to its events through Handles
' clauses. The remaining fields are private and start as Nothing, so they must be assigned before
' use.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TableLayoutPanel_2 As TableLayoutPanel
    Friend WithEvents btn_Close As Button
    Friend WithEvents TblLayot_List As TableLayoutPanel
    Friend WithEvents TableLayoutPanel_0_Главная As TableLayoutPanel
    Friend WithEvents dtGrid As DataGridView
    Friend WithEvents Panel_2_ИнфоОСтроках As Panel
    Friend WithEvents bdNavigator As BindingNavigator
    Friend WithEvents BindingNavigatorCountItem As ToolStripLabel
    Friend WithEvents BindingNavigatorMoveFirstItem As ToolStripButton
    Friend WithEvents BindingNavigatorMovePreviousItem As ToolStripButton
    Friend WithEvents BindingNavigatorSeparator As ToolStripSeparator
    Friend WithEvents BindingNavigatorPositionItem As ToolStripTextBox
    Friend WithEvents BindingNavigatorSeparator1 As ToolStripSeparator
    Friend WithEvents BindingNavigatorMoveNextItem As ToolStripButton
    Friend WithEvents BindingNavigatorMoveLastItem As ToolStripButton
    Friend WithEvents BindingNavigatorSeparator2 As ToolStripSeparator
    Friend WithEvents btn_СброситьФильтры As ToolStripButton
    Friend WithEvents lbl_Lesn As ToolStripLabel
    Friend WithEvents ToolStripLabel1 As ToolStripLabel
    Friend WithEvents lbl_Explation As ToolStripLabel
    Friend WithEvents Panel_15 As Panel
    Friend WithEvents Panel_5_ФильтрПрекр As Panel
    Friend WithEvents Label4 As Label
    Friend WithEvents Panel_9 As Panel
    Friend WithEvents TableLayoutPanel_9 As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents btn_Break_Pol As Button
    Friend WithEvents Panel_0 As Panel
    Friend WithEvents TableLayoutPanel_0 As TableLayoutPanel
    Friend WithEvents lbl_Лесничество As Label
    Friend WithEvents Panel_16 As Panel
    Friend WithEvents TableLayoutPanel_16 As TableLayoutPanel
    Friend WithEvents Label3 As Label
    Friend WithEvents Panel_8 As Panel
    Friend WithEvents TableLayoutPanel_8 As TableLayoutPanel
    Friend WithEvents Label5 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TableLayoutPanel_14 As TableLayoutPanel
    Friend WithEvents Label7 As Label
    Friend WithEvents btn_Добавить As Button
    Friend WithEvents btn_Редактировать As Button
    Friend WithEvents btn_УдалитьЗапись As Button
    Friend WithEvents Label2 As Label

    ''' <summary>
    ''' Holds Nothing until assigned, so calling a String method on it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Dim modeForm_ As String

    ''' <summary>
    ''' Both BindingSource fields are declared without New, so each stays Nothing until code
    ''' constructs one; reaching their members before that throws NullReferenceException.
    ''' </summary>
    Dim bsCountry As BindingSource
    Dim bsGrid As BindingSource
    'Основной запрос заполнения грида 
    'список колонок гриды которые не скрываются
    Dim list_Columns_Fix As List(Of String)

    'для хранения значения выбраного в cmb элмента

End Class
