' Lets the user pick a location in three cascading combo boxes, cmbLieg, cmbObj and cmbRaeume.
' Each box is filled from the data layer once its parent has a selection, and ToString returns the
' deepest chosen value. An id passed to the constructor, or taken from the single element selected
' in the open plan, is split by prefix length to preselect every level. The outcome is reported
' through NonModualDialogResult, set by OK and Cancel before closing. Another button opens the
' drawing of the chosen room and zooms to it.
Imports System.Linq
Imports ISH.BLL
Imports ISH.PlugInLib
Imports System.Windows
Imports ISH.XMLStructure
Imports ISH.ISHCollections
Imports ISH.LogHandler
Imports ISH.ISH2DEngine.ISHGraphObjects

''' <summary>
''' Interaction logic for StandortSelector.xaml
''' </summary>
Partial Public Class StandortSelector

    ''' <summary>
    ''' Data source handed to every layer query in this window.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Id to preselect after loading; an empty string preselects nothing.
    ''' </summary>
    Private m_RkvIdToSelect As String

    ''' <summary>
    ''' Stays Nothing unless OK or Cancel is clicked, so closing the window any other way leaves it
    ''' Nothing.
    ''' </summary>
    Public Property NonModualDialogResult As Nullable(Of Boolean)

    Public Sub New(ds As ISHDataSource, rkvId As String)

        InitializeComponent()

        m_ds = ds
        m_RkvIdToSelect = rkvId

    End Sub

    Private Sub StandortSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim dtLiegenschaftstamm As DataTable = FMLiegenschaftsLayer.SelectLiegList(m_ds, True, PlugInManager.Instance.SecurityProvider)

        cmbLieg.ItemsSource = dtLiegenschaftstamm.DefaultView
        ' Lower levels stay disabled until their parent has a selection that fills them.
        cmbObj.IsEnabled = False
        cmbRaeume.IsEnabled = False

        ' Runs only after cmbLieg has its source. Each value SetRkvId assigns fires the matching
        ' SelectionChanged handler, which loads the next level before that level's value is set.
        SetRkvId(m_RkvIdToSelect)

    End Sub

    Private Sub cmbLieg_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cmbLieg.SelectionChanged

        If cmbLieg.SelectedIndex = -1 Then
            cmbObj.ItemsSource = Nothing
            cmbObj.IsEnabled = False
        Else
            Dim dtObjektInfo As DataTable = FMObjektLayer.SelectObjektList(m_ds, True, True, cmbLieg.SelectedValue, PlugInManager.Instance.SecurityProvider)

            cmbObj.ItemsSource = dtObjektInfo.DefaultView
            cmbObj.IsEnabled = True
        End If

    End Sub

    Private Sub cmbObj_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cmbObj.SelectionChanged

        If cmbObj.SelectedIndex = -1 Then
            cmbRaeume.ItemsSource = Nothing
            cmbRaeume.IsEnabled = False
        Else
            ' Rooms are looked up by the cmbObj value, which SetRkvId sets to the first ten
            ' characters of an id.
            Dim rooms = FMRKVLayer.GetRoomList(m_ds, cmbObj.SelectedValue, PlugInManager.Instance.SecurityProvider)
            cmbRaeume.ItemsSource = rooms.DefaultView
            cmbRaeume.IsEnabled = True
        End If

    End Sub


    Private Sub btnFromPlan_Click(sender As Object, e As RoutedEventArgs) Handles btnFromPlan.Click

        Try
            Dim selectedObjects As ISHHashArrayList = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
            Dim msg As String = String.Empty

            ' Exactly one selected object is required. No open plan leaves selectedObjects Nothing,
            ' so the comparison is not True and the message is shown.
            If selectedObjects?.Count = 1 Then
                Dim graphObject As ISHGBase = selectedObjects(0)
                ' Anything other than GewerkID 49 with a non-empty RKVId yields the invalid-room
                ' message.
                If graphObject.GewerkID = 49 AndAlso graphObject.RKVId <> String.Empty Then 'Raum im CAD gefunden --> im Dropdown anwählen
                    SetRkvId(graphObject.RKVId)
                Else
                    msg = "Aktuelle Auswahl ist kein gültiger Raum"
                End If
            Else
                msg = "Es wurde kein oder kein gültiges Element im Plan gewählt."
            End If

            ' A message appears only if a branch above set msg, so a successful selection is
            ' silent.
            If msg <> String.Empty Then
                MsgBox(msg, MsgBoxStyle.Exclamation, "Aktuellen gewählten Raum zuweisen...")
            End If
        Catch ex As Exception
            ShowError(GetType(StandortSelector), "Fehler beim Auslesen des aktuell gewählten Raumes.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Splits an id by length. The first 6 characters select cmbLieg, the first 10 select cmbObj,
    ''' and the whole id selects a room only when it is longer than 10. For example, a 14-character
    ''' id sets values of 6, 10 and 14 characters, while an 8-character id sets cmbLieg only.
    ''' </summary>
    Private Sub SetRkvId(rkvId As String)

        If rkvId <> String.Empty Then
            If rkvId.Length >= 6 Then
                cmbLieg.SelectedValue = rkvId.Substring(0, 6)
            End If
            If rkvId.Length >= 10 Then
                cmbObj.SelectedValue = rkvId.Substring(0, 10)
            End If
            If rkvId.Length > 10 Then 'Room has also kostenstelle, so specify RKVId exactly
                cmbRaeume.SelectedValue = rkvId
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the deepest selected level, so a room wins over its object and the object over the
    ''' cmbLieg value. SelectedValue is Object and is converted implicitly to String.
    ''' </summary>
    Public Overrides Function ToString() As String
        If cmbRaeume.SelectedIndex > -1 Then
            Return cmbRaeume.SelectedValue
        ElseIf cmbObj.SelectedIndex > -1 Then
            Return cmbObj.SelectedValue
        ElseIf cmbLieg.SelectedIndex > -1 Then
            Return cmbLieg.SelectedValue
        Else
            Return ""
        End If
    End Function

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        NonModualDialogResult = True
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        ' With the room cleared, ToString falls back to the object or cmbLieg value after Cancel.
        Me.cmbRaeume.SelectedIndex = -1 'Gewählten Raum zurücksetzen

        NonModualDialogResult = False
        Me.Close()

    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click

        Try
            If MsgBox("Wollen Sie die aktuelle Auswahl wirklich entfernen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Auswahl entfernen...") = MsgBoxResult.Yes Then
                cmbRaeume.SelectedIndex = -1
                cmbObj.SelectedIndex = -1
                ' Clearing cmbLieg also empties and disables cmbObj through its SelectionChanged
                ' handler.
                cmbLieg.SelectedIndex = -1
            End If
        Catch ex As Exception
            ShowError(GetType(StandortSelector), "Fehler beim Entfernen der aktuellen Auswahl.", ex)
        End Try

    End Sub

    Private Sub btnOpenPlan_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenPlan.Click

        Try
            ' Nothing is asked unless the room value is non-null, not DBNull and non-empty.
            If Not cmbRaeume?.SelectedValue Is Nothing AndAlso Not IsDBNull(cmbRaeume?.SelectedValue) AndAlso cmbRaeume?.SelectedValue <> String.Empty Then
                If MsgBox("Wollen Sie den gewählten Raum im Plan laden?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Raum im Plan laden...") = MsgBoxResult.Yes Then
                    Dim rkvid As String = cmbRaeume.SelectedValue

                    'Fläche suchen
                    Dim drawing As Object = PlugInManager.Instance.QueryInformation("rkvid:" & rkvid.Substring(0, 14), "FMS Baum", "Auftragsverwaltung")
                    ' The drawing is looked up by the first 14 characters of the room id, and a
                    ' shorter id throws in Substring and reaches the Catch. An empty answer opens
                    ' no drawing, but zoom and selection below still run on whatever is currently
                    ' open.
                    If drawing <> String.Empty Then
                        PlugInManager.Instance.OpenDrawingWaitForNew(drawing)
                    End If

                    'Raum suchen
                    PlugInManager.Instance.ZoomOnElement(Nothing, rkvid, Nothing, Nothing)
                    ' Both zoom and select identify the element by the room id alone, passing
                    ' Nothing or empty strings for the other arguments.
                    PlugInManager.Instance.SelectElement("", rkvid, "", "", True)
                End If
            Else
                MsgBox("Bitte wählen Sie zuerst einen Raum aus.", MsgBoxStyle.Information, "Raum im Plan laden...")
            End If
        Catch ex As Exception
            ShowError(GetType(StandortSelector), "Fehler beim Öffnen des Plans.", ex)
        End Try

    End Sub

End Class
