' Declares the designer-generated part of a Windows Forms dialog that implements IPersonSelector:
' the control fields the designer wires up, plus private fields for strings, a data source, a
' combo-box binding and three objects of types nested in FIPASelect. Friend WithEvents lets
' handlers declared with Handles attach to a control and re-attach whenever that field is
' reassigned. Option Strict On forbids implicit narrowing, so values read from these controls need
' explicit conversion.
Option Strict On
Option Explicit On

Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Persons
Imports TORTERIO.BLL.Appointments
Imports System.Data.SqlClient
Imports RKVView.BLL.Helpers
Imports System.Windows.Forms
Imports RKVView.BLL
Imports PlugInLib
Imports System.ComponentModel

Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FIPASelect
    Inherits System.Windows.Forms.Form
    Implements TORTERIO.BLL.Persons.IPersonSelector

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Designer-managed control fields; renaming one also requires matching changes in the designer
    ''' initialization and in every Handles clause that refers to it.
    ''' </summary>
    Friend WithEvents txtPNREN As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents optWeib As RadioButton
    Friend WithEvents optMann As RadioButton
    Friend WithEvents Label20 As Label
    Friend WithEvents datEinEN As DateTimePicker
    Friend WithEvents Label21 As Label
    Friend WithEvents txtAKGR2KEN As TextBox
    Friend WithEvents Label22 As Label
    Friend WithEvents txtAKGR2LEN As TextBox
    Friend WithEvents Label23 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents txtBTITKEN As TextBox
    Friend WithEvents txtBTITLEN As TextBox
    Friend WithEvents Label25 As Label
    Friend WithEvents txtFTITKEN As TextBox
    Friend WithEvents Label26 As Label
    Friend WithEvents txtFTITLEN As TextBox
    Friend WithEvents cmbPersType As ComboBox
    Friend WithEvents Label27 As Label
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents cmdCancelEN As Button
    Friend WithEvents cmdOKEN As Button
    Friend WithEvents Panel6 As Panel
    Friend WithEvents panCommandsEx As Panel
    Friend WithEvents cmdDeleteExt As Button
    Friend WithEvents Label28 As Label
    Friend WithEvents datAusEN As DateTimePicker
    Friend WithEvents Label29 As Label
    Friend WithEvents cmbDSTNRKNewEx As ComboBox
    Friend WithEvents datGebDat As DateTimePicker
    Friend WithEvents cmdEditExt As Button
    Friend WithEvents Label30 As Label
    Friend WithEvents cmbORGBEZNewExt As ComboBox
    Friend WithEvents tpPTyp As TabPage
    Friend WithEvents cmdPTypCancel As Button
    Friend WithEvents cmdPTypSave As Button
    Friend WithEvents chkPersTypen As CheckBox
    Friend WithEvents panPTyp As Panel
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents Label31 As Label
    Friend WithEvents cmbFilterExtPersTyp As ComboBox
    Friend WithEvents Label17 As Label
    Friend WithEvents txtPNR As TextBox
    ''' <summary>
    ''' Typed as the custom TORTERIO_DataGridView rather than the standard DataGridView, so its
    ''' behaviour comes from that class.
    ''' </summary>
    Friend WithEvents dgMitarbeitertypen As TORTERIO_DataGridView

    ''' <summary>
    ''' Being Const, this one-character value is compiled into each place that uses it.
    ''' </summary>
    Private Const SepPNR As String = ";"

    ''' <summary>
    ''' Both strings start as Nothing, not an empty string, until assigned.
    ''' </summary>
    Private m_PNRs As String, m_Names As String
    ''' <summary>
    ''' Starts as False until set.
    ''' </summary>
    Private m_ShowVirtuellePersonen As Boolean
    Private m_dataSource As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_BindingCMBNames As System.Windows.Forms.Binding
    ''' <summary>
    ''' These three fields use classes nested in FIPASelect and stay Nothing until assigned.
    ''' </summary>
    Private m_FormContent As FIPASelect.FormContent
    Private m_FormInitialState As FIPASelect.FormInitialState
    Private m_ExternalActions As FIPASelect.ExternalActions

End Class

End Namespace
