' Code-behind for a view whose Loaded event is handled but does no work.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel.DataAnnotations
Imports ISH.Wpf.Common
Imports ISH.Wpf.Controls

Public Class Massnahmen


  Private Sub Massnahmen_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

  End Sub


End Class
