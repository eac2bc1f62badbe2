' Stand-in for the Fluent.Ribbon control library, which the package registry here does not serve.
' It holds only the types and members iConverter uses, each built on the nearest WPF control so that
' it works as that control; Themes/Generic.xaml gives the Ribbon and RibbonGroupBox their layout.

<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Friend Module HeaderContent
    ''' <summary>
    ''' Shows a Header as the content of a control whose WPF base has no header of its own.
    ''' </summary>
    Friend Sub ShowHeader(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Controls.ContentControl).Content = e.NewValue
    End Sub
End Module

Public Class RibbonWindow
    Inherits Window
End Class

''' <summary>
''' A tab control whose tabs are RibbonTabItems, with the Menu (the Backstage) and the headers of
''' the contextual groups above the tab strip.
''' </summary>
Public Class Ribbon
    Inherits Controls.TabControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(Ribbon), New FrameworkPropertyMetadata(GetType(Ribbon)))
    End Sub

    Public Shared ReadOnly MenuProperty As DependencyProperty = DependencyProperty.Register("Menu", GetType(UIElement), GetType(Ribbon), New PropertyMetadata(AddressOf OnMenuChanged))
    Public Property Menu As UIElement
        Get
            Return CType(GetValue(MenuProperty), UIElement)
        End Get
        Set(value As UIElement)
            SetValue(MenuProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The Menu is a logical child, so names and bindings inside it resolve in the window.
    ''' </summary>
    Private Shared Sub OnMenuChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ribbon = CType(d, Ribbon)
        If e.OldValue IsNot Nothing Then ribbon.RemoveLogicalChild(e.OldValue)
        If e.NewValue IsNot Nothing Then ribbon.AddLogicalChild(e.NewValue)
    End Sub

    Protected Overrides ReadOnly Property LogicalChildren As Collections.IEnumerator
        Get
            Dim children As New List(Of Object)
            Dim inherited = MyBase.LogicalChildren
            While inherited IsNot Nothing AndAlso inherited.MoveNext()
                children.Add(inherited.Current)
            End While
            If Menu IsNot Nothing Then children.Add(Menu)
            Return children.GetEnumerator()
        End Get
    End Property

    Public ReadOnly Property ContextualGroups As New ObservableCollection(Of RibbonContextualTabGroup)
End Class

Public Class RibbonContextualTabGroup
    Inherits Controls.Label

    Public Shared ReadOnly HeaderProperty As DependencyProperty = Button.HeaderProperty.AddOwner(GetType(RibbonContextualTabGroup))
    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' A tab of the ribbon; one that belongs to a contextual Group is shown only while that group is.
''' </summary>
Public Class RibbonTabItem
    Inherits Controls.TabItem

    Public Shared ReadOnly GroupProperty As DependencyProperty = DependencyProperty.Register("Group", GetType(RibbonContextualTabGroup), GetType(RibbonTabItem), New PropertyMetadata(AddressOf OnGroupChanged))
    Public Property Group As RibbonContextualTabGroup
        Get
            Return CType(GetValue(GroupProperty), RibbonContextualTabGroup)
        End Get
        Set(value As RibbonContextualTabGroup)
            SetValue(GroupProperty, value)
        End Set
    End Property

    Private Shared Sub OnGroupChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim tab = CType(d, RibbonTabItem)
        If e.NewValue Is Nothing Then
            Data.BindingOperations.ClearBinding(tab, VisibilityProperty)
        Else
            tab.SetBinding(VisibilityProperty, New Data.Binding("Visibility") With {.Source = e.NewValue})
        End If
    End Sub
End Class

Public Class RibbonGroupBox
    Inherits Controls.HeaderedItemsControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RibbonGroupBox), New FrameworkPropertyMetadata(GetType(RibbonGroupBox)))
    End Sub
End Class

''' <summary>
''' The application menu: a "File" header that unfolds its BackstageTabControl.
''' </summary>
Public Class Backstage
    Inherits Controls.Expander

    Public Sub New()
        Header = "File"
    End Sub
End Class

