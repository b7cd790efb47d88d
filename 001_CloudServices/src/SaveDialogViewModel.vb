Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

''' <summary>Daten der Auswahldialoge: eine Tabelle mit der Spalte "Checked" und die Befehle zum Auswählen</summary>
Public Class SaveDialogViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_Data As DataView
    Public Property Data As DataView
        Get
            Return m_Data
        End Get
        Set(value As DataView)
            m_Data = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Data"))
            CommandSelectAllTypes.RaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>Hakt alle Zeilen der übergebenen Sicht an</summary>
    Public ReadOnly Property CommandSelectAll As New DelegateCommand(Of DataView)(Sub(v) SetChecked(v, Function(c) True), Function(v) v IsNot Nothing)
    ''' <summary>Kehrt die Haken der übergebenen Sicht um</summary>
    Public ReadOnly Property CommandInvertSelect As New DelegateCommand(Of DataView)(Sub(v) SetChecked(v, Function(c) Not c), Function(v) v IsNot Nothing)
    ''' <summary>Hakt alle Zeilen von Data an</summary>
    Public ReadOnly Property CommandSelectAllTypes As New DelegateCommand(Of Object)(Sub(o) SetChecked(Data, Function(c) True), Function(o) Data IsNot Nothing AndAlso Data.Count > 0)

    Private Shared Sub SetChecked(view As DataView, f As Func(Of Boolean, Boolean))
        For Each rv As DataRowView In view.Cast(Of DataRowView).ToList
            rv.Row("Checked") = f(Not IsDBNull(rv.Row("Checked")) AndAlso CBool(rv.Row("Checked")))
        Next
    End Sub
End Class
