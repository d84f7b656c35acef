' Stand-in for the Telerik UI for WPF controls the applications use (XAML namespace
' http://schemas.telerik.com/2008/xaml/presentation): RadTreeView(Item), RadComboBox(Item),
' RadMaskedTextInput, RadContextMenu, RadGridView with its columns, rows, cells and event
' arguments, its automation peer, Office2019Palette and ParentOfType. Each is built on the WPF
' control that does the same job.
Imports System.Runtime.CompilerServices
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports Telerik.Windows.Controls.GridView

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.GridView")>

Namespace Telerik.Windows.Controls

    ''' <summary>A TreeView whose SelectedItem can be bound both ways.</summary>
    Public Class RadTreeView
        Inherits TreeView

        Public Shared Shadows ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(RadTreeView),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, RadTreeView).Select(e.NewValue)))

        Public Shadows Property SelectedItem As Object
            Get
                Return GetValue(SelectedItemProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            MyBase.OnSelectedItemChanged(e)
            SetCurrentValue(SelectedItemProperty, e.NewValue)
        End Sub

        Private Sub [Select](item As Object)
            If item Is Nothing OrElse Object.Equals(MyBase.SelectedItem, item) Then Return
            ' Only items whose containers are already generated get selected, so one under a
            ' never-expanded node stays unselected while SelectedItem still holds it, whereas
            ' Telerik's tree selects by data item.
            Dim container = If(TryCast(item, TreeViewItem), FindContainer(Me, item))
            If container IsNot Nothing Then container.IsSelected = True
        End Sub

        Private Shared Function FindContainer(parent As ItemsControl, item As Object) As TreeViewItem
            Dim found = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If found IsNot Nothing Then Return found
            For Each child In parent.Items
                Dim childContainer = TryCast(parent.ItemContainerGenerator.ContainerFromItem(child), ItemsControl)
                If childContainer IsNot Nothing Then
                    found = FindContainer(childContainer, item)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New RadTreeViewItem()
        End Function
    End Class

    Public Class RadTreeViewItem
        Inherits TreeViewItem

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New RadTreeViewItem()
        End Function
    End Class

    Public Class RadComboBox
        Inherits ComboBox
    End Class

    Public Class RadComboBoxItem
        Inherits ComboBoxItem
    End Class

    Public Class RadContextMenu
        Inherits ContextMenu
    End Class

    ''' <summary>A text box no longer than its Mask ("##:##" takes five characters).</summary>
    Public Class RadMaskedTextInput
        Inherits TextBox

        Private _Mask As String
        Public Property Mask As String
            Get
                Return _Mask
            End Get
            Set(value As String)
                _Mask = value
                ' Only the length is limited, whereas Telerik's control also checks each typed
                ' character against the mask and shows placeholders for empty places.
                MaxLength = If(value, "").Length
            End Set
        End Property
    End Class

    Public Enum ColorVariation
        Light
        Dark
    End Enum

    ''' <summary>The colours of the current theme.</summary>
    Public Class Office2019Palette
        Public Shared ReadOnly Property Palette As New Office2019Palette()

        Public Property MainBackgroundColor As Color
        Public Property MainForegroundColor As Color
        Public Property AlternativeBackgroundColor As Color
        Public Property ReadOnlyBackgroundColor As Color
        Public Property AccentBackgroundColor As Color

        Public Sub New()
            Apply(Me, ColorVariation.Light)
        End Sub

        Public Shared Sub LoadPreset(variation As ColorVariation)
            Apply(Palette, variation)
        End Sub

        Private Shared Sub Apply(target As Office2019Palette, variation As ColorVariation)
            Dim dark = variation = ColorVariation.Dark
            target.MainBackgroundColor = If(dark, Color.FromRgb(&H2B, &H2B, &H2B), Colors.White)
            target.MainForegroundColor = If(dark, Colors.White, Colors.Black)
            target.AlternativeBackgroundColor = If(dark, Color.FromRgb(&H3C, &H3C, &H3C), Color.FromRgb(&HF3, &HF3, &HF3))
            target.ReadOnlyBackgroundColor = If(dark, Color.FromRgb(&H33, &H33, &H33), Color.FromRgb(&HE6, &HE6, &HE6))
            target.AccentBackgroundColor = Color.FromRgb(&H25, &H72, &HC2)
        End Sub
    End Class

    Public Module ParentOfTypeExtensions
        ''' <summary>The nearest ancestor of type T, through the visual tree, else the logical tree.</summary>
        <Extension()>
        Public Function ParentOfType(Of T As DependencyObject)(element As DependencyObject) As T
            Dim current = element
            Do
                Dim parent As DependencyObject = Nothing
                If TypeOf current Is Visual OrElse TypeOf current Is Media3D.Visual3D Then parent = VisualTreeHelper.GetParent(current)
                If parent Is Nothing Then parent = LogicalTreeHelper.GetParent(current)
                current = parent
            Loop Until current Is Nothing OrElse TypeOf current Is T
            Return TryCast(current, T)
        End Function
    End Module

    Public Class GridViewSortingEventArgs
        Inherits EventArgs
        Public Sub New(column As GridViewColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As GridViewColumn
        Public Property Cancel As Boolean
    End Class

    Public Class GridViewPreparingCellForEditEventArgs
        Inherits EventArgs
        Public Sub New(column As GridViewColumn, row As GridViewRow, editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs)
            Me.Column = column
            Me.Row = row
            Me.EditingElement = editingElement
            Me.EditingEventArgs = editingEventArgs
        End Sub
        Public ReadOnly Property Column As GridViewColumn
        Public ReadOnly Property Row As GridViewRow
        Public ReadOnly Property EditingElement As FrameworkElement
        Public ReadOnly Property EditingEventArgs As RoutedEventArgs
        Public Property Cancel As Boolean
    End Class

    ''' <summary>A DataGrid whose sorting and editing can be cancelled by the handlers.</summary>
    Public Class RadGridView
        Inherits DataGrid

        Public Shadows Event Sorting As EventHandler(Of GridViewSortingEventArgs)
        Public Shadows Event PreparingCellForEdit As EventHandler(Of GridViewPreparingCellForEditEventArgs)
        Public Event DataLoaded As EventHandler

        ''' <summary>
        ''' Stored only and False by default, while Telerik's grid shows a group panel by default
        ''' and this setting hides it.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean

        Public Property RowIndicatorVisibility As Visibility
            Get
                Return If(HeadersVisibility.HasFlag(DataGridHeadersVisibility.Row), Visibility.Visible, Visibility.Collapsed)
            End Get
            Set(value As Visibility)
                HeadersVisibility = If(value = Visibility.Visible, DataGridHeadersVisibility.All, DataGridHeadersVisibility.Column)
            End Set
        End Property

        Public Sub New()
            ' Telerik's RadGridView generates columns from the items by default, but here only
            ' declared columns appear.
            AutoGenerateColumns = False
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New GridViewRow()
        End Function

        Protected Overrides Sub OnSorting(eventArgs As DataGridSortingEventArgs)
            Dim args As New GridViewSortingEventArgs(TryCast(eventArgs.Column, GridViewColumn))
            RaiseEvent Sorting(Me, args)
            If args.Cancel Then
                eventArgs.Handled = True
            Else
                MyBase.OnSorting(eventArgs)
            End If
        End Sub

        Protected Overrides Sub OnPreparingCellForEdit(e As DataGridPreparingCellForEditEventArgs)
            Dim cell = TryCast(e.EditingElement, GridViewCell)
            Dim args As New GridViewPreparingCellForEditEventArgs(TryCast(e.Column, GridViewColumn), TryCast(e.Row, GridViewRow),
                                                                  If(TryCast(cell?.Content, FrameworkElement), e.EditingElement), If(e.EditingEventArgs, New RoutedEventArgs()))
            RaiseEvent PreparingCellForEdit(Me, args)
            If args.Cancel Then
                Dispatcher.BeginInvoke(Sub() CancelEdit(DataGridEditingUnit.Cell))
            Else
                MyBase.OnPreparingCellForEdit(e)
            End If
        End Sub

        Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
            MyBase.OnItemsSourceChanged(oldValue, newValue)
            ' Raised once per ItemsSource change, after layout, whereas Telerik's grid raises it
            ' again after sorting, filtering and grouping.
            Dispatcher.BeginInvoke(Sub() RaiseEvent DataLoaded(Me, EventArgs.Empty), Threading.DispatcherPriority.Loaded)
        End Sub

        Protected Overrides Function OnCreateAutomationPeer() As AutomationPeer
            Return New Automation.Peers.RadGridViewAutomationPeer(Me)
        End Function
    End Class

    ''' <summary>A column shown through CellTemplate (CellEditTemplate when editing), tagged with Tag.</summary>
    Public Class GridViewColumn
        Inherits DataGridTemplateColumn

        Public Shared ReadOnly TagProperty As DependencyProperty = DependencyProperty.Register("Tag", GetType(Object), GetType(GridViewColumn))

        Public Property Tag As Object
            Get
                Return GetValue(TagProperty)
            End Get
            Set(value As Object)
                SetValue(TagProperty, value)
            End Set
        End Property

        Public Property CellEditTemplate As DataTemplate
            Get
                Return CellEditingTemplate
            End Get
            Set(value As DataTemplate)
                CellEditingTemplate = value
            End Set
        End Property

        Protected Overridable Function CreateElement(cell As DataGridCell, dataItem As Object, editing As Boolean) As FrameworkElement
            Return If(editing, MyBase.GenerateEditingElement(cell, dataItem), MyBase.GenerateElement(cell, dataItem))
        End Function

        Protected NotOverridable Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            ' The content is wrapped in a GridViewCell inside the DataGridCell, whereas in
            ' Telerik's grid the GridViewCell is the cell itself.
            Return New GridViewCell(Me, CreateElement(cell, dataItem, False))
        End Function

        Protected NotOverridable Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return New GridViewCell(Me, CreateElement(cell, dataItem, True))
        End Function
    End Class

    ''' <summary>A column bound to DataMemberBinding: text when no template is given, sorted by its path.</summary>
    Public Class GridViewDataColumn
        Inherits GridViewColumn

        Private _DataMemberBinding As Binding
        Public Property DataMemberBinding As Binding
            Get
                Return _DataMemberBinding
            End Get
            Set(value As Binding)
                _DataMemberBinding = value
                SortMemberPath = value?.Path?.Path
            End Set
        End Property

        Protected Overrides Function CreateElement(cell As DataGridCell, dataItem As Object, editing As Boolean) As FrameworkElement
            Dim template = If(editing, If(CellEditingTemplate, CellTemplate), CellTemplate)
            If template IsNot Nothing OrElse DataMemberBinding Is Nothing Then Return MyBase.CreateElement(cell, dataItem, editing)
            ' Every value is shown and edited as text, whereas Telerik's data column picks a check
            ' box for Boolean and a date picker for DateTime values.
            If editing AndAlso Not IsReadOnly Then
                Dim box As New TextBox()
                box.SetBinding(TextBox.TextProperty, DataMemberBinding)
                Return box
            End If
            Dim block As New TextBlock()
            block.SetBinding(TextBlock.TextProperty, DataMemberBinding)
            Return block
        End Function
    End Class

End Namespace

Namespace Telerik.Windows.Controls.GridView

    Public Class GridViewRow
        Inherits DataGridRow
    End Class

    ''' <summary>Holds one cell's content; knows its column and row and leaves edit mode on request.</summary>
    Public Class GridViewCell
        Inherits ContentControl

        Public Sub New(column As GridViewColumn, content As FrameworkElement)
            Me.Column = column
            Me.Content = content
            Focusable = False
        End Sub

        Public ReadOnly Property Column As GridViewColumn

        Public ReadOnly Property ParentRow As GridViewRow
            Get
                Return Me.ParentOfType(Of GridViewRow)()
            End Get
        End Property

        Public Property IsInEditMode As Boolean
            Get
                Return If(Me.ParentOfType(Of DataGridCell)()?.IsEditing, False)
            End Get
            Set(value As Boolean)
                Dim grid = Me.ParentOfType(Of DataGrid)()
                If grid Is Nothing Then Return
                If value Then
                    ' BeginEdit acts on the grid's current cell, which need not be this one,
                    ' whereas Telerik's setter puts this cell itself into edit mode.
                    grid.Dispatcher.BeginInvoke(Sub() grid.BeginEdit())
                Else
                    grid.Dispatcher.BeginInvoke(Sub() grid.CancelEdit(DataGridEditingUnit.Cell))
                End If
            End Set
        End Property
    End Class

End Namespace

Namespace Telerik.Windows.Automation.Peers

    ''' <summary>The grid's automation peer: the DataGrid's own peer answers for it.</summary>
    Public Class RadGridViewAutomationPeer
        Inherits FrameworkElementAutomationPeer

        Private ReadOnly _Inner As DataGridAutomationPeer

        Public Sub New(owner As Controls.RadGridView)
            MyBase.New(owner)
            _Inner = New DataGridAutomationPeer(owner)
        End Sub

        ''' <summary>How many row and cell peers the grid may keep.</summary>
        Public Property MaxCachedPeersSize As Integer = Integer.MaxValue

        Protected Overrides Function GetChildrenCore() As List(Of AutomationPeer)
            Return _Inner.GetChildren()
        End Function

        Public Overrides Function GetPattern(patternInterface As PatternInterface) As Object
            Return _Inner.GetPattern(patternInterface)
        End Function

        Protected Overrides Function GetAutomationControlTypeCore() As AutomationControlType
            Return AutomationControlType.DataGrid
        End Function
    End Class

End Namespace
