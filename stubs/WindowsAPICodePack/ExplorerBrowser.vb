' Stands in for the Windows API Code Pack's ExplorerBrowser control and its option and event
' types (Microsoft.WindowsAPICodePack.Controls, .Controls.WindowsForms, and ShellObjectCollection
' of .Shell): a plain UserControl with a ListView of the navigated folder's items (a library's
' items are those of its folders) and a navigation pane listing the main known folders.
Imports Microsoft.WindowsAPICodePack.Shell

Namespace Microsoft.WindowsAPICodePack.Shell
    ''' <summary>The browser's items, or only the selected ones, in view order.</summary>
    Public Class ShellObjectCollection
        Private ReadOnly _lv As ListView, _selected As Boolean
        Friend Sub New(ByVal lv As ListView, ByVal selected As Boolean)
            _lv = lv
            _selected = selected
        End Sub
        ''' <summary>As the shell's selection (SVGIO_SELECTION): the focused item first, then the others.</summary>
        Private Function List() As IList
            Return If(_selected, _lv.SelectedItems.Cast(Of ListViewItem).OrderBy(Function(i) i IsNot _lv.FocusedItem).ToList, CType(_lv.Items, IList))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As ShellObject
            Get
                Return CType(CType(List()(index), ListViewItem).Tag, ShellObject)
            End Get
        End Property
        Public Function Contains(ByVal item As ShellObject) As Boolean
            Return List.Cast(Of ListViewItem).Any(Function(i) i.Tag.Equals(item))
        End Function
        ''' <summary>For the selection, deselects every item.</summary>
        Public Sub Clear()
            _lv.SelectedItems.Clear()
        End Sub
    End Class
End Namespace

Namespace Microsoft.WindowsAPICodePack.Controls
    Public Enum PaneVisibilityState
        DoNotCare
        Show
        Hide
    End Enum

    Public Enum ExplorerBrowserViewMode
        Icon = 1
        SmallIcon
        List
        Details
        Thumbnail
        Tile
    End Enum

    Public Class NavigationCompleteEventArgs
        Inherits EventArgs
        Public Property NewLocation As ShellObject
    End Class

    Public Class ExplorerBrowserPaneVisibility
        Private ReadOnly _pane As Control
        Private _state As PaneVisibilityState
        Friend Sub New(ByVal pane As Control)
            _pane = pane
        End Sub
        ''' <summary>Hide hides the navigation pane; it shows otherwise.</summary>
        Public Property Navigation As PaneVisibilityState
            Get
                Return _state
            End Get
            Set(ByVal value As PaneVisibilityState)
                _state = value
                _pane.Visible = value <> PaneVisibilityState.Hide
            End Set
        End Property
    End Class

    Public Class ExplorerBrowserNavigationOptions
        Public ReadOnly Property PaneVisibility As ExplorerBrowserPaneVisibility
        Friend Sub New(ByVal pane As Control)
            PaneVisibility = New ExplorerBrowserPaneVisibility(pane)
        End Sub
    End Class

    Public Class ExplorerBrowserContentOptions
        Private ReadOnly _lv As ListView
        Private _mode As ExplorerBrowserViewMode = ExplorerBrowserViewMode.Details
        Friend Sub New(ByVal lv As ListView)
            _lv = lv
        End Sub
        Public Property ViewMode As ExplorerBrowserViewMode
            Get
                Return _mode
            End Get
            Set(ByVal value As ExplorerBrowserViewMode)
                _mode = value
                ' In this stub Thumbnail falls back to LargeIcon, so no thumbnails are drawn,
                ' unlike the Code Pack control.
                _lv.View = {View.LargeIcon, View.SmallIcon, View.List, View.Details, View.LargeIcon, View.Tile}(value - 1)
            End Set
        End Property
    End Class
End Namespace

Namespace Microsoft.WindowsAPICodePack.Controls.WindowsForms
    Public Class ExplorerBrowser
        Inherits UserControl
        Private ReadOnly _lv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private ReadOnly _nav As New ListBox With {.Dock = DockStyle.Left, .Width = 150, .DisplayMember = "LocalizedName"}
        Public Event NavigationComplete As EventHandler(Of NavigationCompleteEventArgs)
        Public Event SelectionChanged As EventHandler
        Public Event ViewEnumerationComplete As EventHandler
        Public Event ViewSelectedItemChanged As EventHandler
        Public ReadOnly Property NavigationOptions As ExplorerBrowserNavigationOptions
        Public ReadOnly Property ContentOptions As ExplorerBrowserContentOptions
        Public ReadOnly Property Items As ShellObjectCollection
        Public ReadOnly Property SelectedItems As ShellObjectCollection
        Public Property PropertyBagName As String

        Public Sub New()
            _lv.Columns.Add("Name", 250)
            _lv.Columns.Add("Type", 120)
            Controls.Add(_lv)
            Controls.Add(_nav)
            ' In this stub the navigation pane is a flat list of nine known folders, not the
            ' shell's folder tree shown by the Code Pack control.
            _nav.Items.AddRange({KnownFolders.Desktop, KnownFolders.Documents, KnownFolders.Downloads, KnownFolders.Pictures, KnownFolders.Music,
                KnownFolders.Videos, KnownFolders.Libraries, KnownFolders.Computer, KnownFolders.Network})
            NavigationOptions = New ExplorerBrowserNavigationOptions(_nav)
            ContentOptions = New ExplorerBrowserContentOptions(_lv)
            Items = New ShellObjectCollection(_lv, False)
            SelectedItems = New ShellObjectCollection(_lv, True)
            AddHandler _nav.SelectedIndexChanged, Sub() If _nav.SelectedItem IsNot Nothing Then Navigate(CType(_nav.SelectedItem, ShellObject))
            AddHandler _lv.SelectedIndexChanged, Sub()
                                                      RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                                                      RaiseEvent ViewSelectedItemChanged(Me, EventArgs.Empty)
                                                  End Sub
            ' Ctrl+A (not Ctrl+Shift+A) selects every item; opening a folder or library item navigates into it.
            AddHandler _lv.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                        If e.Control AndAlso Not e.Shift AndAlso e.KeyCode = Keys.A Then
                                            For Each i As ListViewItem In _lv.Items
                                                i.Selected = True
                                            Next
                                        End If
                                    End Sub
            AddHandler _lv.ItemActivate, Sub()
                                             Dim so As ShellObject = SelectedItems(0)
                                             If Directory.Exists(so.ParsingName) OrElse so.ParsingName.EndsWith(".library-ms") Then Navigate(so)
                                         End Sub
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            _lv.Focus()
        End Sub

        ''' <summary>Lists the folder's (or library's) folders then files by name, then raises NavigationComplete and ViewEnumerationComplete.</summary>
        Public Sub Navigate(ByVal shellObject As ShellObject)
            Dim p As String = shellObject.ParsingName
            Dim dirs As String() = If(p.EndsWith(".library-ms") AndAlso File.Exists(p), ShellLibrary.Open(p, True).Folders, {p})
            Dim found As New List(Of String), files As New List(Of String)
            For Each d As String In dirs
                ' A missing or unreadable folder throws here. The Code Pack control instead
                ' reports a failed navigation through its NavigationFailed event.
                found.AddRange(Directory.GetDirectories(d))
                files.AddRange(Directory.GetFiles(d))
            Next
            found.Sort(StringComparer.OrdinalIgnoreCase)
            files.Sort(StringComparer.OrdinalIgnoreCase)
            found.AddRange(files)
            _lv.BeginUpdate()
            _lv.Items.Clear()
            For Each f As String In found
                Dim so As New ShellObject(f)
                _lv.Items.Add(New ListViewItem({so.Name, so.Properties.System.ItemTypeText.Value}) With {.Tag = so})
            Next
            _lv.EndUpdate()
            ' Navigation here is synchronous: both events are raised before Navigate returns. The
            ' Code Pack control loads the view in the background and raises them later.
            RaiseEvent NavigationComplete(Me, New NavigationCompleteEventArgs With {.NewLocation = shellObject})
            RaiseEvent ViewEnumerationComplete(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
