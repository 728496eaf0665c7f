' Supplies the value converters that XAML refers to. Almost every class is an empty subclass of an
' ISH.BLL converter, so it behaves exactly like its base. Some pairs share a base and therefore
' convert identically. ZalsaVexStandortToZustaendigkeitConverter is the only class with its own
' logic. It is used for its side effect of filling the row's OKategorie from a location code, and
' what it returns for display is always an empty string.
Imports System.Windows.Data
Imports System.Globalization

Public Class AuftragKommentarCountConverter
    Inherits ISH.BLL.AuftragKommentarCountConverter
End Class

Public Class ZalsaVexStandortToZustaendigkeitConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' These are the category values written into OKategorie. An indicator left at 0 means that no
    ''' location prefix matched.
    ''' </summary>
    Const ILG As Integer = 12611
    Const GMT As Integer = 12612

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Try
            ' values(0) is expected to be the location code and values(1) the row's DataRowView.
            ' If either is missing, the row is left untouched.
            If values Is Nothing OrElse values.Length = 0 OrElse values(0) Is Nothing OrElse values(1) Is Nothing Then Return String.Empty
            Dim indicator As Integer
            ' Only the first three characters decide: codes like "0571…" or "0671…" select ILG,
            ' "0771…" selects GMT, and anything else leaves indicator at 0. A code shorter than
            ' three characters throws here and ends in the logged Catch.
            Select Case values.FirstOrDefault.ToString.Substring(0, 3)
                Case "057", "067"
                    indicator = ILG
                Case "077"
                    indicator = GMT
            End Select
            ' The Integer is used as a Boolean here, so any nonzero value means that a prefix
            ' matched.
            If indicator Then
                Dim drv As DataRowView = CType(values(1), DataRowView)
                Dim currentOKategorie = drv("OKategorie")
                If IsDBNull(currentOKategorie) OrElse currentOKategorie <> indicator Then
                    ' The row is only written while OKategorie is still unset (DBNull or -1), so
                    ' an existing choice is kept. For example, 12611 stays even for a "077" code.
                    If IsDBNull(currentOKategorie) OrElse currentOKategorie = -1 Then
                        drv("OKategorie") = indicator
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a second value that is not a DataRowView, is logged and
            ' swallowed, so the binding still gets an empty string.
            ISH.LogHandler.LogError(Me.GetType, "Fehler beim Setzen der Zuständigkeit aufgrund des Standorts", ex)
        End Try

        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class PNRNameConverter
    Inherits ISH.BLL.PNRNameConverter
End Class

Public Class UIDNameConverter
    Inherits ISH.BLL.UIDNameConverter
End Class

Public Class DateStringConverter
    Inherits ISH.BLL.DateStringConverter
End Class

''' <summary>
''' Shares its base with DateToColorValueConverter.
''' </summary>
Public Class DateToColorValueConverter2
    Inherits ISH.BLL.DateToColorValueConverter
End Class

Public Class DateToColorValueConverter
    Inherits ISH.BLL.DateToColorValueConverter
End Class

Public Class StatusImageConverter
    Inherits ISH.BLL.StatusImageConverter
End Class

Public Class StatusColorConverter
    Inherits ISH.BLL.AuftragStatusColorConverter
End Class

Public Class AuftragToToolTipConverter
    Inherits ISH.BLL.AuftragToToolTipConverter
End Class

Public Class RaumIDToStandortConverter
    Inherits ISH.BLL.RaumIDToStandortConverter
End Class

Public Class LiegConverter
    Inherits ISH.BLL.LiegConverter
End Class

Public Class ObjConverter
    Inherits ISH.BLL.ObjConverter
End Class

Public Class BooleanNotConverter
    Inherits ISH.BLL.BooleanNotConverter
End Class

Public Class StatusTextConverter
    Inherits ISH.BLL.StatusTextConverter
End Class

Public Class DienststellenConverter
    Inherits ISH.BLL.DienststellenConverter
End Class

Public Class EmailConverter
    Inherits ISH.BLL.EmailConverter
End Class

Public Class BereichConverter
    Inherits ISH.BLL.BereichConverter
End Class

Public Class GenTypNameConverter
    Inherits ISH.BLL.GenTypNameConverter
End Class

Public Class FirmaConverter
    Inherits ISH.BLL.FirmaConverter
End Class

Public Class KategorieConverter
    Inherits ISH.BLL.KategorieConverter
End Class

Public Class PrioritaetConverter
    Inherits ISH.BLL.PrioritaetConverter
End Class

Public Class KostenstellenConverter
    Inherits ISH.BLL.KostenstellenConverter
End Class

Public Class MinusConverter
    Inherits ISH.BLL.MinusConverter
End Class

Public Class BearbeiterConverter
    Inherits ISH.BLL.BearbeiterConverter
End Class

Public Class Halbieren
    Inherits ISH.BLL.Halbieren
End Class

Public Class LocationToGoogleMapsLinkConverter
    Inherits ISH.BLL.LocationToGoogleMapsLinkConverter
End Class

''' <summary>
''' Shares its base with UIDNameConverter, so both names convert identically.
''' </summary>
Public Class UIDConverter
    Inherits ISH.BLL.UIDNameConverter
End Class

Public Class AuftragsnummerKostenConverter
    Inherits ISH.BLL.AuftragKostensummeConverter
End Class
