' Stand-in for MahApps.Metro (MahApps.Metro.Controls, xmlns http://metro.mahapps.com/winfx/xaml/controls),
' which no registry serves here: MetroProgressBar is WPF's ProgressBar with WPF's own style.
Imports System.Windows

<Assembly: System.Windows.Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace MahApps.Metro.Controls

    Public Class MetroProgressBar
        Inherits System.Windows.Controls.ProgressBar

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(MetroProgressBar), New FrameworkPropertyMetadata(GetType(System.Windows.Controls.ProgressBar)))
        End Sub

    End Class

End Namespace
