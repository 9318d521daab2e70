' Stand-in for the MahApps.Metro library, which no package registry reachable here serves.
' It holds only what MTBX2 uses: a MetroWindow is a plain Window that shows its RightWindowCommands
' at the top right, above its content (Themes/Generic.xaml); WindowCommands holds those commands.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Namespace Global.MahApps.Metro.Controls

    Public Class MetroWindow
        Inherits Window

        Public Shared ReadOnly RightWindowCommandsProperty As DependencyProperty =
            DependencyProperty.Register("RightWindowCommands", GetType(WindowCommands), GetType(MetroWindow))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(MetroWindow), New FrameworkPropertyMetadata(GetType(MetroWindow)))
        End Sub

        Public Property RightWindowCommands As WindowCommands
            Get
                Return CType(GetValue(RightWindowCommandsProperty), WindowCommands)
            End Get
            Set(value As WindowCommands)
                SetValue(RightWindowCommandsProperty, value)
            End Set
        End Property
    End Class

    Public Class WindowCommands
        Inherits ItemsControl
    End Class

End Namespace
