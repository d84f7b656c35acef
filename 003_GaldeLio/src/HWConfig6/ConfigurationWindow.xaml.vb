' Edits the per-line settings of hardware devices through the HWConfigViewModel passed to the
' constructor. On load the window opens the server connection, queries the hardware and then
' clears the edited flag. The grid's sorting and edit-start events are intercepted per column:
' most columns never enter in-cell editing; instead the handler changes the current device's Line
' objects directly or opens a dialog, and sets BeenEdited. OK validates and writes the
' configuration, closing with DialogResult True only if both succeed, while Cancel closes with
' False.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Input
Imports System.Windows.Markup
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardwareServiceCore6
Imports Telerik.Windows.Automation.Peers
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Namespace HWConfig6


    Public Class ConfigurationWindow
        Implements INotifyPropertyChanged


        ''' <summary>
        ''' Default colours compared with Line.Color when a line's type flips on an AeqReceiveGpo
        ''' device; a colour is swapped only if it still equals the default of the old type, so
        ''' user-chosen colours survive the flip.
        ''' </summary>
        Private Const DEF_INPUT_COLOUR As Integer = -12799119
        Private Const DEF_OUTPUT_COLOUR As Integer = -10185235

        ''' <summary>
        ''' Column numbers matched against Val(column.Tag), so they must agree with the Tags given
        ''' to the grid's columns; a non-numeric Tag gives 0 and falls into ColumnLine, which
        ''' neither grid handler acts on.
        ''' </summary>
        Private Const ColumnLine As Integer = 0
        Private Const ColumnType As Integer = 1
        Private Const ColumnColor As Integer = 2
        Private Const ColumnActiveLow As Integer = 3
        Private Const ColumnDescription As Integer = 4
        Private Const ColumnVNDTime As Integer = 5
        Private Const ColumnVNDTimeInfo As Integer = 6
        Private Const ColumnVNDOn As Integer = 7
        Private Const ColumnVNDOff As Integer = 8
        Private Const ColumnScript As Integer = 9

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub


        ''' <summary>
        ''' WithEvents keeps the GotHardware handler wired to whichever instance the ViewModel
        ''' setter stores.
        ''' </summary>
        WithEvents _ViewModel As HWConfigViewModel

        Public Property ViewModel As HWConfigViewModel
            Get
                Return _ViewModel
            End Get
            Set(value As HWConfigViewModel)
                If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                    _ViewModel = value
                    NotifyPropertyChanged("ViewModel")
                End If
            End Set
        End Property

        Public Sub New(ByVal vm As HWConfigViewModel)

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            ViewModel = vm

        End Sub


        ''' <summary>
        ''' Order matters: the connection is opened before the hardware query, and BeenEdited is
        ''' reset afterwards so that loading the hardware does not count as a user edit.
        ''' </summary>
        Private Sub ConfigurationWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' Sets the window language from the thread culture so bound values are formatted for
            ' that culture.
            Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            ViewModel.OpenServerConnection()
            ViewModel.QueryHardware()
            ViewModel.BeenEdited = False
        End Sub

        ''' <summary>
        ''' Runs once the window's native handle exists; the background hook is applied only under
        ''' the dark theme.
        ''' </summary>
        Protected Overrides Sub OnSourceInitialized(e As EventArgs)
            If TelerikMethods.Current.IsDarkTheme Then BackgroundColourManager.HookWindowForBackground(Me)
        End Sub

        ''' <summary>
        ''' The colour column never sorts, and clicking the ActiveLow header is turned into a bulk
        ''' toggle instead of a sort.
        ''' </summary>
        Private Sub LinesGridView_Sorting(sender As Object, e As GridViewSortingEventArgs) Handles LinesGridView.Sorting
            Select Case (Val(e.Column.Tag))
                Case ColumnColor
                    e.Cancel = True
                Case ColumnActiveLow
                    e.Cancel = True
                    ' DefaultButton2 makes No the default answer. On Yes every line gets the
                    ' inverse of the first line's value, so mixed lines become uniform: if the
                    ' first line is True, all lines become False.
                    If MsgBox(My.Resources.HWConfigResources.InvertActiveLowQuestionText, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
                        Dim dev As DeviceBase = ViewModel.CurrentDevice.Device
                        Dim ActiveLow As Boolean = Not dev.Lines.First.ActiveLow
                        For Each Line As Line In dev.Lines
                            Line.ActiveLow = ActiveLow
                        Next
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Guard clauses leave without setting Handled when there is no editing element, no
        ''' HWLineViewModel behind it, or no enclosing GridViewCell.
        ''' </summary>
        Private Sub LinesGridView_PreparingCellForEdit(sender As Object, e As GridViewPreparingCellForEditEventArgs) Handles LinesGridView.PreparingCellForEdit
            Dim col As GridViewColumn = e.Column
            Dim row As GridViewRow = e.Row
            Dim border As FrameworkElement = e.EditingElement
            If border Is Nothing Then Exit Sub
            Dim vm As HWLineViewModel = TryCast(border?.DataContext, HWLineViewModel)
            If vm Is Nothing Then Exit Sub
            Dim cell As GridViewCell = border.ParentOfType(Of GridViewCell)()
            If cell Is Nothing Then Exit Sub

            ' Val returns a Double; Select Case compares it with the Integer column constants
            ' numerically.
            Dim colNumber As Double = Val(cell.Column.Tag)
            ' This is the clicked line's own LineIndex, which counts lines from 1, so it does not
            ' depend on the order of the rows in the grid.
            Dim rowNumber As Integer = vm.Line.LineIndex
            Dim Dev As DeviceBase = ViewModel.CurrentDevice.Device

            Select Case colNumber
                ' Line type can be toggled only on virtual network and AeqReceiveGpo devices, or
                ' on XKeys devices whose type is GPIO; every other device cancels the edit and
                ' leaves at once.
                Case ColumnType

                    Select Case Dev.Type
                        Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork, DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
                            ' Virtual devices (or AEQGPO) offer this
                        Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                            Dim XKeysDevice As XKeysDevice = TryCast(Dev, XKeysDevice)
                            If XKeysDevice Is Nothing OrElse XKeysDevice.XKeysDeviceType <> XKeysApi.XKeysDeviceTypeEnum.GPIO Then
                                e.Cancel = True
                                cell.IsInEditMode = False
                                Exit Sub
                            End If
                        Case Else
                            e.Cancel = True
                            cell.IsInEditMode = False
                            Exit Sub
                    End Select
                    Dim newLineType As HardwareLineTypeEnum
                    ' Finds the clicked line by LineIndex and swaps Input and Output. A line of
                    ' any other type keeps its type and newLineType stays at its default value.
                    For Each Line As Line In Dev.Lines
                        If Line.LineIndex = rowNumber Then
                            If Line.LineType = HardwareLineTypeEnum.Input Then
                                Line.LineType = HardwareLineTypeEnum.Output
                                newLineType = HardwareLineTypeEnum.Output
                            ElseIf Line.LineType = HardwareLineTypeEnum.Output Then
                                Line.LineType = HardwareLineTypeEnum.Input
                                newLineType = HardwareLineTypeEnum.Input
                            End If

                            If Dev.Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo Then
                                ' We need to reset all these line types
                                Dim StartNumber As Integer, StopNumber As Integer
                                If rowNumber <= 8 Then
                                    StartNumber = 1
                                    StopNumber = 8
                                ElseIf rowNumber <= 16 Then
                                    StartNumber = 9
                                    StopNumber = 16
                                ElseIf rowNumber <= 24 Then
                                    StartNumber = 17
                                    StopNumber = 24
                                End If
                                For Each Line2 As Line In Dev.Lines
                                    If Line2.LineIndex >= StartNumber AndAlso Line2.LineIndex <= StopNumber Then
                                        Line2.LineType = newLineType
                                        If newLineType = HardwareLineTypeEnum.Input Then
                                            ' Replaces both the lower-case and the proper-case
                                            ' resource words in the description so the text
                                            ' follows the new direction.
                                            Line2.Description = Replace(Line2.Description, My.Resources.HWConfigResources.OutputLCaseText, My.Resources.HWConfigResources.InputLCaseText)
                                            Line2.Description = Replace(Line2.Description, My.Resources.HWConfigResources.OutputPCaseText, My.Resources.HWConfigResources.InputPCaseText)
                                            If Line2.Color = DEF_OUTPUT_COLOUR Then
                                                Line2.Color = DEF_INPUT_COLOUR
                                            End If

                                        ElseIf newLineType = HardwareLineTypeEnum.Output Then
                                            Line2.Description = Replace(Line2.Description, My.Resources.HWConfigResources.InputLCaseText, My.Resources.HWConfigResources.OutputLCaseText)
                                            Line2.Description = Replace(Line2.Description, My.Resources.HWConfigResources.InputPCaseText, My.Resources.HWConfigResources.OutputPCaseText)
                                            If Line2.Color = DEF_INPUT_COLOUR Then
                                                Line2.Color = DEF_OUTPUT_COLOUR
                                            End If

                                        End If
                                    End If
                                Next

                            End If

                            ' BeenEdited is set only when a line with the clicked index was found;
                            ' Exit For stops after the first match.
                            ViewModel.BeenEdited = True
                            Exit For
                        End If
                    Next
                    ' The edit is cancelled even after a successful toggle, because the change has
                    ' already been applied to the Line and no editor is needed.
                    e.Cancel = True
                    cell.IsInEditMode = False

                Case ColumnColor
                    e.Cancel = True
                    cell.IsInEditMode = False

                ' No action here, so the VND time cell enters normal in-cell editing.
                Case ColumnVNDTime

                Case ColumnVNDTimeInfo
                    e.Cancel = True
                    cell.IsInEditMode = False

                Case ColumnVNDOn
                    ' The On command can be edited only when the line's time type is not Never.
                    ' The dialog receives the current encoded text, and the result is written back
                    ' and marked as edited only when ShowDialog returns True.
                    If vm.Line.LineCommand.TimeType <> VNDLineCommand.LineTimeEnum.Never Then
                        Dim vndcw As New VNDLineCommandWindow With {.Owner = Me}
                        vndcw.AllowInsertEncoded = False
                        vndcw.EncodedText = vm.Line.LineCommand.OnCommand
                        If vndcw.ShowDialog Then
                            vm.Line.LineCommand.OnCommand = vndcw.EncodedText
                            ViewModel.BeenEdited = True
                        End If
                    End If
                    e.Cancel = True
                    cell.IsInEditMode = False

                Case ColumnVNDOff
                    ' The Off command follows the same rule as the On command above; the cell
                    ' never stays in edit mode.
                    If vm.Line.LineCommand.TimeType <> VNDLineCommand.LineTimeEnum.Never Then
                        Dim vndcw As New VNDLineCommandWindow With {.Owner = Me}
                        vndcw.AllowInsertEncoded = False
                        vndcw.EncodedText = vm.Line.LineCommand.OffCommand
                        If vndcw.ShowDialog Then
                            vm.Line.LineCommand.OffCommand = vndcw.EncodedText
                            ViewModel.BeenEdited = True
                        End If
                    End If
                    e.Cancel = True
                    cell.IsInEditMode = False

            End Select
            ' Marks the input that started editing as handled for every column that reaches this
            ' point, including the VND time column, which keeps its editor.
            e.EditingEventArgs.Handled = True
        End Sub

        ''' <summary>
        ''' Validate runs before WriteConfiguration, so a validation exception skips the write. Any
        ''' exception is reported and leaves the window open with no DialogResult set.
        ''' </summary>
        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
            Try
                ViewModel.Validate()
                ViewModel.WriteConfiguration()
                Me.DialogResult = True

            Catch ex As Exception
                ReportError(My.Resources.HWConfigResources.ErrSavingHardwareConfigText, ex, False)
            End Try

        End Sub

        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
            Me.DialogResult = False
        End Sub


        ''' <summary>
        ''' Gives the menu the window's view model as its DataContext each time it opens, so its
        ''' bindings resolve against the view model rather than against the element it was opened
        ''' from.
        ''' </summary>
        Private Sub RadContextMenu_Opened(sender As Object, e As RoutedEventArgs)
            Dim rcm As RadContextMenu = TryCast(sender, RadContextMenu)
            rcm.DataContext = Me.ViewModel
        End Sub

        Private Sub Border_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        End Sub

        ''' <summary>
        ''' Moves keyboard focus to the device tree once the view model reports that the hardware
        ''' has arrived.
        ''' </summary>
        Private Sub _ViewModel_GotHardware(sender As Object, e As EventArgs) Handles _ViewModel.GotHardware
            DevicesTreeView.Focus()
        End Sub


        ''' <summary>
        ''' Caps the grid automation peer's cached peers at 100 each time data loads; the cast
        ''' yields Nothing when no RadGridView peer exists, and the cap is then skipped.
        ''' </summary>
        Private Sub LinesGridView_DataLoaded(sender As Object, e As EventArgs) Handles LinesGridView.DataLoaded
            Dim GPeer As RadGridViewAutomationPeer = TryCast(UIElementAutomationPeer.FromElement(Me.LinesGridView), RadGridViewAutomationPeer)
            If GPeer IsNot Nothing Then
                GPeer.MaxCachedPeersSize = 100
            End If
        End Sub

    End Class
End Namespace
