' Stand-in for the maker's SkClasses.WPF ExAutoCompleteBox: only the members HK.Client calls.

Namespace Global.SkClasses.WPF.Windows.Controls

    Public Delegate Function AutoCompleteFilterPredicate(search As String, item As Object) As Boolean
    Public Delegate Sub EnterKeyDownEventHandler(sender As Object)

    ''' <summary>入力中の文字で ItemsSource を ItemFilter に掛けた候補を出すテキストボックス。Enter で EnterKeyDown</summary>
    Public Class ExAutoCompleteBox
        Inherits TextBox

        Public Property ItemsSource As IEnumerable
        Public Property ItemFilter As AutoCompleteFilterPredicate
        Public Event EnterKeyDown As EnterKeyDownEventHandler

        Private ReadOnly _list As New ListBox
        Private ReadOnly _popup As New Primitives.Popup With {.Child = _list, .StaysOpen = False}

        Public Sub New()
            _popup.PlacementTarget = Me
            AddHandler _list.PreviewMouseUp, Sub()
                                                 If _list.SelectedItem IsNot Nothing Then Text = _list.SelectedItem.ToString
                                                 _popup.IsOpen = False
                                             End Sub
        End Sub

        ''' <summary>部分一致</summary>
        Public Function Search_部分一致(search As String, item As Object) As Boolean
            Return item IsNot Nothing AndAlso item.ToString.IndexOf(search, StringComparison.CurrentCultureIgnoreCase) >= 0
        End Function

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e)
            If e.Key = Key.Enter OrElse ItemsSource Is Nothing OrElse ItemFilter Is Nothing Then Return
            _list.ItemsSource = (From item In ItemsSource.Cast(Of Object) Where ItemFilter(Text, item)).ToList
            _popup.IsOpen = Text <> "" AndAlso _list.Items.Count > 0
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If e.Key = Key.Enter Then
                _popup.IsOpen = False
                RaiseEvent EnterKeyDown(Me)
            End If
        End Sub

    End Class

End Namespace
