' Supplies default column values to a data row through two dependency properties, Binding and
' Values. Whenever Binding receives a new value that is a DataRowView, each key/value pair in
' Values is written into that row. Values is read only at that moment, so it must already hold its
' pairs when Binding changes.
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports ISH.Wpf.Controls

''' <summary>
''' Interaktionslogik für BindingDefault.xaml
''' </summary>
Public Class BindingDefault

  ''' <summary>
  ''' The change callback fires on any assignment, including one made by data binding. WPF raises no
  ''' callback when the same value is set again, so the row is not rewritten then.
  ''' </summary>
  Public Shared BindingProperty As DependencyProperty = _
                DependencyProperty.Register("Binding", _
                GetType(Object), _
                GetType(BindingDefault), _
                New PropertyMetadata(AddressOf OnBindingChanged))

  Public Shared ValuesProperty As DependencyProperty = _
                 DependencyProperty.Register("Values", _
                                          GetType(System.Collections.DictionaryEntry()), _
                                          GetType(BindingDefault))

  Public Property Binding() As Object
    Get
      Return CType(GetValue(BindingProperty), Object)
    End Get
    Set(ByVal value As Object)
      SetValue(BindingProperty, value)
    End Set
  End Property

  Public Property Values() As DictionaryEntry()
    Get
      Return CType(GetValue(ValuesProperty), DictionaryEntry())
    End Get
    Set(ByVal value As DictionaryEntry())
      SetValue(ValuesProperty, value)
    End Set
  End Property

  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

  End Sub

  Private m_Binding As Object
  Private m_Values() As DictionaryEntry

  Private Shared Sub OnBindingChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    Dim ctrl As BindingDefault = CType(d, BindingDefault)

    If (TypeOf ctrl.Binding Is DataRowView) Then

      Dim dr As DataRowView = CType(ctrl.Binding, DataRowView)

      ' Entries are assigned in array order, so a later entry with a duplicate key overwrites an
      ' earlier one.
      For Each p As DictionaryEntry In ctrl.Values

        dr(p.Key) = p.Value

      Next

    End If


  End Sub

End Class
