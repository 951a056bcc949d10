' Stands in for Telerik UI for WPF (Telerik.Windows.Controls): each control the parts use, on its stock WPF twin.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

Public Class RadButton
    Inherits Button
End Class

Public Class RadToggleButton
    Inherits ToggleButton
End Class

Public Class RadComboBox
    Inherits ComboBox
End Class

Public Class RadTabControl
    Inherits TabControl
End Class

Public Class RadTabItem
    Inherits TabItem
End Class

Public Class RadGridView
    Inherits DataGrid
End Class
