''' <summary>
''' The order's positions and sub-orders, placed in the order editor by the stored edit layouts.
''' </summary>
Public Class ucPositionsSubAuftraege

    ''' <summary>
    ''' Hands the selected sub-orders to the view model, which sets their status.
    ''' </summary>
    Private Sub dgSub_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim vm As AuftragEditViewModel = TryCast(DataContext, AuftragEditViewModel)
        If vm IsNot Nothing Then vm.SelectedSubAuftraege = dgSub.SelectedItems
    End Sub

End Class
