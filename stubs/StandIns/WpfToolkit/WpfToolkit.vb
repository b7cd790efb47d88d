' Stand-in for the WPF Toolkit (Microsoft.Windows.Controls, xmlns http://schemas.microsoft.com/wpf/2008/toolkit),
' which no registry serves here. Its DataGrid and DatePicker went into WPF 4 itself, so these classes
' are WPF's own controls under the toolkit's names, drawn with WPF's styles.
Imports System.Windows

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")>

Namespace Microsoft.Windows.Controls

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DataGrid), New FrameworkPropertyMetadata(GetType(System.Windows.Controls.DataGrid)))
        End Sub

        ''' <summary>The grid's columns, seen as toolkit columns.</summary>
        Public Shadows ReadOnly Property Columns As List(Of DataGridColumn)
            Get
                Return MyBase.Columns.Select(Function(c) New DataGridColumn(c)).ToList
            End Get
        End Property

    End Class

    ''' <summary>A column of the grid: header and visibility are those of WPF's column.</summary>
    Public Class DataGridColumn

        Private ReadOnly m_Column As System.Windows.Controls.DataGridColumn

        Friend Sub New(column As System.Windows.Controls.DataGridColumn)
            m_Column = column
        End Sub

        Public ReadOnly Property Header As Object
            Get
                Return m_Column.Header
            End Get
        End Property

        Public Property Visibility As Visibility
            Get
                Return m_Column.Visibility
            End Get
            Set(value As Visibility)
                m_Column.Visibility = value
            End Set
        End Property

    End Class

    Public Class DatePicker
        Inherits System.Windows.Controls.DatePicker

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DatePicker), New FrameworkPropertyMetadata(GetType(System.Windows.Controls.DatePicker)))
        End Sub

    End Class

End Namespace
