' Lets the user pick one unit operation from the list it receives, shown sorted by name and
' narrowed by a search box. The list is shown through the collection's default view, which
' OnInitialized sorts and binds. Typing replaces the view's filter, and FilterPredicate matches
' names case-insensitively. Releasing the mouse on a selected item stores it in SelectedItem and
' sets DialogResult to True, which closes the dialog; Escape sets False.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports FlarenetFramework

''' <summary>
''' Interaction logic for LocateObjectDialog.xaml
''' </summary>
Partial Public Class LocateObjectDialog
    Private _operations As IList(Of UnitOperationBase)
    Private _selectedItem As UnitOperationBase

    Friend Sub New(ByRef operations As IList(Of UnitOperationBase))

        ' The list is checked and stored before InitializeComponent because loading the XAML
        ' raises OnInitialized, which builds the view over it.
        If operations Is Nothing Then
            Throw New ArgumentNullException("operations")
        End If
        _operations = operations

        ' This call is required by the designer.
        Me.InitializeComponent()


    End Sub

    Friend Property SelectedItem() As UnitOperationBase
        Get
            Return Me._selectedItem
        End Get
        Private Set(value As UnitOperationBase)
            Me._selectedItem = value
        End Set
    End Property

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        ' GetDefaultView returns the same view for the same collection, so the filter set in
        ' filterKeyText_TextChanged reaches this list box.
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(_operations)

        ' Add sort
        view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        view.Filter = Nothing
        listbox.ItemsSource = view

        AddHandler Me.filterKeyText.TextChanged, AddressOf filterKeyText_TextChanged



    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If e.Key = System.Windows.Input.Key.Escape Then
            ' wpf version give cancel -> closes window
            Me.DialogResult = False ' gives cancel
            Me.Close()

        End If
    End Sub

    Private Sub ListBoxItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If listbox.SelectedItem Is Nothing Then
            ' NOP
        Else
            Me.SelectedItem = DirectCast(listbox.SelectedItem, UnitOperationBase)
            Me.DialogResult = True
        End If
    End Sub

    Private Sub filterKeyText_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim filterTextBox As TextBox = DirectCast(sender, TextBox)
        ' While unfocused and showing "Search", the box holds placeholder text rather than a
        ' query, so the filter is left unchanged.
        If filterTextBox.IsFocused = False And filterTextBox.Text = "Search" Then
            ' NOP
        Else
            CollectionViewSource.GetDefaultView(_operations).Filter = AddressOf FilterPredicate
        End If
    End Sub

    Private Function FilterPredicate(ByVal value As Object) As Object
        If filterKeyText.IsFocused = False And filterKeyText.Text = "Search" Then
            Return True

        Else

            Dim asMatching = DirectCast(value, UnitOperationBase)
            If asMatching Is Nothing Then
                Return False
            End If
            Dim matchKey As String = filterKeyText.Text

            ' Empty text shows all items; otherwise a name matches when it contains the text
            ' anywhere, ignoring case, so "pum" matches "Pump-1".
            Select Case matchKey
                Case ""
                    Return True
                Case Else
                    If asMatching.Name.IndexOf(matchKey, StringComparison.OrdinalIgnoreCase) > -1 Then
                        Return True
                    End If

            End Select
            Return False
        End If
    End Function


End Class