''' <summary>
''' A tab control with the tab strip on the left, where plain buttons stand beside the tabs.
''' </summary>
Public Class BackstageTabControl
    Inherits Controls.TabControl

    Public Sub New()
        TabStripPlacement = Controls.Dock.Left
    End Sub

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is UIElement
    End Function
End Class

Public Class BackstageTabItem
    Inherits Controls.TabItem
End Class

Public Class Button
    Inherits Controls.Button

    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(Button), New PropertyMetadata(AddressOf ShowHeader))
    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SizeDefinitionProperty As DependencyProperty = DependencyProperty.Register("SizeDefinition", GetType(String), GetType(Button))
    Public Property SizeDefinition As String
        Get
            Return CStr(GetValue(SizeDefinitionProperty))
        End Get
        Set(value As String)
            SetValue(SizeDefinitionProperty, value)
        End Set
    End Property
End Class

Public Class ComboBox
    Inherits Controls.ComboBox

    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(ComboBox))
    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' A checkable button whose drop-down, its ItemsSource, opens with a right click.
''' </summary>
Public Class SplitButton
    Inherits Controls.Primitives.ToggleButton

    Public Sub New()
        ContextMenu = New Controls.ContextMenu With {.PlacementTarget = Me, .Placement = Controls.Primitives.PlacementMode.Bottom}
        ContextMenu.SetBinding(Controls.ItemsControl.ItemsSourceProperty, New Data.Binding("ItemsSource") With {.Source = Me})
    End Sub

    Public Shared ReadOnly HeaderProperty As DependencyProperty = Button.HeaderProperty.AddOwner(GetType(SplitButton))
    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SizeDefinitionProperty As DependencyProperty = Button.SizeDefinitionProperty.AddOwner(GetType(SplitButton))
    Public Property SizeDefinition As String
        Get
            Return CStr(GetValue(SizeDefinitionProperty))
        End Get
        Set(value As String)
            SetValue(SizeDefinitionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Collections.IEnumerable), GetType(SplitButton))
    Public Property ItemsSource As Collections.IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), Collections.IEnumerable)
        End Get
        Set(value As Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' A list of items laid out in rows.
''' </summary>
Public Class InRibbonGallery
    Inherits Controls.ListBox

    Public Sub New()
        ItemsPanel = New Controls.ItemsPanelTemplate(New FrameworkElementFactory(GetType(Controls.WrapPanel)))
    End Sub

    Public Shared ReadOnly MinItemsInRowProperty As DependencyProperty = DependencyProperty.Register("MinItemsInRow", GetType(Integer), GetType(InRibbonGallery))
    Public Property MinItemsInRow As Integer
        Get
            Return CInt(GetValue(MinItemsInRowProperty))
        End Get
        Set(value As Integer)
            SetValue(MinItemsInRowProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxItemsInRowProperty As DependencyProperty = DependencyProperty.Register("MaxItemsInRow", GetType(Integer), GetType(InRibbonGallery))
    Public Property MaxItemsInRow As Integer
        Get
            Return CInt(GetValue(MaxItemsInRowProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxItemsInRowProperty, value)
        End Set
    End Property
End Class

''' <summary>
''' A menu item whose check is exclusive within its GroupName among the items of the same menu.
''' </summary>
Public Class MenuItem
    Inherits Controls.MenuItem

    Public Shared ReadOnly GroupNameProperty As DependencyProperty = DependencyProperty.Register("GroupName", GetType(String), GetType(MenuItem))
    Public Property GroupName As String
        Get
            Return CStr(GetValue(GroupNameProperty))
        End Get
        Set(value As String)
            SetValue(GroupNameProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnChecked(e As RoutedEventArgs)
        MyBase.OnChecked(e)
        Dim owner = Controls.ItemsControl.ItemsControlFromItemContainer(Me)
        If String.IsNullOrEmpty(GroupName) OrElse owner Is Nothing Then Return
        For Each item In owner.Items.OfType(Of MenuItem)()
            If item IsNot Me AndAlso item.GroupName = GroupName Then item.IsChecked = False
        Next
    End Sub
End Class
