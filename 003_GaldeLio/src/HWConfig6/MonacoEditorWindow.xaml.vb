' Hosts a Monaco code editor inside a WebView2 control as a dialog for editing hardware scripts,
' next to a tree of example snippets that are inserted into the editor on double-click. On Loaded
' the window fills the tree from embedded .js resources and from HWScriptingHelper2 reflection
' data, then calls EnsureMonacoEditorAsync, which creates the browser and waits on a
' ManualResetEventSlim that is set either by NavigationCompleted or by the load-failure path.
' Start-up then runs CoreWebView2InitializationCompleted, OnWebView2LoadedAsync and
' NavigationCompleted, which pushes Script into the page and registers the JavaScript callback.
' Edits return through MonacoCallback into _script, and calls into the page are skipped while
' _WebView2DidLoad is False.
Imports GaldeLio.HardwareServiceCore6
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports System.Windows.Markup
Imports WebView2.DevTools.Dom
Imports System.Reflection
Imports Prism.Commands
Imports System.Threading
Imports System.Windows.Interop
Imports GaldeLio.Localisation

Namespace HWConfig6
Public Class MonacoEditorWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Chooses the suffix that SetWindowText appends to the window title.
    ''' </summary>
    Public Enum ScriptTypeEnum
        ServiceStartup
        GlobalDeviceLineChanged
        SpecificLineChanged
    End Enum

    Friend Const DEFAULT_STARTUP_SCRIPT As String =
        "//Example startup script." & vbCrLf _
        & "// This just sets the initial state that we want on 5 lines of the first Virtual Network Device." & vbCrLf _
        & vbCrLf _
        & "Hardware.WriteLine(300, 21, HardwareLineStateEnum.Set);" & vbCrLf _
        & "Hardware.WriteLine(300, 22, HardwareLineStateEnum.Set);" & vbCrLf _
        & "Hardware.WriteLine(300, 23, HardwareLineStateEnum.Set);" & vbCrLf _
        & "Hardware.WriteLine(300, 24, HardwareLineStateEnum.Set);" & vbCrLf _
        & "Hardware.WriteLine(300, 25, HardwareLineStateEnum.Set);" & vbCrLf

    Friend Const DEFAULT_GLOBAL_LINECHANGE_SCRIPT As String = ""

    ''' <summary>
    ''' Also the starting value of _script, so a window whose Script is never assigned shows this
    ''' sample once the page finishes loading.
    ''' </summary>
    Friend Const DEFAULT_DEVICE_SCRIPT As String =
        "// Example Device script." & vbCrLf _
        & "// This sets Line 10 to be the same state as Line 1." & vbCrLf _
        & "//" & vbCrLf _
        & "if (Context.LineNumber == 1)" & vbCrLf _
        & "{" & vbCrLf _
        & "    Hardware.WriteLine(Context.DeviceReference, 10, Context.State);" & vbCrLf _
        & "}" & vbCrLf

    Friend Const DEFAULT_LINE_SCRIPT As String =
        "//Example Line script." & vbCrLf _
        & "//This sets a three-way, one-on state between Lines 1, 2 and 3." & vbCrLf _
        & "//The script would need to be assigned to Lines 1, 2 and 3." & vbCrLf _
        & vbCrLf _
        & "if (Context.State == HardwareLineStateEnum.Set)" & vbCrLf _
        & "{" & vbCrLf _
        & "    switch(Context.LineNumber)" & vbCrLf _
        & "    {" & vbCrLf _
        & "        case 1:" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            break;" & vbCrLf _
        & vbCrLf _
        & "        case 2:" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            break;" & vbCrLf _
        & vbCrLf _
        & "        case 3:" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);" & vbCrLf _
        & "            break;" & vbCrLf _
        & vbCrLf _
        & "        default:" & vbCrLf _
        & "            break;" & vbCrLf _
        & "    }" & vbCrLf _
        & "}" & vbCrLf

    Private _scriptType As ScriptTypeEnum
    Private _isLoaded As Boolean

    Private WithEvents _exampleScripts As New ObservableCollection(Of ExampleScriptInfo)

    ''' <summary>
    ''' Roots of three of the four top-level tree groups; the fourth, Script Objects, is rebuilt on
    ''' each call to GetScriptObjectsAndMethods and is not kept in a field.
    ''' </summary>
    Private _exampleScriptsRootNode As TreeNode
    Private _languageExamplesRootNode As TreeNode
    Private _javascriptKeywordsRootNode As TreeNode

    ''' <summary>
    ''' The callback object that can be called from JavaScript.
    ''' </summary>
    Private WithEvents _callback As New MonacoCallback
    ''' <summary>
    ''' The latest version of the text from the editor
    ''' </summary>
    Private _script As String = DEFAULT_DEVICE_SCRIPT
    ''' <summary>
    ''' Path to the compiled Monaco library.
    ''' </summary>
    Private _monacoLibPath As String

    ' webview2 control loading has been done asynchronously
    Private _event As New ManualResetEventSlim(initialState:=False)
    ''' <summary>
    ''' Shared wait for the current editor load, created under _lock; Nothing means no load has
    ''' started or the last one failed, so the next EnsureMonacoEditorAsync call starts a new one.
    ''' </summary>
    Private _ensureWebView2Task As Task
    Private _lock As New Object

    Public Sub New(scriptType As ScriptTypeEnum, deviceName As String, lineName As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _monacoLibPath = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "Scripting", "Monaco")
        ' These assignments must come before SetWindowText, which reads _scriptType, DeviceName
        ' and LineName.
        _scriptType = scriptType
        Me.DeviceName = deviceName
        Me.LineName = lineName
        SetWindowText()

    End Sub

    ''' <summary>
    ''' Builds the title from the script type; for SpecificLineChanged with device "Dev1" and line
    ''' "L3" the suffix is " [" &amp; DeviceText &amp; " 'Dev1' " &amp; LineText &amp; " 'L3']".
    ''' </summary>
    Private Sub SetWindowText()

        Dim str As String = "Hardware Script Editor"
        Select Case _scriptType
            Case ScriptTypeEnum.ServiceStartup
                str &= My.Resources.HWConfigResources.ServiceStartupScriptText

            Case ScriptTypeEnum.GlobalDeviceLineChanged
                str &= My.Resources.HWConfigResources.DeviceChangedScriptText

            Case ScriptTypeEnum.SpecificLineChanged
                str &= " [" & My.Resources.HWConfigResources.DeviceText & String.Format(" '{0}' ", Me.DeviceName) & My.Resources.HWConfigResources.LineText & String.Format(" '{0}']", Me.LineName)

        End Select

        ' Set through the property rather than the field so that PropertyChanged is raised for
        ' WindowTitle.
        Me.WindowTitle = str

    End Sub

    Private WithEvents _WebBrowser As Microsoft.Web.WebView2.Wpf.WebView2
    Public Property WebBrowser As Microsoft.Web.WebView2.Wpf.WebView2
        Get
            Return Me._WebBrowser
        End Get
        Set(ByVal value As Microsoft.Web.WebView2.Wpf.WebView2)
            ' Keeps WebViewContainerGrid's children in step with the property. A browser that is
            ' replaced or set to Nothing leaves the grid.
            If Me._WebBrowser Is Nothing OrElse Not Me._WebBrowser.Equals(value) Then
                If Me._WebBrowser IsNot Nothing Then WebViewContainerGrid.Children.Remove(Me._WebBrowser)
                Me._WebBrowser = value
                NotifyPropertyChanged("WebBrowser")
                If Me._WebBrowser IsNot Nothing Then WebViewContainerGrid.Children.Add(Me._WebBrowser)

            End If
        End Set
    End Property

    Private _DefaultScript As String
    ''' <summary>
    ''' Replaces a blank value given to Script; if never assigned it stays Nothing, which
    ''' SetMonacoEditorText turns into an empty editor.
    ''' </summary>
    Public Property DefaultScript As String
        Get
            Return _DefaultScript
        End Get
        Set(value As String)
            _DefaultScript = value
        End Set
    End Property

    Private _DeviceName As String
    ''' <summary>
    ''' Read only when the constructor builds the title, so changing it afterwards does not update
    ''' WindowTitle; the same holds for LineName.
    ''' </summary>
    Public Property DeviceName As String
        Get
            Return _DeviceName
        End Get
        Set(value As String)
            _DeviceName = value
        End Set
    End Property

    Public LineName As String

    ''' <summary>
    ''' The getter returns the latest text reported by the page through the callback; the setter
    ''' pushes a changed value into the editor, and before the page has loaded that push is skipped
    ''' and NavigationCompleted applies the value later.
    ''' </summary>
    Public Property Script As String
        Get
            Return Me._script
        End Get
        Set(value As String)
            If Me._script Is Nothing OrElse Not Me._script.Equals(value) Then
                Me._script = value
                ' Blank or whitespace-only input falls back to DefaultScript; the equality check
                ' above compares the raw incoming value, not the substituted one.
                If String.IsNullOrWhiteSpace(_script) Then
                    _script = DefaultScript
                End If
                SetMonacoEditorText(Me._script)
            End If
        End Set
    End Property

    Private _WindowTitle As String
    Public Property WindowTitle As String
        Get
            Return Me._WindowTitle
        End Get
        Set(value As String)
            If Me._WindowTitle Is Nothing OrElse Not Me._WindowTitle.Equals(value) Then
                Me._WindowTitle = value
                NotifyPropertyChanged("WindowTitle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Places an example under a folder child of its RootNode named by GroupName, matched
    ''' case-insensitively, creating the folder when absent; Nothing is ignored.
    ''' </summary>
    Private Sub AddExampleScriptToTreeview(item As ExampleScriptInfo)

        If item IsNot Nothing Then
            Dim rootNode As TreeNode = item.RootNode

            Dim newTreeNode As New TreeNode With {.Caption = item.ScriptName, .Tag = item, .NodeType = TreeNode.NodeTypeEnum.Static}
            Dim existingNode = rootNode.TreeNodes.Where(Function(n) String.Equals(n.Caption, item.GroupName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
            If existingNode Is Nothing Then
                existingNode = New TreeNode With {.Caption = item.GroupName, .NodeType = TreeNode.NodeTypeEnum.Folder}
                ' Position for a new folder: the index of the first tag-bearing child, in caption
                ' order, whose caption compares greater than the group name with the VB > string
                ' operator; -1 means append at the end.
                Dim existingNodeIndex = rootNode.TreeNodes.Where(Function(tn) tn.Tag IsNot Nothing).OrderBy(Function(n) n.Caption).ToList.FindIndex(Function(tn) tn.Caption > item.GroupName)
                If existingNodeIndex = -1 Then
                    rootNode.TreeNodes.Add(existingNode)
                Else
                    rootNode.TreeNodes.Insert(existingNodeIndex, existingNode)
                End If
                ' A newly created folder holds only this script, so no ordering is needed.
                existingNode.TreeNodes.Add(newTreeNode)
            Else
                ' Index of the first child, in caption order, whose caption sorts after the script
                ' name; e.g. children "A.js" and "C.js" with a new "B.js" give index 1.
                Dim insertAt = existingNode.TreeNodes.OrderBy(Function(n) n.Caption).ToList.FindIndex(Function(tn) tn.Caption > item.ScriptName)
                If insertAt = -1 Then
                    existingNode.TreeNodes.Add(newTreeNode)
                Else
                    existingNode.TreeNodes.Insert(insertAt, newTreeNode)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Backing field _WebView2ControlDevTools is assigned in OnWebView2LoadedAsync and is Nothing
    ''' before that; every use is guarded by _WebView2DidLoad.
    ''' </summary>
    Public ReadOnly Property WebView2ControlDevTools As WebView2DevToolsContext

    Private _IsEditorLoading As Boolean
    ''' <summary>
    ''' Raises PropertyChanged only on a real change; True from the start of EnsureMonacoEditorAsync
    ''' until navigation completes or loading fails.
    ''' </summary>
    Public Property IsEditorLoading As Boolean
        Get
            Return Me._IsEditorLoading
        End Get
        Set(ByVal value As Boolean)
            If Not Me._IsEditorLoading.Equals(value) Then
                Me._IsEditorLoading = value
                NotifyPropertyChanged("IsEditorLoading")
            End If
        End Set
    End Property

    Private _WebView2DidLoad As Boolean
    ''' <summary>
    ''' Set to True in NavigationCompleted; the private field is also cleared directly on failure,
    ''' so reads inside the class use the field.
    ''' </summary>
    Public Property WebView2DidLoad As Boolean
        Get
            Return Me._WebView2DidLoad
        End Get
        Set(ByVal value As Boolean)
            If Not Me._WebView2DidLoad.Equals(value) Then
                Me._WebView2DidLoad = value
                NotifyPropertyChanged("WebView2DidLoad")
            End If
        End Set
    End Property

    Private _TreeNodes As New List(Of TreeNode)
    ''' <summary>
    ''' Loaded assigns a whole new list so that the change notification fires; adding to the
    ''' existing List would raise nothing.
    ''' </summary>
    Public Property TreeNodes As List(Of TreeNode)
        Get
            Return Me._TreeNodes
        End Get
        Set(ByVal value As List(Of TreeNode))
            If Me._TreeNodes Is Nothing OrElse Not Me._TreeNodes.Equals(value) Then
                Me._TreeNodes = value
                NotifyPropertyChanged("TreeNodes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the embedded resource "&lt;namespace&gt;.MonacoEditor.html" and fills its
    ''' placeholders; a missing resource gives an empty page.
    ''' </summary>
    Private Function GetMonacoHtmlSource() As String
        Dim html As String = Nothing
        Using stream As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream($"{GetType(MonacoEditorWindow).Namespace}.MonacoEditor.html")
            If stream IsNot Nothing Then
                Using reader = New StreamReader(stream)
                    html = reader.ReadToEnd()
                End Using
            End If
        End Using

        html = If(html, "")


        ' Definitions are joined with LF only; when the result is blank the BR_HARDWARE_TYPES
        ' token is left in the page unchanged.
        Dim definitions As String = Join(HWScriptingHelper2.GetDefinitions.ToArray, vbLf)
        If Not String.IsNullOrWhiteSpace(definitions) Then
            html = html.Replace("BR_HARDWARE_TYPES", definitions)
        End If

        ' The single quotes make the replacement a JavaScript string literal, so the token must
        ' sit where the page expects a value.
        html = html.Replace("BR_HARDWARE_THEME", "'vs-dark'")

        Return html
    End Function

    ''' <summary>
    ''' Calls the page function setEditorValue with Nothing turned into ""; before the page has
    ''' loaded the call is skipped, not queued.
    ''' </summary>
    Public Sub SetMonacoEditorText(text As String)
        If Me._WebView2DidLoad Then Me._WebView2ControlDevTools.EvaluateFunctionAsync("setEditorValue", {If(text, "")}).Await()
    End Sub

    ''' <summary>
    ''' Reports the error on the UI thread, then resets loading state; clearing the task lets a
    ''' later EnsureMonacoEditorAsync retry, and setting the event releases anyone still awaiting
    ''' the old task.
    ''' </summary>
    Private Sub OnWebView2LoadFailed(ex As Exception)
        Me.Dispatcher.Invoke(Sub()
                                 If MessageBox.Show(___BRDebug.ReportError(My.Resources.HWConfigResources.ErrLoadingCommandEditorText, ex, True) _
                                    & vbCrLf & vbCrLf _
                                    & My.Resources.HWConfigResources.PromptDownloadWebView2Text, My.Application.Info.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                                     Process.Start("https://www.vendor.example/webview2")

                                 End If
                                 ' Logged after the dialog closes, whichever answer the user
                                 ' gives.
                                 ___BRDebug.AppendException2(ex)
                             End Sub)

        Me._WebView2DidLoad = False
        Me.IsEditorLoading = False
        Me.WebView2DidLoad = False
        Me._ensureWebView2Task = Nothing
        Me._event.Set()
    End Sub

    ''' <summary>
    ''' Disposes the browser only after a completed load; it sets the field, not the property, so no
    ''' change notification or grid update takes place.
    ''' </summary>
    Private Sub MonacoEditorWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Me._WebView2DidLoad Then
            Me._WebBrowser.Dispose()
            Me._WebBrowser = Nothing
        End If
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        ' The background hook is applied only under the dark Telerik theme.
        If TelerikMethods.Current.IsDarkTheme Then GaldeLio.Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

    ''' <summary>
    ''' Builds the Script Objects folder with one folder per class from
    ''' HWScriptingHelper2.GetClasses, each holding fields as Static nodes, then properties, then
    ''' methods, each group sorted by name.
    ''' </summary>
    Private Function GetScriptObjectsAndMethods() As TreeNode
        Dim scriptObjectInfoList = HWScriptingHelper2.GetClasses()

        Dim scriptObjectsNode As New TreeNode With {.Caption = "Script Objects", .NodeType = TreeNode.NodeTypeEnum.Folder}
        Dim namePrefix = $"{GetType(MonacoEditorWindow).Namespace}."

        Dim ignoreList As New List(Of String)
        ignoreList.Add("GetHashCode")
        ignoreList.Add("GetType")
        ignoreList.Add("Equals")

        For Each scriptObjectInfo In scriptObjectInfoList
            Dim objectNode As New TreeNode With {.Caption = scriptObjectInfo.Name, .NodeType = TreeNode.NodeTypeEnum.Folder}
            scriptObjectsNode.TreeNodes.Add(objectNode)

            Dim propertyOrdered = From p In scriptObjectInfo.Fields Order By p.Name Select p.Name
            Dim propertyList = propertyOrdered.ToList
            ' Distinct collapses repeated names, so several overloads of one method share a single
            ' node.
            propertyList = propertyList.Distinct.ToList

            For Each item In propertyList

                Dim childNode As New TreeNode With {.Caption = item, .NodeType = TreeNode.NodeTypeEnum.Static}
                objectNode.TreeNodes.Add(childNode)

            Next

            Dim pOrdered = From p In scriptObjectInfo.Properties Order By p.Name Select p.Name
            Dim pList = pOrdered.ToList
            pList = pList.Distinct.ToList

            ' Names starting with get_ or set_ are accessor methods, not user-facing members, so
            ' they are left out here and among methods.
            For Each item In pList.Where(Function(p) Not p.StartsWith("get_") AndAlso Not p.StartsWith("set_"))

                Dim childNode As New TreeNode With {.Caption = item, .NodeType = TreeNode.NodeTypeEnum.Property}
                objectNode.TreeNodes.Add(childNode)

            Next

            Dim methodOrdered = From p In scriptObjectInfo.Methods Order By p.Name Select p.Name
            Dim methodList = methodOrdered.ToList
            methodList = methodList.Distinct.ToList

            ' Besides the accessors, the three object members in ignoreList are hidden so they are
            ' not offered as script calls.
            For Each item In methodList.Where(Function(p) Not p.StartsWith("get_") AndAlso Not p.StartsWith("set_") AndAlso Not ignoreList.Contains(p))

                Dim methodNode As New TreeNode With {.Caption = item, .NodeType = TreeNode.NodeTypeEnum.Method}
                objectNode.TreeNodes.Add(methodNode)

                ' For object "Hardware" and method "WriteLine", this gives
                ' "Hardware_WriteLine.js", read from resource
                ' "GaldeLio.HWConfig6.Hardware_WriteLine.js". A missing resource yields "".
                Dim scriptName = $"{objectNode.Caption}_{item}.js"
                Dim readScript = ReadEmbeddedResourceAsString(namePrefix & scriptName)

                ' Tagging the method node makes a double-click insert its example text, which is
                ' empty when no matching resource exists.
                methodNode.Tag = New ExampleScriptInfo("Script Objects", scriptName, readScript, scriptObjectsNode)

            Next

        Next

        Return scriptObjectsNode
    End Function

    ''' <summary>
    ''' Returns "" both for a resource name that is not embedded and for any exception while
    ''' reading.
    ''' </summary>
    Private Function ReadEmbeddedResourceAsString(name As String) As String
        Try
            Using stream As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(name)
                If stream IsNot Nothing Then
                    Using reader = New StreamReader(stream)
                        Return reader.ReadToEnd()
                    End Using
                End If
            End Using
        Catch ex As Exception : End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes the field, not Script, so that text coming from the editor is not pushed back into it
    ''' through setEditorValue.
    ''' </summary>
    Private Sub _callback_TextChanged(sender As Object, e As MonacoCallback.TextEventArgs) Handles _callback.TextChanged
        _script = e.Text
    End Sub

    ''' <summary>
    ''' Only additions are handled; removing items from _exampleScripts leaves the tree as it is.
    ''' </summary>
    Private Sub _exampleScripts_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _exampleScripts.CollectionChanged
        If e.NewItems IsNot Nothing Then
            For Each item As ExampleScriptInfo In e.NewItems
                AddExampleScriptToTreeview(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The clicked element's DataContext is the bound TreeNode; folder nodes carry a string or no
    ''' Tag, so only example leaves insert text.
    ''' </summary>
    Private Sub ItemsTreeView_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ItemsTreeView.MouseDoubleClick
        Dim fe = TryCast(e.OriginalSource, FrameworkElement)
        If fe IsNot Nothing Then
            Dim node = TryCast(fe.DataContext, TreeNode)
            If node IsNot Nothing Then
                Dim exampleScript = TryCast(node.Tag, ExampleScriptInfo)
                If exampleScript IsNot Nothing Then
                    InsertText(exampleScript.Script)
                End If
            End If
        End If
    End Sub

    Private _ClearCommand As New Global.Prism.Commands.DelegateCommand(AddressOf ClearScript)
    Public ReadOnly Property ClearCommand As DelegateCommand
        Get
            Return Me._ClearCommand
        End Get
    End Property

    ''' <summary>
    ''' Empties the editor directly without changing _script, which changes only when the page
    ''' reports new text.
    ''' </summary>
    Private Sub ClearScript()
        SetMonacoEditorText("")
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a window shown with ShowDialog and hands the value back to the
    ''' caller.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.DialogResult = False

    End Sub

    ''' <summary>
    ''' Starts the editor load at most once at a time and awaits its end; concurrent callers see the
    ''' task under _lock and await the same task instead of creating another browser.
    ''' </summary>
    Public Async Function EnsureMonacoEditorAsync() As Task
        If Not Me._WebView2DidLoad Then
            Dim createWebView As Boolean
            SyncLock _lock
                If Me._ensureWebView2Task Is Nothing Then
                    createWebView = True
                    Me._event.Reset()
                    ' The task only waits on _event, which is set by NavigationCompleted or
                    ' OnWebView2LoadFailed, so awaiting it means "the page loaded or failed".
                    Me._ensureWebView2Task = Task.Run(Sub() Me._event.Wait())
                End If
            End SyncLock

            If createWebView Then
                Me.IsEditorLoading = True
                ' Any previous browser is disposed; the WebBrowser setter then takes it out of the
                ' grid and adds the new one.
                Me.WebBrowser?.Dispose()
                Try
                    Me.WebBrowser = New Microsoft.Web.WebView2.Wpf.WebView2
                Catch ex As Exception
                    ___BRDebug.AppendException2(ex)
                    OnWebView2LoadFailed(ex)
                    Return
                End Try

                Try
                    Dim userDataFolder = Path.Combine(Path.GetTempPath(), "BRHWConfig6")
                    ' CreationProperties must be set before core initialization starts; the
                    ' profile is private and uses a fixed folder under the temp path.
                    Me.WebBrowser.CreationProperties = New CoreWebView2CreationProperties With {.IsInPrivateModeEnabled = True, .UserDataFolder = userDataFolder}
                    ' Not awaited: success or failure arrives through
                    ' CoreWebView2InitializationCompleted, and this method waits on the task
                    ' below.
                    Me.WebBrowser.EnsureCoreWebView2Async()
                Catch ex As Exception
                    ___BRDebug.AppendException2(ex)
                    OnWebView2LoadFailed(ex)
                    Return
                End Try
            End If

            ' After a failure the task has been cleared, so there is nothing to await.
            If Me._ensureWebView2Task IsNot Nothing Then
                Await Me._ensureWebView2Task
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the editor could not be loaded; otherwise the result of the page
    ''' function getEditorValue.
    ''' </summary>
    Public Async Function GetMonacoEditorTextAsync() As Task(Of String)
        Await EnsureMonacoEditorAsync()
        Dim editorText As String = Nothing
        If Me._WebView2DidLoad Then
            Dim result = Await Me._WebView2ControlDevTools.EvaluateFunctionAsync("getEditorValue")
            editorText = result.GetString()
        End If
        Return editorText
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it; the text reaches the page only after the load
    ''' finishes and is dropped if loading fails.
    ''' </summary>
    Public Async Sub InsertText(text As String)
        Await EnsureMonacoEditorAsync()
        If Me._WebView2DidLoad Then Me._WebView2ControlDevTools.EvaluateFunctionAsync("insertText", text).Await()
    End Sub

    ''' <summary>
    ''' Locks down the browser UI but keeps scripting and host objects on, which
    ''' AddHostObjectToScript needs later; the DevTools context is created before navigation so it
    ''' exists when NavigationCompleted calls into the page.
    ''' </summary>
    Private Async Function OnWebView2LoadedAsync() As Task
        With Me.WebBrowser.CoreWebView2.Settings
            .AreDefaultContextMenusEnabled = False
            .AreDefaultScriptDialogsEnabled = False
            .AreBrowserAcceleratorKeysEnabled = False
            .AreDevToolsEnabled = False
            .IsZoomControlEnabled = False
            .AreHostObjectsAllowed = True
            .IsPasswordAutosaveEnabled = False
            .IsScriptEnabled = True
        End With
        Me._WebView2ControlDevTools = Await Me.WebBrowser.CoreWebView2.CreateDevToolsContextAsync()
        ' Lets the page load the Monaco files from the host name BrMonacoPath, which serves the
        ' Scripting\Monaco folder next to the assembly.
        Me.WebBrowser.CoreWebView2.SetVirtualHostNameToFolderMapping("BrMonacoPath", Me._monacoLibPath, CoreWebView2HostResourceAccessKind.Allow)
        Me.WebBrowser.NavigateToString(GetMonacoHtmlSource())
    End Function

    ''' <summary>
    ''' A non-null InitializationException routes to the failure path; otherwise configuration and
    ''' navigation continue.
    ''' </summary>
    Private Async Sub WebView2Control_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles _WebBrowser.CoreWebView2InitializationCompleted
        Dim initException = e.InitializationException
        If initException IsNot Nothing Then
            OnWebView2LoadFailed(initException)
        Else
            Await OnWebView2LoadedAsync()
        End If
    End Sub

    ''' <summary>
    ''' Final start-up step: releases waiters, marks the editor loaded, then pushes Script; the flag
    ''' must be True first because SetMonacoEditorText checks it.
    ''' </summary>
    Private Async Sub _WebView2Control_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles _WebBrowser.NavigationCompleted
        Await Task.CompletedTask
        Me._event.Set()
        Me.WebView2DidLoad = True
        Me.IsEditorLoading = False
        SetMonacoEditorText(Me.Script)
        ' Exposes _callback to page script as "MonacoCallback", the source of the TextChanged
        ' events that update _script.
        Me._WebBrowser.CoreWebView2.AddHostObjectToScript("MonacoCallback", Me._callback)
        Me._WebBrowser.Focus()
        Me._isLoaded = True
    End Sub

    ''' <summary>
    ''' Builds the four tree roots from embedded resources named
    ''' "&lt;namespace&gt;.&lt;name&gt;.js", publishes them through TreeNodes, then starts the
    ''' editor load.
    ''' </summary>
    Private Async Sub MonacoEditor_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Me.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        ' The window language follows the current thread culture.
        HelperWpf.DisableMinimizeButton(Me)

        Dim namespaceName = GetType(MonacoEditorWindow).Namespace

        _javascriptKeywordsRootNode = New TreeNode With {.Tag = "JAVASCRIPT_KEYWORDS", .Caption = "Javascript Keywords Examples", .NodeType = TreeNode.NodeTypeEnum.Folder}
        Dim scriptNames As New List(Of String)
        scriptNames.Add("Comments")
        scriptNames.Add("DoWhile")
        scriptNames.Add("Functions")
        scriptNames.Add("If")
        scriptNames.Add("Switch")
        For Each keywordName In scriptNames
            Dim keywordScript As New ExampleScriptInfo("Javascript Keywords Examples", keywordName & ".js", ReadEmbeddedResourceAsString(namespaceName & "." & keywordName & ".js"), _javascriptKeywordsRootNode)
            _javascriptKeywordsRootNode.TreeNodes.Add(New TreeNode With {.Caption = keywordScript.ScriptName, .Tag = keywordScript, .NodeType = TreeNode.NodeTypeEnum.Static})
        Next

        _languageExamplesRootNode = New TreeNode With {.Tag = "LANGUAGE_EXAMPLES", .Caption = "Script Language Examples", .NodeType = TreeNode.NodeTypeEnum.Folder}
        scriptNames.Clear()
        scriptNames.Add("Convert")
        scriptNames.Add("DateTime")
        scriptNames.Add("Debug")
        scriptNames.Add("Double")
        scriptNames.Add("Enumerable")
        scriptNames.Add("Hardware")
        scriptNames.Add("Helper")
        scriptNames.Add("Int32")
        scriptNames.Add("Math")
        scriptNames.Add("Random")
        scriptNames.Add("String")
        scriptNames.Add("TimeSpan")
        For Each languageName In scriptNames
            Dim languageScript As New ExampleScriptInfo("Script Language Examples", languageName & ".js", ReadEmbeddedResourceAsString(namespaceName & "." & languageName & ".js"), _languageExamplesRootNode)
            _languageExamplesRootNode.TreeNodes.Add(New TreeNode With {.Caption = languageScript.ScriptName, .Tag = languageScript, .NodeType = TreeNode.NodeTypeEnum.Static})
        Next

        _exampleScriptsRootNode = New TreeNode With {.Tag = "EXAMPLE_SCRIPTS", .Caption = "Example Scripts"}
        Dim exampleFiles As New List(Of String)
        exampleFiles.Add("GlobalDeviceChange.js")
        exampleFiles.Add("ServiceStartup.js")
        For Each fileName In exampleFiles
            Dim resourceName = namespaceName & "." & fileName
            ' Added through _exampleScripts, whose CollectionChanged handler files each script
            ' under a "Service" folder in the Example Scripts root.
            _exampleScripts.Add(New ExampleScriptInfo("Service", fileName, ReadEmbeddedResourceAsString(resourceName), _exampleScriptsRootNode))
        Next

        ' The order of this list is the top-level order shown in the tree.
        Me.TreeNodes = New List(Of TreeNode)({_javascriptKeywordsRootNode, GetScriptObjectsAndMethods(), _languageExamplesRootNode, _exampleScriptsRootNode})

        ' Loading starts here once the tree is in place; a failure is reported through
        ' OnWebView2LoadFailed, not thrown.
        Await EnsureMonacoEditorAsync()
    End Sub

End Class

End Namespace
